' Builds worked-callsign and worked-country tables in the shared QsoData store from the QSO table
' of an Access database, using disk caches so rows seen on earlier runs are skipped. LoadAsync
' clears QsoData, then does all the work on a background task. It reloads a set of per-row keys
' and three JSON dictionaries from the cache folder, reads every row through Jet OLE DB, and adds
' only rows whose key is new. Afterwards it writes all four caches back and records the CTY state
' through helper. The helper call at the start decides whether the stored keys must be dropped.
Imports System.Data.OleDb
Imports System.IO
Imports Newtonsoft.Json

<Serializable>
Public Class SwisslogImporter

    ''' <summary>
    ''' Part of every cache file name, so changing it makes the importer ignore caches written under
    ''' another value and rebuild from scratch.
    ''' </summary>
    Private Const ImporterVersion As String = "v2"

    ''' <summary>
    ''' Cache files live beside the application's base directory, not beside the database file.
    ''' </summary>
    Private ReadOnly cacheFolder As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    Private ReadOnly knownQsoHashFile As String = System.IO.Path.Combine(cacheFolder, $"knownqsos.swisslog.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = System.IO.Path.Combine(cacheFolder, $"worked.callsigns.swisslog.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = System.IO.Path.Combine(cacheFolder, $"worked.countries.swisslog.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = System.IO.Path.Combine(cacheFolder, $"worked.countriesmodegroup.swisslog.{ImporterVersion}.cache")
    Private ReadOnly ctyCacheMetaFile As String = System.IO.Path.Combine(cacheFolder, $"ctyversion.swisslog.{ImporterVersion}.txt")
    ''' <summary>
    ''' Holds one "CALL|BAND|MODE" key per distinct row already merged. It is instance state, so it
    ''' persists across LoadAsync calls on the same object.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)()

    ''' <summary>
    ''' Empties only the in-memory key set; the cache files on disk are left untouched.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    Public Async Function LoadAsync(mdbFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task
        ' Marks the data as not ready and empties it before any check. A missing file therefore
        ' leaves QsoData empty with LoadFinished False.
        QsoData.LoadFinished = False
        QsoData.ClearAll()

        If Not System.IO.File.Exists(mdbFilePath) Then
            Logger.WriteDebug("SwisslogImporter: File not found: " & mdbFilePath, LogLevel.Warn)
            Exit Function
        End If

        If Not Directory.Exists(cacheFolder) Then
            Directory.CreateDirectory(cacheFolder)
            Logger.WriteDebug("SwisslogImporter: cache-hash folder created at " & cacheFolder, LogLevel.Info)
        End If

        ' Read once on the calling thread so the whole background run resolves countries with the
        ' same manager instance, which may be Nothing.
        Dim ctyManager As CTYDataManager = Form1.CTYManager

        Await Task.Run(Sub()

                           Logger.WriteDebug($"SwisslogImporter: Task started (ImporterVersion={ImporterVersion})", LogLevel.DebugLevel)
                           Dim sw As New Stopwatch()
                           sw.Start()

                           Try
                               ' A True result means the stored keys no longer match the current
                               ' CTY state, so the in-memory keys are discarded and every row gets
                               ' counted again.
                               If helper.PrepareImporterCacheForCurrentCty("SwisslogImporter", ctyManager, ctyCacheMetaFile, knownQsoHashFile, workedCallsignsCache, workedCountriesCache, workedCountriesModegroupCache) Then
                                   knownQsoHashes.Clear()
                               End If

                               ' === Load QSO hashes ===
                               If System.IO.File.Exists(knownQsoHashFile) Then
                                   ' UnionWith merges with any keys left from an earlier call on
                                   ' this instance rather than replacing them.
                                   knownQsoHashes.UnionWith(System.IO.File.ReadAllLines(knownQsoHashFile))
                                   Logger.WriteDebug($"SwisslogImporter: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                               End If

                               ' === Load QSO cache ===
                               Try
                                   If System.IO.File.Exists(workedCallsignsCache) Then
                                       ' The tuples round-trip through JSON. A file that fails to
                                       ' parse lands in the Catch below, not the outer one.
                                       QsoData.WorkedCallsigns = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (String, String))))(System.IO.File.ReadAllText(workedCallsignsCache))
                                   End If

                                   If System.IO.File.Exists(workedCountriesCache) Then
                                       QsoData.WorkedCountries = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (String, String))))(System.IO.File.ReadAllText(workedCountriesCache))
                                   End If

                                   If System.IO.File.Exists(workedCountriesModegroupCache) Then
                                       QsoData.WorkedCountriesModegroup = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (String, String))))(System.IO.File.ReadAllText(workedCountriesModegroupCache))
                                   End If
                               Catch ex As Exception
                                   Logger.WriteDebug("SwisslogImporter: Cache unreadable, full reload: " & ex.Message, LogLevel.Warn)
                                   ' Both the keys and the dictionaries are dropped together.
                                   ' Otherwise keys would cause rows to be skipped while their
                                   ' data was missing from QsoData.
                                   knownQsoHashes.Clear()
                                   QsoData.ClearAll()
                               End Try

                               ' Jet 4.0 is a 32-bit OLE DB provider, so this connection only
                               ' opens in a 32-bit process.
                               Dim connectionString As String =
                                    $"Provider=Microsoft.Jet.OLEDB.4.0;Data Source={mdbFilePath};Persist Security Info=False;"

                               Using conn As New OleDbConnection(connectionString)
                                   conn.Open()

                                   Dim sql As String =
                                        "SELECT L_CALL, [BAND], [MODE] FROM [QSO]"

                                   Using cmd As New OleDbCommand(sql, conn)
                                       Using reader As OleDbDataReader = cmd.ExecuteReader()

                                           Dim count As Integer = 0

                                           While reader.Read()

                                               ' Progress is reported before the row is handled, at
                                               ' counts 0, 100, 200 and so on, and includes skipped
                                               ' rows.
                                               If count Mod 100 = 0 Then
                                                   QsoData.CurrentCount = count
                                                   progress?.Report(count)
                                               End If

                                               Dim callsign As String =
                                                   reader("L_CALL").ToString().Trim().ToUpperInvariant()

                                               Dim band As String =
                                                   reader("BAND").ToString().Trim().ToUpperInvariant()

                                               ' Puts a space before a trailing M. For example,
                                               ' "20M" becomes "20 M", while "20 M" is left
                                               ' unchanged.
                                               If band.EndsWith("M") AndAlso Not band.Contains(" ") Then
                                                   band = band.Insert(band.Length - 1, " ")
                                               End If

                                               Dim mode As String = reader("MODE").ToString().Trim().ToUpperInvariant()

                                               ' For example, a row holding " dl1abc ", "20m" and
                                               ' "ft8" gives the key "DL1ABC|20 M|FT8". Only those
                                               ' three columns form the key, so repeat contacts
                                               ' with the same call, band and mode collapse to one.
                                               Dim hash As String = $"{callsign}|{band}|{mode}"

                                               ' A key that is already known still advances count,
                                               ' so QSOCount is the total number of rows read, not
                                               ' the number merged.
                                               If knownQsoHashes.Contains(hash) Then
                                                   count += 1
                                                   Continue While
                                               Else
                                                   knownQsoHashes.Add(hash)
                                               End If

                                               Dim modeGroup As String = FrequencyManager.GetModeGroup(mode)

                                               If Not QsoData.WorkedCallsigns.ContainsKey(callsign) Then
                                                   QsoData.WorkedCallsigns(callsign) =
                                                       New HashSet(Of (String, String))()
                                               End If

                                               QsoData.WorkedCallsigns(callsign).Add(
                                                   (band, mode))

                                               ' Stays "UNKNOWN" when there is no manager, when
                                               ' resolving throws, or when the resolved country is
                                               ' blank. All such rows are therefore pooled under
                                               ' that single key.
                                               Dim countryName As String = "UNKNOWN"
                                               Try
                                                   If ctyManager IsNot Nothing Then
                                                       Dim info As CTYResolvedInfo = ctyManager.ResolveCallsign(callsign)
                                                       If Not String.IsNullOrWhiteSpace(info.Country) Then
                                                           countryName = info.Country.ToUpperInvariant()
                                                       End If
                                                   End If

                                               Catch ex As Exception
                                                   Logger.WriteDebug($"SwisslogImporter: Matching error {callsign}: {ex.Message}", LogLevel.Warn)
                                               End Try

                                               If Not QsoData.WorkedCountries.ContainsKey(countryName) Then
                                                   QsoData.WorkedCountries(countryName) = New HashSet(Of (String, String))()
                                               End If

                                               QsoData.WorkedCountries(countryName).Add(
                                                   (band, mode))

                                               If Not QsoData.WorkedCountriesModegroup.ContainsKey(countryName) Then
                                                   QsoData.WorkedCountriesModegroup(countryName) = New HashSet(Of (String, String))()
                                               End If

                                               ' This table stores the mode group in place of the
                                               ' exact mode, so different modes in one group share
                                               ' an entry.
                                               QsoData.WorkedCountriesModegroup(countryName).Add(
                                                   (band, modeGroup))

                                               count += 1
                                           End While

                                           QsoData.QSOCount = count
                                       End Using
                                   End Using
                               End Using

                               ' These are counts of distinct country keys, including "UNKNOWN" if
                               ' it occurred.
                               QsoData.WorkedCountriesCount = QsoData.WorkedCountries.Count
                               QsoData.WorkedCountriesModegroupCount = QsoData.WorkedCountriesModegroup.Count

                               ' Caches are written only after the whole table is read. An
                               ' exception mid-read leaves the previous files unchanged.
                               System.IO.File.WriteAllLines(knownQsoHashFile, knownQsoHashes)
                               System.IO.File.WriteAllText(workedCallsignsCache, JsonConvert.SerializeObject(QsoData.WorkedCallsigns))

                               System.IO.File.WriteAllText(workedCountriesCache, JsonConvert.SerializeObject(QsoData.WorkedCountries))

                               System.IO.File.WriteAllText(workedCountriesModegroupCache, JsonConvert.SerializeObject(QsoData.WorkedCountriesModegroup))

                               ' Saved last, after the data files, so the recorded CTY state is
                               ' written only once the caches built under it are on disk.
                               helper.SaveImporterCtyCacheVersion("SwisslogImporter", ctyManager, ctyCacheMetaFile)

                               ' The flag is set True only on this success path.
                               QsoData.LoadFinished = True
                               sw.Stop()
                               Logger.WriteDebug($"SwisslogImporter: Completed. QSOs={QsoData.QSOCount}, Callsigns={QsoData.WorkedCallsigns.Count}, Countries={QsoData.WorkedCountries.Count}, Modegroups={QsoData.WorkedCountriesModegroup.Count} in {sw.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)

                           Catch ex As Exception
                               ' The exception is handled here inside the task, so awaiting
                               ' LoadAsync never throws for it. Callers must check LoadFinished
                               ' instead.
                               Logger.WriteDebug("SwisslogImporter failed: " & ex.ToString(), LogLevel.Error)
                               QsoData.LoadFinished = False
                           End Try

                       End Sub)

    End Function

End Class
