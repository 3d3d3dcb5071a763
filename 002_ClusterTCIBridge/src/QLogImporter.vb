' Builds the shared QsoData worked tables from a QLog SQLite database, processing only contact
' rows whose id has not been seen before. LoadAsync resets QsoData, lets the helper decide whether
' cached results still match the current CTY data, then reloads the id list and three JSON worked
' caches from the cache folder. It reads every contacts row, skips known ids, and adds new ones to
' the callsign, country and country-by-modegroup tables. Finally it writes all caches and the CTY
' version back so the next load only handles new rows.
Imports System.Data.SQLite
Imports System.IO
Imports Newtonsoft.Json

<Serializable>
Public Class QLogImporter

    ''' <summary>
    ''' Part of every cache file name, so a different value makes the importer ignore existing cache
    ''' files and rebuild from the database.
    ''' </summary>
    Private Const ImporterVersion = "v2"

    ''' <summary>
    ''' Cache files live under the application base directory; LoadAsync creates the folder when it
    ''' is missing.
    ''' </summary>
    Private ReadOnly cacheFolder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    Private ReadOnly knownQsoHashFile As String = IO.Path.Combine(cacheFolder, $"knownqsos.qlog.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = IO.Path.Combine(cacheFolder, $"worked.callsigns.qlog.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = IO.Path.Combine(cacheFolder, $"worked.countries.qlog.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = IO.Path.Combine(cacheFolder, $"worked.countriesmodegroup.qlog.{ImporterVersion}.cache")
    Private ReadOnly ctyCacheMetaFile As String = IO.Path.Combine(cacheFolder, $"ctyversion.qlog.{ImporterVersion}.txt")

    ''' <summary>
    ''' Contact row ids (not hashes) already folded into the worked tables; persisted one per line
    ''' in knownQsoHashFile and kept on this instance between loads.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)()

    ''' <summary>
    ''' Clear all caches
    ''' </summary>
    Public Sub ClearAllCaches()
        ' Only the in-memory id set is cleared; the cache files stay, so the next LoadAsync unions
        ' their ids back in.
        knownQsoHashes.Clear()
    End Sub

    ''' <summary>
    ''' Reads a worked cache file; returns Nothing if the file cannot be parsed
    ''' </summary>
    Private Shared Function ReadWorkedCache(cacheFile As String) As Dictionary(Of String, HashSet(Of (String, String)))
        ' Only JSON errors are caught here; file I/O errors reach the Catch in LoadAsync and abort
        ' the whole load.
        Try
            Return JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (String, String))))(File.ReadAllText(cacheFile))
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Load QSOs from Qlog database and populate worked structure
    ''' </summary>
    Public Async Function LoadAsync(sqliteFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task
        ' Marked unfinished before anything else, so a missing database file or a failure leaves
        ' LoadFinished False.
        QsoData.LoadFinished = False
        QsoData.ClearAll()

        If Not File.Exists(sqliteFilePath) Then
            Logger.WriteDebug($"QLogImporter: File not found: {sqliteFilePath}", LogLevel.Warn)
            Return
        End If

        If Not Directory.Exists(cacheFolder) Then
            Directory.CreateDirectory(cacheFolder)
        End If

        ' Read on the calling thread before Task.Run, and used unchanged for the whole background
        ' load.
        Dim ctyMgr As CTYDataManager = Form1.CTYManager

        Await Task.Run(
            Sub()
                Dim lStopWatchLocal As New Stopwatch()
                lStopWatchLocal.Start()

                Try

                    ' When the helper returns True, the in-memory ids are dropped so every row is
                    ' resolved again against the current CTY data.
                    If helper.PrepareImporterCacheForCurrentCty("QLogImporter", ctyMgr, ctyCacheMetaFile,
                                          knownQsoHashFile,
                                          workedCallsignsCache,
                                          workedCountriesCache,
                                          workedCountriesModegroupCache) Then

                        knownQsoHashes.Clear()
                    End If

                    ' Load caches to speed up
                    If File.Exists(knownQsoHashFile) Then
                        knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                    End If

                    If File.Exists(workedCallsignsCache) Then
                        Dim cached = ReadWorkedCache(workedCallsignsCache)
                        If cached IsNot Nothing Then
                            QsoData.WorkedCallsigns = cached
                        Else
                            ' A worked cache that cannot be parsed is not trusted, so all known
                            ' ids are dropped and every row is re-added; HashSet.Add keeps entries
                            ' that survived in other caches from doubling.
                            knownQsoHashes.Clear()
                        End If
                    End If

                    If File.Exists(workedCountriesCache) Then
                        Dim cached = ReadWorkedCache(workedCountriesCache)
                        If cached IsNot Nothing Then
                            QsoData.WorkedCountries = cached
                        Else
                            knownQsoHashes.Clear()
                        End If
                    End If

                    If File.Exists(workedCountriesModegroupCache) Then
                        Dim cached = ReadWorkedCache(workedCountriesModegroupCache)
                        If cached IsNot Nothing Then
                            QsoData.WorkedCountriesModegroup = cached
                        Else
                            knownQsoHashes.Clear()
                        End If
                    End If

                    ' Load Qlog database for deltas only
                    Using connection As New SQLiteConnection($"Data Source={sqliteFilePath};Version=3;Read Only=True;")
                        connection.Open()
                        Dim sql = "SELECT id, callsign, band, mode, start_time, end_time FROM contacts"
                        Using command As SQLiteCommand = New SQLiteCommand(sql, connection)
                            Using reader As SQLiteDataReader = command.ExecuteReader()
                                ' Counts every row read, known or new; it drives progress reports
                                ' at 0, 100, 200… and becomes QSOCount.
                                Dim i As Integer = 0
                                Do While reader.Read()

                                    ' report progress
                                    If i Mod 100 = 0 Then progress?.Report(i)

                                    ' Callsign and mode are trimmed and upper-cased so cached keys
                                    ' and tuples match regardless of how QLog stored their case.
                                    Dim lCallsign = reader("callsign").ToString().Trim().ToUpperInvariant()
                                    Dim lBand = reader("band").ToString().Trim().ToUpperInvariant()
                                    ' Bands are normalised to a space before the trailing M, e.g.
                                    ' "20M" becomes "20 M", while "20 M" is left as is.
                                    If lBand.EndsWith("M") AndAlso Not lBand.Contains(" ") Then
                                        lBand = lBand.Insert(lBand.Length - 1, " ")
                                    End If
                                    Dim lMode = reader("mode").ToString().Trim().ToUpperInvariant()
                                    Dim lOnTime As DateTime
                                    If Not DateTime.TryParse(reader("start_time").ToString().Trim(), lOnTime) Then lOnTime = Nothing
                                    Dim rowId = reader("id").ToString()


                                    ' The row id is the only dedupe key, so a contact edited in
                                    ' QLog after it was first imported is not read again.
                                    If knownQsoHashes.Contains(rowId) Then
                                        ' already processed
                                        i += 1
                                        Continue Do
                                    End If

                                    ' new QSO
                                    knownQsoHashes.Add(rowId)

                                    Dim lModegroup = FrequencyManager.GetModeGroup(lMode)

                                    ' Add to worked callsigns
                                    If Not QsoData.WorkedCallsigns.ContainsKey(lCallsign) Then
                                        QsoData.WorkedCallsigns(lCallsign) = New HashSet(Of (String, String))()
                                    End If
                                    QsoData.WorkedCallsigns(lCallsign).Add((lBand, lMode))

                                    ' resolve country
                                    Dim effectiveCountry As String = "UNKNOWN"
                                    If ctyMgr IsNot Nothing Then
                                        Dim resolved As CTYResolvedInfo = ctyMgr.ResolveCallsign(lCallsign)
                                        If Not String.IsNullOrWhiteSpace(resolved.Country) Then
                                            effectiveCountry = resolved.Country.ToUpperInvariant()
                                        End If
                                    End If

                                    ' Add to worked countries (keyed by country)
                                    If Not QsoData.WorkedCountries.ContainsKey(effectiveCountry) Then
                                        QsoData.WorkedCountries(effectiveCountry) = New HashSet(Of (String, String))()
                                    End If
                                    QsoData.WorkedCountries(effectiveCountry).Add((lBand, lMode))

                                    ' Add to worked countries modegroup (keyed by country)
                                    If Not QsoData.WorkedCountriesModegroup.ContainsKey(effectiveCountry) Then
                                        QsoData.WorkedCountriesModegroup(effectiveCountry) = New HashSet(Of (String, String))()
                                    End If
                                    ' This table holds (band, modegroup) pairs, so e.g. different
                                    ' modes that map to the same group count once per band.
                                    QsoData.WorkedCountriesModegroup(effectiveCountry).Add((lBand, lModegroup))

                                    i += 1
                                Loop

                                ' set count of loaded QSOs
                                QsoData.QSOCount = i

                            End Using
                        End Using
                    End Using

                    ' update metadata information
                    QsoData.WorkedCountriesCount = QsoData.WorkedCountries.Count
                    QsoData.WorkedCountriesModegroupCount = QsoData.WorkedCountriesModegroup.Count

                    ' Save caches
                    Logger.WriteDebug("QLogImporter: Saving caches...", LogLevel.Info)

                    ' Rewrites the full id set, old and new, not just the ids added in this run.
                    File.WriteAllLines(knownQsoHashFile, knownQsoHashes)

                    File.WriteAllText(workedCallsignsCache, JsonConvert.SerializeObject(QsoData.WorkedCallsigns))

                    File.WriteAllText(workedCountriesCache, JsonConvert.SerializeObject(QsoData.WorkedCountries))

                    File.WriteAllText(workedCountriesModegroupCache, JsonConvert.SerializeObject(QsoData.WorkedCountriesModegroup))

                    ' Save Country manager cty version info
                    helper.SaveImporterCtyCacheVersion("QLogImporter", ctyMgr, ctyCacheMetaFile)

                    QsoData.LoadFinished = True
                    lStopWatchLocal.Stop()
                    Logger.WriteDebug($"QLogImporter: Completed. QSOs={QsoData.QSOCount}, Callsigns={QsoData.WorkedCallsigns.Count}, Countries={QsoData.WorkedCountries.Count}, Modegroups={QsoData.WorkedCountriesModegroup.Count} in {lStopWatchLocal.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)

                Catch ex As Exception
                    ' Any failure, including cache file I/O, is only logged; LoadFinished stays
                    ' False and LoadAsync itself completes without throwing.
                    Logger.WriteDebug($"QLogImporter failed: {ex.ToString()}", LogLevel.Error)
                    QsoData.LoadFinished = False
                End Try
            End Sub)

    End Function

End Class
