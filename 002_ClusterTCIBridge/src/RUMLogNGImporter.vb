' Builds worked-callsign and worked-country tables from a RUMLog NG SQLite logbook, adding to them
' from JSON and text caches kept beside the executable. LoadAsync resets the shared QsoData,
' checks the CTY cache state, reloads cached sets and the set of already-seen row ids, then reads
' every logbook row on a background task. Rows whose id is already known are skipped, so only new
' QSOs are added to the sets. At the end all sets and ids are written back, the CTY version is
' saved, and QsoData.LoadFinished is set True only if no exception occurred.
Imports System.Data.SQLite
Imports System.IO
Imports Newtonsoft.Json

<Serializable>
Public Class RUMLogNGImporter
    Private Const ImporterVersion As String = "v2"
    ''' <summary>
    ''' Caches live in a subfolder of the application's base directory, not in the user's profile or
    ''' beside the logbook.
    ''' </summary>
    Private ReadOnly cacheFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")

    ''' <summary>
    ''' ImporterVersion is part of every cache file name, so changing it makes the importer read and
    ''' write a fresh set of files.
    ''' </summary>
    Private ReadOnly knownQsoHashFile As String = IO.Path.Combine(cacheFolder, $"knownqsos.rumlogng.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = IO.Path.Combine(cacheFolder, $"worked.callsigns.rumlogng.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = IO.Path.Combine(cacheFolder, $"worked.countries.rumlogng.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = IO.Path.Combine(cacheFolder, $"worked.countriesmodegroup.rumlogng.{ImporterVersion}.cache")
    Private ReadOnly ctyCacheMetaFile As String = IO.Path.Combine(cacheFolder, $"ctyversion.rumlogng.{ImporterVersion}.txt")
    ''' <summary>
    ''' Holds logbook row ids (not computed hashes) already folded into QsoData; it lives as long as
    ''' this instance and is extended from the id file on each load.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)

    ''' <summary>
    ''' Only the in-memory id set is emptied; the id file stays on disk and is merged back in by the
    ''' next LoadAsync.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is not valid JSON, which callers treat as a signal to rebuild;
    ''' file read errors are not caught here and reach the caller's handler.
    ''' </summary>
    Private Shared Function ReadCache(path As String) As Dictionary(Of String, HashSet(Of (band As String, mode As String)))
        Try
            Return JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (band As String, mode As String))))(File.ReadAllText(path))
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    Public Async Function LoadAsync(sqliteFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task
        ' Shared state is reset before the file check, so a missing logbook leaves QsoData empty
        ' and LoadFinished False.
        QsoData.LoadFinished = False
        QsoData.ClearAll()

        If Not File.Exists(sqliteFilePath) Then
            WriteDebug($"RUMLogNGImporter: File not found: {sqliteFilePath}", LogLevel.Warn)
            Exit Function
        End If

        If Not Directory.Exists(cacheFolder) Then
            Directory.CreateDirectory(cacheFolder)
        End If

        ' The CTY manager is read on the calling thread and captured for use inside the background
        ' task.
        Dim ctyManager = Form1.CTYManager

        Await Task.Run(Sub()
                           Dim sw As New Stopwatch()
                           sw.Start()

                           Try
                               ' When this returns True, the in-memory id set is emptied so every
                               ' logbook row is counted again against the current CTY data.
                               If PrepareImporterCacheForCurrentCty("RUMLogNGImporter", ctyManager, ctyCacheMetaFile, knownQsoHashFile, workedCallsignsCache, workedCountriesCache, workedCountriesModegroupCache) Then
                                   knownQsoHashes.Clear()
                               End If


                               ' Gecachte Daten laden
                               If File.Exists(knownQsoHashFile) Then
                                   knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                               End If

                               If File.Exists(workedCallsignsCache) Then
                                   Dim loaded = ReadCache(workedCallsignsCache)
                                   If loaded Is Nothing Then
                                       ' A corrupt cache forces a full re-scan by forgetting all
                                       ' known ids; sets loaded from other caches stay, and
                                       ' re-adding rows to them is harmless because hash sets
                                       ' ignore duplicates.
                                       knownQsoHashes.Clear()
                                   Else
                                       QsoData.WorkedCallsigns = loaded
                                   End If
                               End If
                               If File.Exists(workedCountriesCache) Then
                                   Dim loaded = ReadCache(workedCountriesCache)
                                   If loaded Is Nothing Then
                                       knownQsoHashes.Clear()
                                   Else
                                       QsoData.WorkedCountries = loaded
                                   End If
                               End If

                               If File.Exists(workedCountriesModegroupCache) Then
                                   Dim loaded = ReadCache(workedCountriesModegroupCache)
                                   If loaded Is Nothing Then
                                       knownQsoHashes.Clear()
                                   Else
                                       QsoData.WorkedCountriesModegroup = loaded
                                   End If
                               End If


                               ' The logbook is opened read-only, so the importer cannot change
                               ' the user's log.
                               Using conn As New SQLiteConnection($"Data Source={sqliteFilePath};Version=3;Read Only=True;")
                                   conn.Open()

                                   Dim sql As String = "SELECT id, callsign, band, mode, [datetime] FROM logbook"

                                   Using cmd As New SQLiteCommand(sql, conn)
                                       Using reader As SQLiteDataReader = cmd.ExecuteReader()
                                           Dim index As Integer = 0
                                           While reader.Read()
                                               ' index counts every row, skipped ones included, so
                                               ' progress is reported at rows 0, 100, 200 and so
                                               ' on.
                                               If index Mod 100 = 0 Then progress?.Report(index)
                                               Dim callsign As String = reader("callsign").ToString().ToUpperInvariant()
                                               Dim band As String = reader("band").ToString().Trim().ToUpperInvariant()
                                               ' Brings bands into the "20 M" form: "20M" becomes
                                               ' "20 M", while "20 M" already has a space and is
                                               ' left as is.
                                               If band.EndsWith("M") AndAlso Not band.Contains(" ") Then
                                                   band = band.Insert(band.Length - 1, " ")
                                               End If
                                               Dim mode As String = reader("mode").ToString().Trim().ToUpperInvariant()
                                               Dim datetime As String = reader("datetime").ToString()
                                               ' The logbook's id column is the dedup key; two rows
                                               ' with the same callsign, band and mode still both
                                               ' count as seen ids.
                                               Dim hash As String = reader("id").ToString()

                                               ' A known id means this row's band and mode are
                                               ' already in the loaded sets, so it only counts
                                               ' toward index.
                                               If knownQsoHashes.Contains(hash) Then
                                                   index += 1
                                                   Continue While
                                               Else
                                                   knownQsoHashes.Add(hash)
                                               End If


                                               ' The mode-group table stores the group in the
                                               ' tuple's mode field, for example a (band, group)
                                               ' pair instead of (band, mode).
                                               Dim modeGroup As String = FrequencyManager.GetModeGroup(mode)

                                               If Not QsoData.WorkedCallsigns.ContainsKey(callsign) Then
                                                   QsoData.WorkedCallsigns(callsign) = New HashSet(Of (band As String, mode As String))
                                               End If
                                               QsoData.WorkedCallsigns(callsign).Add((band, mode))

                                               ' Rows fall under "UNKNOWN" when no CTY manager
                                               ' exists or the resolved country is blank.
                                               Dim country As String = "UNKNOWN"
                                               If ctyManager IsNot Nothing Then
                                                   Dim info As CTYResolvedInfo = ctyManager.ResolveCallsign(callsign)
                                                   If Not String.IsNullOrWhiteSpace(info.Country) Then
                                                       country = info.Country.ToUpperInvariant()
                                                   End If
                                               End If

                                               If Not QsoData.WorkedCountries.ContainsKey(country) Then
                                                   QsoData.WorkedCountries(country) = New HashSet(Of (band As String, mode As String))
                                               End If
                                               QsoData.WorkedCountries(country).Add((band, mode))

                                               If Not QsoData.WorkedCountriesModegroup.ContainsKey(country) Then
                                                   QsoData.WorkedCountriesModegroup(country) = New HashSet(Of (band As String, mode As String))
                                               End If
                                               QsoData.WorkedCountriesModegroup(country).Add((band, modeGroup))

                                               index += 1
                                           End While
                                           ' QSOCount is the number of rows read, known and new
                                           ' alike, not only rows added in this run.
                                           QsoData.QSOCount = index
                                       End Using
                                   End Using
                               End Using

                               ' Countries are counted as distinct dictionary keys, so "UNKNOWN"
                               ' counts as one entry if any row fell into it.
                               QsoData.WorkedCountriesCount = QsoData.WorkedCountries.Count
                               QsoData.WorkedCountriesModegroupCount = QsoData.WorkedCountriesModegroup.Count

                               ' Caches speichern
                               WriteDebug("RUMLogNGImporter: Saving caches...", LogLevel.Info)

                               File.WriteAllText(workedCallsignsCache, JsonConvert.SerializeObject(QsoData.WorkedCallsigns))
                               File.WriteAllText(workedCountriesCache, JsonConvert.SerializeObject(QsoData.WorkedCountries))

                               File.WriteAllText(workedCountriesModegroupCache, JsonConvert.SerializeObject(QsoData.WorkedCountriesModegroup))
                               ' Saving the ids lets the next run skip every row processed here.
                               File.WriteAllLines(knownQsoHashFile, knownQsoHashes)
                               ' Schreibe die aktuelle CTY-Version in die Datei
                               ' Nach erfolgreichem Import:
                               helper.SaveImporterCtyCacheVersion("RUMLogNGImporter", ctyManager, ctyCacheMetaFile)

                               ' Positiv abgeschlossen
                               QsoData.LoadFinished = True

                               sw.Stop()
                               WriteDebug($"RUMLogNGImporter: Completed. QSOs={QsoData.QSOCount}, Callsigns={QsoData.WorkedCallsigns.Count}, Countries={QsoData.WorkedCountries.Count}, Modegroups={QsoData.WorkedCountriesModegroup.Count} in {sw.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)

                           Catch ex As Exception
                               ' Any failure while reading caches, querying or writing leaves
                               ' LoadFinished False, and caches written before the failure stay on
                               ' disk.
                               WriteDebug("RUMLogNGImporter failed: " & ex.ToString(), LogLevel.Error)
                               QsoData.LoadFinished = False
                           End Try
                       End Sub)
    End Function
End Class
