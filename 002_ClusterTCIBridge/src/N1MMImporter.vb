' Builds worked-before tables from an N1MM SQLite contest log. LoadAsync reads the DXLOG rows of
' the chosen contests on a worker thread and resolves each callsign to a country through the CTY
' manager. It then fills the callsign, country and country-by-mode-group dictionaries in
' Globals.QsoData. Row IDs already processed are kept in knownQsoHashes and written to disk beside
' JSON copies of the three dictionaries. A later load therefore restores the dictionaries from the
' cache and processes only rows whose ID is new.
Imports System.Data.SQLite
Imports System.IO
Imports Newtonsoft.Json
Imports System.Collections.Concurrent

<Serializable()>
Public Class N1MMImporter

    ''' <summary>
    ''' Part of every cache file name, so changing it makes the importer ignore the older files and
    ''' build fresh ones from the log.
    ''' </summary>
    Private Const ImporterVersion As String = "v2"

    Private ReadOnly cacheFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")

    ''' <summary>
    ''' Holds one row ID per line, while the three JSON files below hold what those rows
    ''' contributed, so the four files must stay in step: an ID listed here whose data is missing
    ''' from the JSON is skipped and never counted.
    ''' </summary>
    Private ReadOnly knownQsoHashFile As String = IO.Path.Combine(cacheFolder, $"knownqsos.n1mm.sqlite.{ImporterVersion}.json.hashset")
    Private ReadOnly workedCallsignsCache As String = IO.Path.Combine(cacheFolder, $"worked.callsigns.n1mm.sqlite.{ImporterVersion}.json")
    Private ReadOnly workedCountriesCache As String = IO.Path.Combine(cacheFolder, $"worked.countries.n1mm.sqlite.{ImporterVersion}.json")
    Private ReadOnly workedCountriesModegroupCache As String = IO.Path.Combine(cacheFolder, $"worked.countriesmodegroup.n1mm.sqlite.{ImporterVersion}.json")
    ''' <summary>
    ''' Passed to the helper's CTY check together with the four cache files, and rewritten at the
    ''' end of each successful load.
    ''' </summary>
    Private ReadOnly ctyCacheMetaFile As String = IO.Path.Combine(cacheFolder, $"ctyversion.n1mm.sqlite.{ImporterVersion}.txt")

    ''' <summary>
    ''' IDs of log rows already folded into the worked dictionaries. The set lives on the instance,
    ''' so a second LoadAsync on the same object still holds the earlier IDs unless ClearAllCaches
    ''' runs or the CTY check empties it.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)()

    ''' <summary>
    ''' Matches the numeric Band column by exact equality only: "14" parses to 14 and gives "20 M",
    ''' while "14.074", an unlisted value or text that does not parse gives "UNKNOWN". The invariant
    ''' culture makes the decimal point read the same on any system locale.
    ''' </summary>
    Private Function FrequencyToBand(freq As String) As String
        Dim freqVal As Double
        If Double.TryParse(freq, System.Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, freqVal) Then
            Select Case freqVal
                Case 1.8 : Return "160 M"
                Case 3.5 : Return "80 M"
                Case 7 : Return "40 M"
                Case 10 : Return "30 M"
                Case 14 : Return "20 M"
                Case 18 : Return "17 M"
                Case 21 : Return "15 M"
                Case 24 : Return "12 M"
                Case 28 : Return "10 M"
                Case 50 : Return "6 M"
                Case 144 : Return "2 M"
                Case Else : Return "UNKNOWN"
            End Select
        Else
            Return "UNKNOWN"
        End If
    End Function

    ''' <summary>
    ''' Empties only the in-memory ID set; the cache files stay on disk and are merged back in by
    ''' the next LoadAsync.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    ''' <summary>
    ''' LoadFinished is set False and QsoData is cleared before anything else, so callers see an
    ''' empty, unfinished state until the worker's last step. A missing database file or any
    ''' exception leaves LoadFinished False.
    ''' </summary>
    Public Async Function LoadAsync(sqliteFilePath As String, contestNrs As IEnumerable(Of String), Optional progress As IProgress(Of Integer) = Nothing) As Task
        Globals.QsoData.LoadFinished = False
        Globals.QsoData.ClearAll()

        If Not File.Exists(sqliteFilePath) Then
            WriteDebug("N1MMImporter: File not found: " & sqliteFilePath, LogLevel.Warn)
            Exit Function
        End If

        If Not Directory.Exists(cacheFolder) Then
            Directory.CreateDirectory(cacheFolder)
            WriteDebug("N1MMImporter: cache-hash folder created at " & cacheFolder, LogLevel.Info)
        End If
        ' Read on the calling thread before the worker starts, and the same reference serves both
        ' the cache check and every callsign lookup.
        Dim ctyManager As CTYDataManager = Form1.CTYManager

        Await Task.Run(Sub()
                           Dim totalSw As New Stopwatch()
                           totalSw.Start()
                           Try


                               ' When the helper returns True, the in-memory ID set is emptied
                               ' before the ID file is merged in below.
                               If helper.PrepareImporterCacheForCurrentCty(
                                    "N1MMImporter",
                                    ctyManager,
                                    ctyCacheMetaFile,
                                    {knownQsoHashFile, workedCallsignsCache, workedCountriesCache, workedCountriesModegroupCache}) Then
                                   knownQsoHashes.Clear()
                               End If

                               If File.Exists(knownQsoHashFile) Then
                                   ' UnionWith adds the file's IDs to whatever the set already
                                   ' holds, so IDs from earlier loads on this instance are kept.
                                   knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                                   WriteDebug($"N1MMImporter: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                               End If

                               If File.Exists(workedCallsignsCache) Then
                                   ' Each cached dictionary replaces the empty one ClearAll left,
                                   ' so rows skipped below still count through these restored
                                   ' entries.
                                   Globals.QsoData.WorkedCallsigns =
                                        JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (String, String))))(File.ReadAllText(workedCallsignsCache))
                               End If

                               If File.Exists(workedCountriesCache) Then
                                   Globals.QsoData.WorkedCountries =
                                        JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (String, String))))(File.ReadAllText(workedCountriesCache))
                               End If

                               If File.Exists(workedCountriesModegroupCache) Then
                                   Globals.QsoData.WorkedCountriesModegroup =
                                        JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (String, String))))(File.ReadAllText(workedCountriesModegroupCache))
                               End If

                               Using connection As New SQLiteConnection($"Data Source={sqliteFilePath};Version=3;Read Only=True;")
                                   connection.Open()

                                   ' One numbered parameter per contest. Three contests give "IN
                                   ' (@contest0,@contest1,@contest2)", and the loop below binds
                                   ' the values by the same index.
                                   Dim contestIdList = contestNrs.ToList()
                                   Dim contestParamNames As New List(Of String)()
                                   For idx As Integer = 0 To contestIdList.Count - 1
                                       contestParamNames.Add("@contest" & idx)
                                   Next
                                   Dim selectSql = $"SELECT ID, ContestNR, Call, Mode, Band FROM DXLOG WHERE ContestNR IN ({String.Join(",", contestParamNames)})"
                                   Using selectCmd As New SQLiteCommand(selectSql, connection)
                                       For idx As Integer = 0 To contestIdList.Count - 1
                                           selectCmd.Parameters.AddWithValue(contestParamNames(idx), contestIdList(idx))
                                       Next
                                       Using reader As SQLiteDataReader = selectCmd.ExecuteReader()
                                           Dim i As Integer = 0
                                           While reader.Read()
                                               ' Progress is published at rows 0, 100, 200 and so
                                               ' on, and skipped rows are counted too.
                                               If i Mod 100 = 0 Then
                                                   Globals.QsoData.CurrentCount = i
                                                   progress?.Report(i)
                                               End If
                                               Dim qsoId = reader("ID").ToString()
                                               ' A known ID still advances i, so QSOCount ends up
                                               ' as the number of selected rows, not the number
                                               ' newly processed.
                                               If knownQsoHashes.Contains(qsoId) Then
                                                   i += 1
                                                   Continue While
                                               End If
                                               knownQsoHashes.Add(qsoId)

                                               ' Trimming and upper-casing make spelling variants
                                               ' of the same call and mode share one key and one
                                               ' pair.
                                               Dim call1 = reader("Call").ToString().Trim().ToUpperInvariant()
                                               Dim mode = reader("Mode").ToString().Trim().ToUpperInvariant()
                                               Dim band = Convert.ToString(reader("Band"), Globalization.CultureInfo.InvariantCulture)
                                               Dim fmtBand = FrequencyToBand(band)
                                               Dim modegroup = FrequencyManager.GetModeGroup(mode)
                                               ' Each callsign maps to a set of (band, mode) pairs,
                                               ' and the HashSet ignores repeats of the same pair.
                                               If Not Globals.QsoData.WorkedCallsigns.ContainsKey(call1) Then
                                                   Globals.QsoData.WorkedCallsigns(call1) = New HashSet(Of (String, String))()
                                               End If
                                               Globals.QsoData.WorkedCallsigns(call1).Add((fmtBand, mode))
                                               Dim matchingCountry As String = "UNKNOWN"

                                               ' A lookup error is logged and the QSO is filed
                                               ' under "UNKNOWN". The same happens when no manager
                                               ' is available or the resolved country is blank.
                                               Try
                                                   If ctyManager IsNot Nothing Then
                                                       Dim info As CTYResolvedInfo = ctyManager.ResolveCallsign(call1)
                                                       If Not String.IsNullOrWhiteSpace(info.Country) Then
                                                           matchingCountry = info.Country.ToUpperInvariant()
                                                       End If
                                                   End If
                                               Catch ex As Exception
                                                   WriteDebug($"N1MMImporter: Matching error {call1}: {ex.Message}", LogLevel.Warn)
                                               End Try

                                               If Not Globals.QsoData.WorkedCountries.ContainsKey(matchingCountry) Then
                                                   Globals.QsoData.WorkedCountries(matchingCountry) = New HashSet(Of (String, String))()
                                               End If
                                               Globals.QsoData.WorkedCountries(matchingCountry).Add((fmtBand, mode))

                                               ' Uses the same country key, but paired with the
                                               ' mode group instead of the exact mode, so several
                                               ' modes of one group count once per band.
                                               If Not Globals.QsoData.WorkedCountriesModegroup.ContainsKey(matchingCountry) Then
                                                   Globals.QsoData.WorkedCountriesModegroup(matchingCountry) = New HashSet(Of (String, String))()
                                               End If
                                               Globals.QsoData.WorkedCountriesModegroup(matchingCountry).Add((fmtBand, modegroup))

                                               i += 1
                                           End While

                                           Globals.QsoData.QSOCount = i
                                       End Using
                                   End Using
                               End Using
                               ' Reached only if the whole read succeeded; an exception above
                               ' jumps to the Catch and leaves the previous cache files as they
                               ' were.
                               File.WriteAllLines(knownQsoHashFile, knownQsoHashes)
                               File.WriteAllText(workedCallsignsCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCallsigns))
                               File.WriteAllText(workedCountriesCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCountries))
                               File.WriteAllText(workedCountriesModegroupCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCountriesModegroup))

                               ' Saved only after all four cache files were written.
                               helper.SaveImporterCtyCacheVersion("N1MMImporter", ctyManager, ctyCacheMetaFile)


                               progress?.Report(CInt(Globals.QsoData.QSOCount))

                               ' Counts distinct country keys, which include "UNKNOWN" whenever
                               ' any call could not be resolved.
                               Globals.QsoData.WorkedCountriesCount = Globals.QsoData.WorkedCountries.Count
                               Globals.QsoData.WorkedCountriesModegroupCount = Globals.QsoData.WorkedCountriesModegroup.Count

                               Globals.QsoData.LoadFinished = True

                               totalSw.Stop()
                               WriteDebug($"N1MMImporter: Completed. QSOs={Globals.QsoData.QSOCount} in {totalSw.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)
                           Catch ex As Exception
                               ' Any failure ends the load with LoadFinished False, including a
                               ' cache file that cannot be deserialized.
                               WriteDebug("N1MMImporter failed: " & ex.ToString, LogLevel.Error)
                               Globals.QsoData.LoadFinished = False
                           End Try
                       End Sub)
    End Function

End Class
