' Imports a LogHX Access log into the shared worked tables, one incremental step at a time.
' LoadAsync first clears the shared store. It then reloads the per-QSO keys and three JSON
' dictionary caches from the cache-hash folder. On a background task it reads every row of the
' given table, skipping rows whose KeyField is already known and folding the rest into callsign,
' country and country/mode-group tables. Afterwards it writes the key list and all three
' dictionaries back, so a later run only has to process rows it has not seen. Cache file names
' carry the importer version, and a reported CTY reload or any unreadable dictionary cache makes
' the run rebuild everything from all rows.
Imports System.Data.OleDb
Imports System.IO
Imports Newtonsoft.Json

<Serializable>
Public Class LogHXImporter

    'Liest den Inhalt einer LogHX-Access-Datenbank

    Private Const ImporterVersion As String = "v2"

    ' Cache-Pfade
    Private ReadOnly cacheFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    ''' <summary>
    ''' Plain-text file with one KeyField value per line. It belongs with the three dictionary
    ''' caches below: a key listed here means its QSO is already counted in them.
    ''' </summary>
    Private ReadOnly knownQsoHashFile As String = Path.Combine(cacheFolder, $"knownqsos.loghx.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = Path.Combine(cacheFolder, $"worked.callsigns.loghx.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = Path.Combine(cacheFolder, $"worked.countries.loghx.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = Path.Combine(cacheFolder, $"worked.countriesmodegroup.loghx.{ImporterVersion}.cache")
    ''' <summary>
    ''' Records which CTY data the caches were built with; the two helper calls use it to decide on
    ''' and later save that state.
    ''' </summary>
    Private ReadOnly ctyCacheMetaFile As String = Path.Combine(cacheFolder, $"ctyversion.loghx.{ImporterVersion}.txt")

    ' QSO-Hashes als HashSet
    Private ReadOnly knownQsoHashes As New HashSet(Of String)()

    ''' <summary>
    ''' Empties only the in-memory key set; the key file on disk stays and is merged back in by the
    ''' next LoadAsync.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    ''' <summary>
    ''' Returns the default of T (Nothing for the dictionary types used here) when the file is
    ''' missing or cannot be parsed as JSON of that type. A file that fails to parse is deleted, and
    ''' the caller treats Nothing as the signal to rebuild.
    ''' </summary>
    Private Function TryDeserializeCache(Of T)(filePath As String) As T
        If Not File.Exists(filePath) Then Return Nothing

        Try
            Using stream As New FileStream(filePath, FileMode.Open)
                Using reader As New StreamReader(stream)
                    Dim serializer As New JsonSerializer()
                    Return CType(serializer.Deserialize(reader, GetType(T)), T)
                End Using
            End Using
        Catch ex As Exception
            Logger.WriteDebug($"Cache corrupt: {Path.GetFileName(filePath)} – will be deleted. ({ex.Message})", LogLevel.Warn)
            Try
                File.Delete(filePath)
            Catch
            End Try
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Runs the import on a thread-pool task and completes when that task ends. Errors inside are
    ''' logged rather than thrown, so callers must check QsoData.LoadFinished to know whether the
    ''' tables are complete; progress receives the number of rows read so far.
    ''' </summary>
    Public Async Function LoadAsync(mdbFilePath As String, tableName As String, Optional progress As IProgress(Of Integer) = Nothing) As Task

        ' Marked unfinished and emptied first, so a missing file or a failed run leaves an empty
        ' store rather than the previous log's data.
        QsoData.LoadFinished = False
        QsoData.ClearAll()

        If Not File.Exists(mdbFilePath) Then
            Logger.WriteDebug("LogHXImporter: File not found: " & mdbFilePath, LogLevel.Warn)
            Exit Function
        End If

        If Not Directory.Exists(cacheFolder) Then
            Directory.CreateDirectory(cacheFolder)
            Logger.WriteDebug("LogHXImporter: cache-hash folder created at " & cacheFolder, LogLevel.Info)
        End If

        ' Read once on the calling thread before the background task starts, so the whole import
        ' resolves against that one instance; Nothing is allowed and makes every country UNKNOWN.
        Dim ctyManager = Form1.CTYManager
        Await Task.Run(Sub()
                           Try
                               Logger.WriteDebug($"LogHXImporter: Task started (ImporterVersion={ImporterVersion}, Table={tableName})", LogLevel.DebugLevel)
                               Dim sw As New Stopwatch()
                               sw.Start()

                               ' CTY-Version prufen
                               ' Ergebnis: True, falls CTY neu geladen wurde
                               If helper.PrepareImporterCacheForCurrentCty("LogHXImporter", ctyManager, ctyCacheMetaFile, {
                                knownQsoHashFile, workedCallsignsCache, workedCountriesCache, workedCountriesModegroupCache}) Then
                                   ' Keys from an earlier run must not survive a CTY reload;
                                   ' otherwise those rows would be skipped and never re-resolved
                                   ' to countries.
                                   knownQsoHashes.Clear()
                               End If

                               ' ------ Basisdaten laden
                               If File.Exists(knownQsoHashFile) Then
                                   ' UnionWith merges rather than replaces, so keys already held
                                   ' in memory by this instance are kept alongside the file's
                                   ' lines.
                                   knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                                   Logger.WriteDebug($"LogHXImporter: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                               End If

                               ' ---------- Versuchen, Caches zu laden
                               QsoData.WorkedCallsigns = TryDeserializeCache(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(workedCallsignsCache)
                               QsoData.WorkedCountries = TryDeserializeCache(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(workedCountriesCache)
                               QsoData.WorkedCountriesModegroup = TryDeserializeCache(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(workedCountriesModegroupCache)

                               ' Fallback: wenn einer der Caches nicht lädt, alle neu aufbauen
                               If QsoData.WorkedCallsigns Is Nothing OrElse QsoData.WorkedCountries Is Nothing OrElse QsoData.WorkedCountriesModegroup Is Nothing Then
                                   ' Keys and dictionaries only make sense together, because a key
                                   ' marks a QSO already folded into the cached dictionaries. With
                                   ' fresh empty dictionaries, every row has to be read again, so
                                   ' all keys are dropped.
                                   knownQsoHashes.Clear()
                                   QsoData.WorkedCallsigns = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))
                                   QsoData.WorkedCountries = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))
                                   QsoData.WorkedCountriesModegroup = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))
                               End If


                               ' ---------------------- Verbindungsaufbau
                               Dim conStr As String = $"Provider=Microsoft.Jet.OLEDB.4.0;Data Source={mdbFilePath};Persist Security Info=False;"
                               Using conn As New OleDbConnection(conStr)
                                   conn.Open()
                                   ' Only these five columns are read. The table name is wrapped
                                   ' in brackets with any ] doubled, and Nothing becomes an empty
                                   ' name.
                                   Dim sql As String = $"SELECT KeyField, Call, BandADIF, Mode, DateQSO FROM [{If(tableName, "").Replace("]", "]]")}]"
                                   Using cmd As New OleDbCommand(sql, conn)
                                       Using reader As OleDbDataReader = cmd.ExecuteReader()
                                           Dim count = 0
                                           While reader.Read()
                                               ' Reports before the row is handled, so the values
                                               ' are 0, 100, 200 and so on, each being the number
                                               ' of rows already done. The final total is only
                                               ' stored after the loop.
                                               If (count Mod 100) = 0 Then
                                                   QsoData.CurrentCount = count
                                                   progress?.Report(count)
                                               End If

                                               Dim callsign As String = reader("Call").ToString().ToUpperInvariant()

                                               ' bandadif
                                               Dim band As String = reader("BandADIF").ToString().Trim().ToUpperInvariant()
                                               ' Inserts a space before a trailing M unless a space
                                               ' is already present: 20M becomes 20 M, while 20 M
                                               ' stays as it is. Values without a trailing M pass
                                               ' unchanged.
                                               If band.EndsWith("M") AndAlso Not band.Contains(" ") Then band = band.Insert(band.Length - 1, " ")

                                               'Mode
                                               Dim mode As String = reader("Mode").ToString().Trim().ToUpperInvariant()

                                               ' ---------------------- Hashwert bilden zur QSO-Identifizierung
                                               Dim hash As String = reader("KeyField").ToString()

                                               ' A known KeyField means this row's data is already
                                               ' in the cached dictionaries; the row still counts
                                               ' toward the QSO total.
                                               If knownQsoHashes.Contains(hash) Then
                                                   count += 1
                                                   Continue While
                                               End If

                                               ' Added before the dictionary updates, so a
                                               ' duplicate KeyField later in the same table is
                                               ' skipped as well.
                                               knownQsoHashes.Add(hash)

                                               'Modegroup
                                               Dim modegroup As String = FrequencyManager.GetModeGroup(mode)

                                               ' WorkedCallsigns updaten
                                               If Not QsoData.WorkedCallsigns.ContainsKey(callsign) Then
                                                   QsoData.WorkedCallsigns(callsign) = New HashSet(Of (Band As String, Mode As String))
                                               End If
                                               ' The HashSet keeps each band/mode pair once per
                                               ' callsign, so repeated QSOs on the same band and
                                               ' mode add nothing.
                                               QsoData.WorkedCallsigns(callsign).Add((band, mode))

                                               ' CTY auflösen
                                               Dim country As String = "UNKNOWN"
                                               ' Country stays UNKNOWN when no manager is
                                               ' available, when the resolved country is blank, or
                                               ' when resolution throws. The error is logged and
                                               ' the row is still counted.
                                               Try
                                                   If ctyManager IsNot Nothing Then
                                                       Dim ctyInfo As CTYResolvedInfo = ctyManager.ResolveCallsign(callsign)
                                                       If Not String.IsNullOrWhiteSpace(ctyInfo.Country) Then
                                                           country = ctyInfo.Country.ToUpperInvariant()
                                                       End If
                                                   End If
                                               Catch ex As Exception
                                                   Logger.WriteDebug($"LogHXImporter: Matching error {callsign}: {ex.Message}", LogLevel.Warn)
                                               End Try

                                               ' WorkedCountries updaten
                                               If Not QsoData.WorkedCountries.ContainsKey(country) Then
                                                   QsoData.WorkedCountries(country) = New HashSet(Of (Band As String, Mode As String))
                                               End If

                                               QsoData.WorkedCountries(country).Add((band, mode))

                                               ' WorkedCountriesModegroup updaten
                                               If Not QsoData.WorkedCountriesModegroup.ContainsKey(country) Then
                                                   QsoData.WorkedCountriesModegroup(country) = New HashSet(Of (Band As String, Mode As String))
                                               End If

                                               ' Uses the same country key as WorkedCountries, but
                                               ' the tuple's Mode slot holds the mode group.
                                               ' Several modes mapping to one group therefore give
                                               ' a single entry per band.
                                               QsoData.WorkedCountriesModegroup(country).Add((band, modegroup))

                                               count += 1
                                           End While

                                           ' Counts every row read, skipped ones included, so it
                                           ' equals the number of rows in the table.
                                           QsoData.QSOCount = count
                                       End Using
                                   End Using
                               End Using

                               QsoData.WorkedCountriesCount = QsoData.WorkedCountries.Count
                               QsoData.WorkedCountriesModegroupCount = QsoData.WorkedCountriesModegroup.Count

                               ' knowQSOHashes speichern
                               File.WriteAllLines(knownQsoHashFile, knownQsoHashes)

                               ' Cache speichern
                               Using stream As New FileStream(workedCallsignsCache, FileMode.Create)
                                   ' Each dictionary is written out as JSON and replaced in full.
                                   ' The key file was already written, so a failure here reaches
                                   ' the catch block that deletes these dictionary files.
                                   Using writer As New StreamWriter(stream)
                                       Dim serializer As New JsonSerializer()
                                       serializer.Serialize(writer, QsoData.WorkedCallsigns)
                                   End Using
                               End Using

                               Using stream As New FileStream(workedCountriesCache, FileMode.Create)
                                   Using writer As New StreamWriter(stream)
                                       Dim serializer As New JsonSerializer()
                                       serializer.Serialize(writer, QsoData.WorkedCountries)
                                   End Using
                               End Using

                               Using stream As New FileStream(workedCountriesModegroupCache, FileMode.Create)
                                   Using writer As New StreamWriter(stream)
                                       Dim serializer As New JsonSerializer()
                                       serializer.Serialize(writer, QsoData.WorkedCountriesModegroup)
                                   End Using
                               End Using

                               ' CTY-Metadaten aktualisieren
                               helper.SaveImporterCtyCacheVersion("LogHXImporter", ctyManager, ctyCacheMetaFile)

                               sw.Stop()
                               ' Set only after every cache file and the CTY state have been
                               ' saved.
                               QsoData.LoadFinished = True
                               Logger.WriteDebug($"LogHXImporter: Completed. QSOs={QsoData.QSOCount}, Callsigns={QsoData.WorkedCallsigns.Count}, Countries={QsoData.WorkedCountries.Count}, Modegroups={QsoData.WorkedCountriesModegroup.Count} in {sw.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)
                           Catch ex As Exception
                               ' Any failure, including opening the database, ends here instead of
                               ' reaching the awaiting caller.
                               Logger.WriteDebug("LogHXImporter internal error: " & ex.ToString, LogLevel.Error)
                               ' Cache entfernen, weil möglicherweise korrupt
                               Try
                                   ' Without the dictionary caches, the next load falls into the
                                   ' rebuild path, which also drops the known keys. This way a
                                   ' partial run cannot leave keys pointing at data that was never
                                   ' cached.
                                   File.Delete(workedCallsignsCache)
                                   File.Delete(workedCountriesCache)
                                   File.Delete(workedCountriesModegroupCache)
                               Catch
                               End Try
                               QsoData.LoadFinished = False
                           End Try
                       End Sub)
    End Function

End Class
