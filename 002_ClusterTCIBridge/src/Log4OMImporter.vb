' Imports the QSO rows of a Log4OM SQLite log into the shared QsoData tables of worked callsigns,
' worked countries and worked country/mode-group pairs, and keeps on-disk caches so that later
' runs only process rows whose qsoid has not been seen. LoadAsync resets QsoData and renames older
' sqlite-named cache files to their log4om names. On a worker thread it then drops the caches if
' the CTY data changed, reloads the qsoid set and the JSON caches, reads every LOG row and writes
' all caches back. LoadFinished becomes True only when the whole pass and the cache save succeed.
Imports System.Data.SQLite
Imports System.IO
Imports Newtonsoft.Json

<Serializable()>
Public Class Log4OMImporter

    ''' <summary>
    ''' Part of every cache file name, so changing this value makes the importer ignore all earlier
    ''' cache files and run a full import.
    ''' </summary>
    Private Const ImporterVersion As String = "v4"

    ''' <summary>
    ''' Caches live next to the executable, so the running process needs write access to that
    ''' directory.
    ''' </summary>
    Private ReadOnly cacheFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    Private ReadOnly knownQsoHashFile As String = Path.Combine(cacheFolder, $"knownqsos.log4om.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = Path.Combine(cacheFolder, $"worked.callsigns.log4om.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = Path.Combine(cacheFolder, $"worked.countries.log4om.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = Path.Combine(cacheFolder, $"worked.countriesmodegroup.log4om.{ImporterVersion}.cache")
    Private ReadOnly ctyCacheMetaFile As String = Path.Combine(cacheFolder, $"ctyversion.log4om.{ImporterVersion}.txt")

    ''' <summary>
    ''' Holds the qsoid values already imported; it lives as long as this instance and is cleared
    ''' only by ClearAllCaches, a CTY change or an unreadable cache.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)()

    ''' <summary>
    ''' Clears only the in-memory qsoid set; the cache files stay on disk and are read again by the
    ''' next LoadAsync.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    ''' <summary>
    ''' Renames the four sqlite-named cache files to the log4om names by copy then delete, and only
    ''' when the new file does not exist yet, so an existing log4om cache is never overwritten.
    ''' </summary>
    Private Sub MigrateOldCacheFiles()
        Dim legacyFiles As New Dictionary(Of String, String) From {
        {$"knownqsos.sqlite.{ImporterVersion}.hashset", $"knownqsos.log4om.{ImporterVersion}.hashset"},
        {$"worked.callsigns.sqlite.{ImporterVersion}.cache", $"worked.callsigns.log4om.{ImporterVersion}.cache"},
        {$"worked.countries.sqlite.{ImporterVersion}.cache", $"worked.countries.log4om.{ImporterVersion}.cache"},
        {$"worked.countriesmodegroup.sqlite.{ImporterVersion}.cache", $"worked.countriesmodegroup.log4om.{ImporterVersion}.cache"}
    }

        For Each kvp In legacyFiles
            Dim oldFile = Path.Combine(cacheFolder, kvp.Key)
            Dim newFile = Path.Combine(cacheFolder, kvp.Value)

            Try
                ' If the cache folder does not exist yet, both checks are false and nothing
                ' happens for that pair.
                If File.Exists(oldFile) AndAlso Not File.Exists(newFile) Then
                    File.Copy(oldFile, newFile, False)
                    File.Delete(oldFile)
                End If
            Catch ex As Exception
                ' A failure for one pair is logged and the loop goes on with the others.
                Logger.WriteDebug($"Cache-Migration failed for {oldFile}: {ex.Message}", LogLevel.Warn)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' QsoData is shared state: it is cleared before any check, so a missing log file leaves it
    ''' empty with LoadFinished False.
    ''' </summary>
    Public Async Function LoadAsync(log4omFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task
        QsoData.LoadFinished = False
        QsoData.ClearAll()

        MigrateOldCacheFiles()

        If Not File.Exists(log4omFilePath) Then
            Logger.WriteDebug($"Log4OMImporterv: File not found: {log4omFilePath}", LogLevel.Warn)
            Return
        End If

        If Not Directory.Exists(cacheFolder) Then
            Directory.CreateDirectory(cacheFolder)
            Logger.WriteDebug($"Log4OMImporter: cache-hash folder created at {cacheFolder}", LogLevel.Info)
        End If

        ' The CTY manager is read here on the calling thread and captured for the worker, which
        ' may be Nothing; every country then becomes UNKNOWN.
        Dim ctyMgr = Form1.CTYManager

        Await Task.Run(Sub()
                           Logger.WriteDebug($"Log4OMImporter: Task started (ImporterVersion={ImporterVersion})", LogLevel.DebugLevel)

                           Dim stopwatch = New Stopwatch()
                           stopwatch.Start()

                           Try
                               ' ==========================================
                               ' Für neue CTY Version :   Caches leeren
                               ' ==========================================
                               If helper.PrepareImporterCacheForCurrentCty("Log4OMImporter", ctyMgr, ctyCacheMetaFile, New String() {
    knownQsoHashFile,
    workedCallsignsCache,
    workedCountriesCache,
    workedCountriesModegroupCache
}) Then
                                   ' When the helper returns True the in-memory qsoid set is
                                   ' emptied too, so it cannot mark rows as done whose data was
                                   ' thrown away.
                                   knownQsoHashes.Clear()
                               End If


                               ' ==========================================
                               ' Bekannte QSO-Hashes laden
                               ' ==========================================
                               If File.Exists(knownQsoHashFile) Then
                                   Logger.WriteDebug("Log4OMImporter: Loading known QSO hashes...", LogLevel.Info)
                                   ' UnionWith keeps qsoids already in memory from an earlier call
                                   ' on this instance and adds the lines from the file, one qsoid
                                   ' per line.
                                   knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                                   Logger.WriteDebug($"Log4OMImporter: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                               End If

                               ' ==========================================
                               ' Caches laden
                               ' =========================================
                               Try
                                   If File.Exists(workedCallsignsCache) Then
                                       ' Each cache replaces the dictionary that ClearAll left in
                                       ' QsoData; a missing file leaves that table as it was after
                                       ' the reset.
                                       QsoData.WorkedCallsigns =
                                           JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCallsignsCache))
                                       Logger.WriteDebug("Log4OMImporter: Loaded WorkedCallsigns cache", LogLevel.Info)
                                   End If

                                   If File.Exists(workedCountriesCache) Then
                                       QsoData.WorkedCountries =
                                           JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCountriesCache))
                                       Logger.WriteDebug("Log4OMImporter: Loaded WorkedCountries cache", LogLevel.Info)
                                   End If

                                   If File.Exists(workedCountriesModegroupCache) Then
                                       QsoData.WorkedCountriesModegroup =
                                           JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCountriesModegroupCache))
                                       Logger.WriteDebug("Log4OMImporter: Loaded WorkedCountriesModegroup cache", LogLevel.Info)
                                   End If
                               Catch ex As Exception
                                   Logger.WriteDebug("Log4OMImporter: Cache unreadable, full import: " & ex.Message, LogLevel.Warn)
                                   ' Any cache read error resets all three tables and the qsoid
                                   ' set, so every row in the log is imported again and the caches
                                   ' are rebuilt consistently.
                                   knownQsoHashes.Clear()
                                   QsoData.WorkedCallsigns = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))()
                                   QsoData.WorkedCountries = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))()
                                   QsoData.WorkedCountriesModegroup = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))()
                               End Try


                               ' ==========================================
                               ' Database-Connection
                               ' ==========================================
                               Using sqlite_conn = New SQLiteConnection($"Data Source={log4omFilePath};Version=3;Read Only=True;")
                                   sqlite_conn.Open()

                                   Dim sqlQuery = "SELECT qsoid, callsign, band, mode, qsodate FROM LOG"
                                   Using command As New SQLiteCommand(sqlQuery, sqlite_conn)
                                       Using reader As SQLiteDataReader = command.ExecuteReader()
                                           Dim qsoCount As Integer = 0
                                           While reader.Read()

                                               ' Progress is reported on rows 0, 100, 200 and so
                                               ' on; skipped rows count too, so the numbers follow
                                               ' rows read, not rows imported.
                                               If qsoCount Mod 100 = 0 Then
                                                   QsoData.CurrentCount = qsoCount
                                                   progress?.Report(qsoCount)
                                               End If

                                               Dim call_val = reader("callsign").ToString().ToUpperInvariant()
                                               Dim band_val = reader("band").ToString().Trim().ToUpperInvariant()
                                               ' Brings band names to a spaced form, for example
                                               ' "20M" becomes "20 M", while "20 M" is left as is
                                               ' because it already contains a space.
                                               If band_val.EndsWith("M") AndAlso Not band_val.Contains(" ") Then
                                                   band_val = band_val.Insert(band_val.Length - 1, " ")
                                               End If
                                               Dim mode_val = reader("mode").ToString().Trim().ToUpperInvariant()
                                               ' Both sidebands are merged into SSB so they share
                                               ' one worked entry per band.
                                               If mode_val = "USB" OrElse mode_val = "LSB" Then
                                                   mode_val = "SSB"
                                               End If
                                               Dim qsodate_val = reader("qsodate").ToString()
                                               Dim qsoid_val = reader("qsoid").ToString()


                                               ' The row's qsoid is the key of the set; a known row
                                               ' is counted but adds nothing, because its entries
                                               ' came from the reloaded caches.
                                               If knownQsoHashes.Contains(qsoid_val) Then
                                                   qsoCount += 1
                                                   Continue While
                                               End If

                                               knownQsoHashes.Add(qsoid_val)

                                               ' The mode group is used only for the
                                               ' country/mode-group table; the other two tables
                                               ' keep the normalized mode itself.
                                               Dim modeGroup As String = FrequencyManager.GetModeGroup(mode_val)

                                               ' Each callsign maps to a set of (band, mode) pairs,
                                               ' so the same combination worked twice is stored
                                               ' once.
                                               If Not QsoData.WorkedCallsigns.ContainsKey(call_val) Then
                                                   QsoData.WorkedCallsigns(call_val) = New HashSet(Of (String, String))()
                                               End If

                                               QsoData.WorkedCallsigns(call_val).Add((band_val, mode_val))

                                               ' Country stays UNKNOWN when there is no CTY
                                               ' manager, when the resolved country is blank, or
                                               ' when the lookup throws; such calls are grouped
                                               ' under that key.
                                               Dim country As String = "UNKNOWN"
                                               Try
                                                   'CTYManager
                                                   If ctyMgr IsNot Nothing Then
                                                       Dim ctyResult As CTYResolvedInfo = ctyMgr.ResolveCallsign(call_val)
                                                       If Not String.IsNullOrWhiteSpace(ctyResult.Country) Then
                                                           ' Upper-casing keeps country keys uniform across
                                                           ' different casings from the CTY data.
                                                           country = ctyResult.Country.ToUpperInvariant()
                                                       End If
                                                   End If
                                               Catch ex As Exception
                                                   Logger.WriteDebug($"Log4OMImporter: Matching error {call_val}: {ex.Message}", LogLevel.Warn)
                                               End Try

                                               If Not QsoData.WorkedCountries.ContainsKey(country) Then
                                                   QsoData.WorkedCountries(country) = New HashSet(Of (String, String))()
                                               End If
                                               QsoData.WorkedCountries(country).Add((band_val, mode_val))

                                               If Not QsoData.WorkedCountriesModegroup.ContainsKey(country) Then
                                                   QsoData.WorkedCountriesModegroup(country) = New HashSet(Of (String, String))()
                                               End If
                                               QsoData.WorkedCountriesModegroup(country).Add((band_val, modeGroup))
                                               qsoCount += 1
                                           End While
                                           ' Total of all rows read, known and new alike.
                                           QsoData.QSOCount = qsoCount
                                       End Using
                                   End Using
                               End Using

                               ' Final count reported here and again after saving, so a listener
                               ' sees the full total even when the last row was not a multiple of
                               ' 100.
                               progress?.Report(CInt(QsoData.QSOCount))

                               ' ==========================================
                               ' Update der globalen Zähler
                               ' ==========================================
                               QsoData.WorkedCountriesCount = QsoData.WorkedCountries.Count
                               QsoData.WorkedCountriesModegroupCount = QsoData.WorkedCountriesModegroup.Count

                               ' ==========================================
                               ' Caches speichern
                               ' ==========================================
                               Logger.WriteDebug("Log4OMImporter: Saving caches...", LogLevel.Info)

                               ' The qsoid set is saved before the three JSON tables; all four
                               ' must be written before the CTY version is stored.
                               File.WriteAllLines(knownQsoHashFile, knownQsoHashes)

                               File.WriteAllText(workedCallsignsCache, JsonConvert.SerializeObject(QsoData.WorkedCallsigns))

                               File.WriteAllText(workedCountriesCache, JsonConvert.SerializeObject(QsoData.WorkedCountries))

                               File.WriteAllText(workedCountriesModegroupCache, JsonConvert.SerializeObject(QsoData.WorkedCountriesModegroup))

                               ' Runs only after every cache file was written; an exception before
                               ' this point skips it.
                               helper.SaveImporterCtyCacheVersion("Log4OMImporter", ctyMgr, ctyCacheMetaFile)

                               progress?.Report(CInt(QsoData.QSOCount))
                               ' Set only on the success path; the catch below sets it False
                               ' again.
                               QsoData.LoadFinished = True

                               stopwatch.Stop()
                               Logger.WriteDebug($"Log4OMImporter: Completed. QSOs={QsoData.QSOCount}, Callsigns={QsoData.WorkedCallsigns.Count}, " &
                              $"Countries={QsoData.WorkedCountries.Count}, Modegroups={QsoData.WorkedCountriesModegroup.Count} in {stopwatch.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)

                           Catch ex As Exception
                               ' The exception is logged and not rethrown, so the awaited task
                               ' completes normally and callers must check LoadFinished to know
                               ' whether the import worked.
                               Logger.WriteDebug("Log4OMImporter failed: " & ex.ToString(), LogLevel.Error)
                               QsoData.LoadFinished = False
                           End Try
                       End Sub)

    End Function


End Class
