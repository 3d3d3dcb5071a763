' Builds worked-callsign and worked-country tables from the adif_log table of a SQLite log, and
' does so incrementally. Row ids already processed are kept in a hash file, and the three worked
' dictionaries are persisted as JSON, so a later load reads them back and folds in only rows whose
' id is new. LoadAsync resets Globals.QsoData, restores the caches on a pool thread, streams the
' log rows, then writes every cache back and marks the load finished. The helper call with the CTY
' manager decides whether the in-memory id set is dropped before the caches are reused.
Imports System.IO
Imports System.Data.SQLite
Imports Newtonsoft.Json

<Serializable>
Public Class TwiggerImporter
    ' Change this only if data sets become incompatible with older versions of the Importers
    Private Const ImporterVersion As String = "v3"
    ''' <summary>
    ''' Cache files live beside the executable and are shared by every instance of this importer.
    ''' </summary>
    Private ReadOnly cacheFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    ''' <summary>
    ''' Holds one row id per line. A row whose id is listed here is skipped on the next load, so its
    ''' entries must already be in the three JSON caches below.
    ''' </summary>
    Private ReadOnly knownQsoHashFile As String = Path.Combine(cacheFolder, $"knownqsos.twigger.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = Path.Combine(cacheFolder, $"worked.callsigns.twigger.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = Path.Combine(cacheFolder, $"worked.countries.twigger.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = Path.Combine(cacheFolder, $"worked.countriesmodegroup.twigger.{ImporterVersion}.cache")
    ''' <summary>
    ''' Passed to both helper calls, which take the CTY manager alongside it.
    ''' </summary>
    Private ReadOnly ctyCacheMetaFile As String = Path.Combine(cacheFolder, $"ctyversion.twigger.{ImporterVersion}.txt")
    ''' <summary>
    ''' Holds ids read from knownQsoHashFile plus those added during a load. It lives as long as the
    ''' instance, so a second LoadAsync on the same instance starts with the ids from the first.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)

    ''' <summary>
    ''' Empties only the in-memory id set and leaves the files in cacheFolder as they are, so the
    ''' next LoadAsync reloads ids from knownQsoHashFile if it exists.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    Public Async Function LoadAsync(sqliteFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task
        ' The data is reset before the file check, so a missing file leaves QsoData cleared with
        ' LoadFinished False.
        Globals.QsoData.LoadFinished = False
        Globals.QsoData.ClearAll()

        If Not File.Exists(sqliteFilePath) Then
            Logger.WriteDebug("TwiggerImporter: File not found: " & sqliteFilePath, LogLevel.Warn)
            Return
        End If

        If Not Directory.Exists(cacheFolder) Then Directory.CreateDirectory(cacheFolder)
        ' Read on the calling thread and captured by the worker lambda. It may be Nothing, in
        ' which case every QSO is filed under country UNKNOWN.
        Dim ctyManager = Form1.CTYManager

        Await Task.Run(Sub()
                           Dim sw As New Stopwatch()
                           sw.Start()

                           Try
                               ' When this returns True, the in-memory ids are dropped so that ids
                               ' kept from a previous load cannot make rows be skipped. The array
                               ' lists every cache file tied to the CTY data.
                               If helper.PrepareImporterCacheForCurrentCty(
                                      "TwiggerImporter",
                                      ctyManager,
                                      ctyCacheMetaFile,
                                      {knownQsoHashFile, workedCallsignsCache, workedCountriesCache, workedCountriesModegroupCache}) Then
                                   knownQsoHashes.Clear()
                               End If

                               If File.Exists(knownQsoHashFile) Then
                                   ' UnionWith adds to any ids already in memory rather than
                                   ' replacing them.
                                   knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                               End If

                               If File.Exists(workedCallsignsCache) Then
                                   ' Each deserialized dictionary replaces the one left by
                                   ' ClearAll, and rows skipped below as known count on these
                                   ' restored entries.
                                   Globals.QsoData.WorkedCallsigns = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCallsignsCache))
                               End If

                               If File.Exists(workedCountriesCache) Then
                                   Globals.QsoData.WorkedCountries = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCountriesCache))
                               End If

                               If File.Exists(workedCountriesModegroupCache) Then
                                   Globals.QsoData.WorkedCountriesModegroup = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCountriesModegroupCache))
                               End If

                               ' Read Only=True opens the log without write access, so the import
                               ' never alters it.
                               Using conn As New SQLiteConnection($"Data Source={sqliteFilePath};Version=3;Read Only=True;")
                                   conn.Open()

                                   Dim qsoSQL As String = "SELECT id, call, band, mode, qso_date, time_on FROM adif_log"
                                   Using cmd As New SQLiteCommand(qsoSQL, conn)
                                       Using reader = cmd.ExecuteReader()
                                           Dim currentIndex As Integer = 0
                                           While reader.Read()
                                               ' Reports the running row count every 100 rows (0,
                                               ' 100, 200, ...) from the worker thread. The value
                                               ' is a count, not a percentage.
                                               If currentIndex Mod 100 = 0 Then progress?.Report(currentIndex)

                                               Dim callsign As String = reader("call").ToString().ToUpperInvariant()
                                               Dim band As String = reader("band").ToString().Trim().ToUpperInvariant()
                                               Dim mode As String = reader("mode").ToString().Trim().ToUpperInvariant()
                                               Dim qsoDate As String = reader("qso_date").ToString().Trim()
                                               Dim timeOn As String = reader("time_on").ToString().Trim()
                                               Dim dateTimeStr As String = $"{qsoDate} {timeOn}"

                                               ' The row id is the deduplication key. For example,
                                               ' if id 42 was stored on an earlier load, that row
                                               ' is counted but adds nothing to the worked tables.
                                               Dim UID As String = reader("id").ToString()
                                               If knownQsoHashes.Contains(UID) Then
                                                   currentIndex += 1
                                                   Continue While
                                               Else
                                                   knownQsoHashes.Add(UID)
                                               End If

                                               ' The mode group is used only for the third table.
                                               Dim modeGroup As String = FrequencyManager.GetModeGroup(mode)

                                               If Not Globals.QsoData.WorkedCallsigns.ContainsKey(callsign) Then
                                                   Globals.QsoData.WorkedCallsigns(callsign) = New HashSet(Of (Band As String, Mode As String))
                                               End If
                                               Globals.QsoData.WorkedCallsigns(callsign).Add((band, mode))

                                               ' Falls back to UNKNOWN when there is no CTY manager
                                               ' or the resolved country is blank, so all such
                                               ' calls share one country key.
                                               Dim country As String = "UNKNOWN"
                                               If ctyManager IsNot Nothing Then
                                                   Dim info = ctyManager.ResolveCallsign(callsign)
                                                   If Not String.IsNullOrWhiteSpace(info.Country) Then country = info.Country.ToUpperInvariant()
                                               End If

                                               If Not Globals.QsoData.WorkedCountries.ContainsKey(country) Then
                                                   Globals.QsoData.WorkedCountries(country) = New HashSet(Of (Band As String, Mode As String))
                                               End If
                                               Globals.QsoData.WorkedCountries(country).Add((band, mode))

                                               If Not Globals.QsoData.WorkedCountriesModegroup.ContainsKey(country) Then
                                                   Globals.QsoData.WorkedCountriesModegroup(country) = New HashSet(Of (Band As String, Mode As String))
                                               End If
                                               ' Uses the same country key as WorkedCountries, but
                                               ' the tuple's Mode field holds the mode group, so
                                               ' two modes of one group on one band collapse into a
                                               ' single entry.
                                               Globals.QsoData.WorkedCountriesModegroup(country).Add((band, modeGroup))

                                               currentIndex += 1
                                           End While

                                           ' currentIndex counts every row read, including skipped
                                           ' ones, so QSOCount is the full row count of adif_log,
                                           ' not the number of new rows.
                                           Globals.QsoData.QSOCount = currentIndex
                                       End Using
                                   End Using
                               End Using

                               ' These are counts of distinct country keys, and UNKNOWN is
                               ' included whenever it was used.
                               Globals.QsoData.WorkedCountriesCount = Globals.QsoData.WorkedCountries.Count
                               Globals.QsoData.WorkedCountriesModegroupCount = Globals.QsoData.WorkedCountriesModegroup.Count

                               Logger.WriteDebug("TwiggerImporter: Saving caches...", LogLevel.Info)
                               ' Caches are written only after the whole read succeeds. An
                               ' exception earlier leaves the files as they were on disk.
                               File.WriteAllLines(knownQsoHashFile, knownQsoHashes)

                               File.WriteAllText(workedCallsignsCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCallsigns))

                               File.WriteAllText(workedCountriesCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCountries))

                               File.WriteAllText(workedCountriesModegroupCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCountriesModegroup))

                               ' Recorded after all caches are written, pairing the saved files
                               ' with the CTY data used to build them.
                               helper.SaveImporterCtyCacheVersion("TwiggerImporter", ctyManager, ctyCacheMetaFile)

                               Globals.QsoData.LoadFinished = True
                               sw.Stop()
                               Logger.WriteDebug($"TwiggerImporter: Completed. QSOs={Globals.QsoData.QSOCount}, Callsigns={Globals.QsoData.WorkedCallsigns.Count}, Countries={Globals.QsoData.WorkedCountries.Count}, Modegroups={Globals.QsoData.WorkedCountriesModegroup.Count} in {sw.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)

                           Catch ex As Exception
                               ' The exception is logged and not rethrown, so the awaiting caller
                               ' sees normal completion and must check LoadFinished.
                               Logger.WriteDebug($"TwiggerImporter failed: {ex}", LogLevel.Error)
                               Globals.QsoData.LoadFinished = False
                           End Try
                       End Sub)
    End Function
End Class
