' Builds the worked-before tables in Globals.QsoData from one or more DXLog.net SQLite logbooks,
' running the import on a background task. Each qsodata row is normalised and turned into a
' callsign|band|mode|time key, and the row is skipped if that key is already in the known-hash
' set. New rows go into three dictionaries, keyed by callsign, by country, and by country with
' mode group, where countries come from the CTY manager held by Form1. The hash set and the
' dictionaries are written to a cache folder and read back on the next run, so only new rows do
' work. The helper calls tie that cache to the CTY data.
Imports System.Data.SQLite
Imports System.IO
Imports System.IO.Path
Imports System.Threading
Imports System.Diagnostics
Imports Newtonsoft.Json

<Serializable>
Public Class DXLogImporter
    ''' <summary>
    ''' Part of every cache file name, so changing this value makes the importer look for new file
    ''' names and start without any cached data.
    ''' </summary>
    Private Const ImporterVersion As String = "v2"
    ''' <summary>
    ''' The cache lives next to the executable, not in a per-user folder.
    ''' </summary>
    Private ReadOnly cacheFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    ''' <summary>
    ''' Plain text with one QSO key per line, read with ReadAllLines and written with WriteAllLines.
    ''' </summary>
    Private ReadOnly knownQsoHashFile As String = Path.Combine(cacheFolder, $"knownqsos.dxlog.{ImporterVersion}.json.hashset")
    Private ReadOnly workedCallsignsCache As String = Path.Combine(cacheFolder, $"worked.callsigns.dxlog.{ImporterVersion}.json")
    Private ReadOnly workedCountriesCache As String = Path.Combine(cacheFolder, $"worked.countries.dxlog.{ImporterVersion}.json")
    Private ReadOnly workedCountriesModegroupCache As String = Path.Combine(cacheFolder, $"worked.countriesmodegroup.dxlog.{ImporterVersion}.json")
    ''' <summary>
    ''' Passed to the helper, which compares it with the current CTY manager before the caches are
    ''' loaded and updates it after they are saved.
    ''' </summary>
    Private ReadOnly ctyCacheMetaFile As String = Path.Combine(cacheFolder, $"ctyversion.dxlog.{ImporterVersion}.txt")


    ' Caching
    Private ReadOnly knownQsoHashes As New HashSet(Of String)

    ' Clear in-memory caches of the importer
    Public Sub ClearAllCaches()
        ' Only the in-memory set is emptied. If knownQsoHashFile still exists, the next LoadAsync
        ' reloads its keys, so those QSOs are still skipped.
        knownQsoHashes.Clear()
    End Sub

    ' Main methode to load the DXLog.net database(s) async
    Public Async Function LoadAsync(ByVal dxlogPaths As String,
                                     Optional ByVal progress As IProgress(Of Integer) = Nothing) As Task

        ' Prozess initializing
        Globals.QsoData.LoadFinished = False
        ' Runs before the path list is checked, so even an empty path string leaves QsoData
        ' cleared and LoadFinished False.
        Globals.QsoData.ClearAll()

        ' Supports multiple DXLog.net database files
        Dim dxlogPathArray As String() = dxlogPaths.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)

        ' No dbs defined → no error, but nothing to do.
        If dxlogPathArray.Length = 0 Then
            ' Paths are split on ';' with empty entries dropped, so "a.db;;b.db" gives two files
            ' while "" or ";" gives none and ends here.
            Logger.WriteDebug("DXLogImporter: no DXLog database files specified", LogLevel.Warn)
            Exit Function
        End If

        ' Set cache folder if not exists
        If Not Directory.Exists(cacheFolder) Then
            ' Created before the task starts so that the cache writes at the end of the import
            ' have a folder to go to.
            Directory.CreateDirectory(cacheFolder)
            Logger.WriteDebug("DXLogImporter: cache-hash folder created at " & cacheFolder, LogLevel.Info)
        End If

        ' Needs the CTY manager (via QRZ.Country) for matching DXLog.net data
        Dim ctyManager = Form1.CTYManager

        ' Initialize importing process
        Await Task.Run(
            Sub()

                ' Prozess start
                Logger.WriteDebug($"DXLogImporter: Task started (ImporterVersion={ImporterVersion}), files={dxlogPathArray.Length}", LogLevel.DebugLevel)

                ' Start timer
                Dim sw As New Stopwatch()
                sw.Start()

                ' try-catch starten
                Try

                    ' CTY version check -> recreate cache if version has changed.
                    Dim cacheFiles As String() = {
                                knownQsoHashFile, workedCallsignsCache,
                                workedCountriesCache, workedCountriesModegroupCache
                            }

                    ' ctyManager was read from Form1 on the calling thread and may be Nothing.
                    ' When the helper returns True, the in-memory keys are also dropped so that no
                    ' row is skipped because of a key kept from an earlier run.
                    If helper.PrepareImporterCacheForCurrentCty(
                                "DXLogImporter", ctyManager, ctyCacheMetaFile, cacheFiles) Then
                        knownQsoHashes.Clear()
                    End If

                    ' Load caches and the known qso hash
                    If File.Exists(knownQsoHashFile) Then
                        Logger.WriteDebug("DXLogImporter: Loading known QSO hashes...", LogLevel.Info)
                        ' UnionWith merges the file's keys with any already in memory from a
                        ' previous LoadAsync on this instance. Duplicate lines collapse into one
                        ' entry.
                        knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                        Logger.WriteDebug($"DXLogImporter: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                    End If

                    If File.Exists(workedCallsignsCache) Then
                        ' Each loaded cache replaces the dictionary that ClearAll emptied. Rows
                        ' skipped later as known rely on this cached data to stay represented.
                        Globals.QsoData.WorkedCallsigns = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCallsignsCache))
                        Logger.WriteDebug("DXLogImporter: Loaded WorkedCallsigns cache", LogLevel.Info)
                    End If

                    If File.Exists(workedCountriesCache) Then
                        Globals.QsoData.WorkedCountries = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCountriesCache))
                        Logger.WriteDebug("DXLogImporter: Loaded WorkedCountries cache", LogLevel.Info)
                    End If

                    If File.Exists(workedCountriesModegroupCache) Then
                        Globals.QsoData.WorkedCountriesModegroup = JsonConvert.DeserializeObject(Of Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))(File.ReadAllText(workedCountriesModegroupCache))
                        Logger.WriteDebug("DXLogImporter: Loaded WorkedCountriesModegroup cache", LogLevel.Info)
                    End If

                    ' prozess import initializing
                    Dim cnt As Integer = 0

                    ' Go through all files
                    For Each dbFile In dxlogPathArray

                        ' Existing file check
                        If Not File.Exists(dbFile) Then
                            Logger.WriteDebug("DXLogImporter: File not found: " & dbFile, LogLevel.Warn)
                            Continue For
                        End If

                        Logger.WriteDebug("DXLogImporter: Importing " & dbFile, LogLevel.DebugLevel)

                        ' Open SQLiteDB in read only mode
                        Using conn As New SQLiteConnection($"Data Source={dbFile};Version=3;Read Only=True;")
                            ' Read Only=True keeps the logbook from being written while DXLog.net
                            ' may still have it open.
                            conn.Open()

                            ' retrieve meaningful data only
                            Dim sql = "SELECT callsign, qsotime, band, mode FROM qsodata"

                            ' prepare SQL statement
                            Using cmd As New SQLiteCommand(sql, conn)

                                ' Start reading data base
                                Using reader = cmd.ExecuteReader()
                                    ' cnt is not reset between files, so progress and the final
                                    ' count run on across all logbooks and include rows skipped as
                                    ' known.
                                    While reader.Read()

                                        ' import status update to 100 qsos per update
                                        If cnt Mod 100 = 0 Then
                                            ' With the check on cnt Mod 100, progress is reported
                                            ' at 0, 100, 200 and so on, rather than for every row.
                                            Globals.QsoData.CurrentCount = cnt
                                            progress?.Report(cnt)
                                        End If

                                        ' SQLite data parse - uppercase for callsign - band with and without nn - mode
                                        Dim callsign = reader("callsign").ToString().ToUpperInvariant()
                                        ' Bands are upper-cased and given an M suffix when it is
                                        ' missing: "40" becomes "40 M", "40m" becomes "40M" and
                                        ' stays so, and an empty band stays empty.
                                        Dim band = reader("band").ToString().Trim().ToUpperInvariant()
                                        If Not String.IsNullOrEmpty(band) AndAlso Not band.EndsWith("M") Then
                                            band &= " M"
                                        End If
                                        Dim mode = reader("mode").ToString().Trim().ToUpperInvariant()
                                        ' qsotime is kept as the raw database text. The key built
                                        ' from it looks like "CALL|20 M|CW|time", so a re-logged
                                        ' row that differs only in its time string counts as a new
                                        ' QSO.
                                        Dim qsotime = reader("qsotime").ToString()

                                        ' Build single-qso-hashstring
                                        Dim qsoHashString = $"{callsign}|{band}|{mode}|{qsotime}"

                                        ' Known QSO hash? --> skip 
                                        If knownQsoHashes.Contains(qsoHashString) Then
                                            ' Known rows still count toward cnt but leave the
                                            ' dictionaries untouched.
                                            cnt += 1
                                            Continue While
                                        End If
                                        ' Adding the key before the row is processed means an
                                        ' identical row later in the same file, or in another
                                        ' logbook, is skipped too.
                                        knownQsoHashes.Add(qsoHashString)

                                        ' The mode group, not the raw mode, is what the modegroup
                                        ' dictionary stores.
                                        Dim modegroup = FrequencyManager.GetModeGroup(mode)

                                        ' Update of WorkedCallsigns (callsign -> band & mode)
                                        If Not Globals.QsoData.WorkedCallsigns.ContainsKey(callsign) Then
                                            Globals.QsoData.WorkedCallsigns(callsign) = New HashSet(Of (Band As String, Mode As String))
                                        End If
                                        ' The HashSet keeps one entry per distinct (band, mode)
                                        ' pair, so repeated contacts on the same band and mode add
                                        ' nothing.
                                        Globals.QsoData.WorkedCallsigns(callsign).Add((band, mode))

                                        ' Callsign to DXCC/country name via CTY manager
                                        Dim countryName As String = "UNKNOWN"
                                        ' A lookup failure is logged for this callsign only and
                                        ' the import carries on, with the QSO filed under
                                        ' "UNKNOWN".
                                        Try
                                            ' Without a CTY manager, or with an empty country,
                                            ' every QSO lands in the "UNKNOWN" bucket, which then
                                            ' counts as one country.
                                            If ctyManager IsNot Nothing Then
                                                Dim info = ctyManager.ResolveCallsign(callsign)
                                                If Not String.IsNullOrWhiteSpace(info.Country) Then
                                                    countryName = info.Country.ToUpperInvariant()
                                                End If
                                            End If
                                        Catch ex As Exception
                                            Logger.WriteDebug($"DXLogImporter: Matching error {callsign}: {ex.Message}", LogLevel.Warn)
                                            ' keep UNKNOWN
                                        End Try

                                        ' Update of WorkedCountries (country -> band & mode)
                                        If Not Globals.QsoData.WorkedCountries.ContainsKey(countryName) Then
                                            Globals.QsoData.WorkedCountries(countryName) = New HashSet(Of (Band As String, Mode As String))
                                        End If
                                        Globals.QsoData.WorkedCountries(countryName).Add((band, mode))

                                        ' Update of countries modegroup
                                        If Not Globals.QsoData.WorkedCountriesModegroup.ContainsKey(countryName) Then
                                            Globals.QsoData.WorkedCountriesModegroup(countryName) = New HashSet(Of (Band As String, Mode As String))
                                        End If
                                        ' The modegroup value goes into the tuple's Mode slot, so
                                        ' this dictionary has the same type as WorkedCountries but
                                        ' other contents.
                                        Globals.QsoData.WorkedCountriesModegroup(countryName).Add((band, modegroup))

                                        ' Counted after a successful update, matching the count
                                        ' for skipped rows, so each row read adds exactly one.
                                        cnt += 1
                                    End While
                                End Using
                            End Using
                        End Using
                    Next

                    ' If finished → Update Counting statistics
                    Globals.QsoData.QSOCount = cnt
                    ' QSOCount was set to cnt just above, so it is the number of rows read in this
                    ' run including known ones, while the country counts come from the merged
                    ' dictionaries.
                    Globals.QsoData.WorkedCountriesCount = Globals.QsoData.WorkedCountries.Count
                    Globals.QsoData.WorkedCountriesModegroupCount = Globals.QsoData.WorkedCountriesModegroup.Count

                    ' save all caches
                    Logger.WriteDebug("DXLogImporter: Saving caches...", LogLevel.Info)
                    ' The caches are written only after every file has been read. An exception
                    ' anywhere before this point goes to the Catch, which writes nothing and
                    ' leaves LoadFinished False. After the writes, the CTY version is saved, the
                    ' final count is reported, and LoadFinished is set True.
                    File.WriteAllLines(knownQsoHashFile, knownQsoHashes)

                    ' Save master callsign database (band / mode)
                    File.WriteAllText(workedCallsignsCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCallsigns))

                    ' Save countries database
                    File.WriteAllText(workedCountriesCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCountries))

                    ' save countries modegroup database
                    File.WriteAllText(workedCountriesModegroupCache, JsonConvert.SerializeObject(Globals.QsoData.WorkedCountriesModegroup))

                    ' Persist CTY version
                    helper.SaveImporterCtyCacheVersion("DXLogImporter", ctyManager, ctyCacheMetaFile)

                    ' Report finished progress
                    progress?.Report(CInt(Globals.QsoData.QSOCount))

                    ' Importer flag finished
                    Globals.QsoData.LoadFinished = True

                    ' Stop timer
                    sw.Stop()

                    ' Report finished Importing process
                    Logger.WriteDebug(
                                $"DXLogImporter: Completed. Files={dxlogPathArray.Length}, " &
                                $"QSOs={Globals.QsoData.QSOCount}, " &
                                $"Callsigns={Globals.QsoData.WorkedCallsigns.Count}, " &
                                $"Countries={Globals.QsoData.WorkedCountries.Count}, " &
                                $"Modegroups={Globals.QsoData.WorkedCountriesModegroup.Count} " &
                                $"in {sw.Elapsed.TotalSeconds:N1} seconds",
                                LogLevel.Info)

                ' Catch errors
                Catch ex As Exception

                    ' Report failed Importing process
                    Logger.WriteDebug("DXLogImporter failed: " & ex.ToString(), LogLevel.Error)

                    ' Importer flag not finished
                    Globals.QsoData.LoadFinished = False
                End Try
            End Sub)
    End Function
End Class
