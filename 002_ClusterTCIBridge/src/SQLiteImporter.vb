' Imports the WSJT-X LOG table from a SQLite file into Globals.QsoData and builds lookups of
' worked callsigns and worked countries, keyed by band and mode. LoadAsync clears the shared data
' and restores the disk caches from an earlier run. It then reads every row but processes only
' rows whose qsoid is not already known, so a repeat load adds just the new QSOs to the restored
' sets. Afterwards it writes the qsoid list and the three dictionaries back to the cache-hash
' folder. CacheTypeBinder limits which types the cache files may deserialize into, and a cache
' that fails to load is deleted so the whole log is rebuilt from the database.
Imports System.Data.SQLite
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

' ============================================================
' SQLiteImporter.vb
' Reads WSJT-X LOG.SQLite database and populates Globals.QsoData
' ============================================================

<Serializable()>
Public Class SQLiteImporter

    ' Version for cache incompatibility detection
    ' Increment this when cache structure or matching logic changes
    Private Const ImporterVersion As String = "v2"

    ''' <summary>
    ''' The cache folder sits under the application base directory and is created on demand by
    ''' LoadAsync.
    ''' </summary>
    Private ReadOnly cacheFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    ''' <summary>
    ''' Each cache file name carries ImporterVersion, so raising the version makes the old files go
    ''' unread and forces a full rebuild from the database.
    ''' </summary>
    Private ReadOnly knownQsoHashFile As String = Path.Combine(cacheFolder, $"knownqsos.sqlite.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = Path.Combine(cacheFolder, $"worked.callsigns.sqlite.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = Path.Combine(cacheFolder, $"worked.countries.sqlite.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = Path.Combine(cacheFolder, $"worked.countriesmodegroup.sqlite.{ImporterVersion}.cache")
    ''' <summary>
    ''' Holds the qsoids already counted. It is filled from knownQsoHashFile and by each new row,
    ''' and written back to disk after a successful load.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)()

    ''' <summary>
    ''' Empties only the in-memory qsoid set; the cache files on disk are left as they are.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub

    ''' <summary>
    ''' Form1.countryDictionary must be set before the call, since it is read outside the Try.
    ''' Errors inside the task are logged rather than rethrown, so callers should check
    ''' Globals.QsoData.LoadFinished, which is True only after a complete run.
    ''' </summary>
    Public Async Function LoadAsync(sqliteFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task

        ' Marks the load as unfinished and empties the shared data before any early return, so a
        ' missing file leaves empty data with LoadFinished False.
        Globals.QsoData.LoadFinished = False
        Globals.QsoData.ClearAll()

        If Not File.Exists(sqliteFilePath) Then
            Logger.WriteDebug("SQLiteImporter: File not found: " & sqliteFilePath, LogLevel.Error)
            Return
        End If
        If Not Directory.Exists(cacheFolder) Then
            Directory.CreateDirectory(cacheFolder)
            Logger.WriteDebug("SQLiteImporter: cache-hash folder created at " & cacheFolder, LogLevel.Info)
        End If

        ' Load country dictionary (prefix → CountryInfo) for callsign→country matching
        Dim countryDictionary As Dictionary(Of String, CountryInfo) = Form1.countryDictionary
        ' Sorting by descending key length makes the prefix loop below pick the longest matching
        ' prefix: if both "K" and "KH6" are keys, "KH6ABC" resolves to "KH6".
        Dim sortedKeys As List(Of String) = countryDictionary.Keys.OrderByDescending(Function(k) k.Length).ToList

        ' The database scan and cache I/O run on a thread-pool thread, and the returned task
        ' completes when they finish.
        Await Task.Run(
        Sub()
            Logger.WriteDebug($"SQLiteImporter: Task started (ImporterVersion={ImporterVersion})", LogLevel.DebugLevel)

            Dim totalStopwatch As New Stopwatch()
            totalStopwatch.Start()

            Try
                ' Load known-QSO hash cache for delta detection
                If File.Exists(knownQsoHashFile) Then
                    Logger.WriteDebug("SQLiteImporter: Loading known QSO hashes...", LogLevel.Info)
                    ' UnionWith merges the file's contents into whatever the set already holds;
                    ' each line of the file is one qsoid.
                    knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                    Logger.WriteDebug($"SQLiteImporter: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                End If

                ' Load worked callsigns/countries caches
                Try
                ' All three caches share one Try, so a failure in any of them discards all of
                ' them.
                If File.Exists(workedCallsignsCache) Then
                    Using fs As New FileStream(workedCallsignsCache, FileMode.Open)
                        Dim formatter As New BinaryFormatter()
                        formatter.Binder = New CacheTypeBinder()
                        ' A cache holding an unexpected type or shape throws. The Catch below
                        ' discards the caches, and the load rebuilds them from the database.
                        Globals.QsoData.WorkedCallsigns = DirectCast(formatter.Deserialize(fs), Dictionary(Of String, HashSet(Of (band As String, Mode As String))))
                    End Using
                    Logger.WriteDebug("SQLiteImporter: Loaded WorkedCallsigns cache", LogLevel.Info)
                End If

                If File.Exists(workedCountriesCache) Then
                    Using fs As New FileStream(workedCountriesCache, FileMode.Open)
                        Dim formatter As New BinaryFormatter()
                        formatter.Binder = New CacheTypeBinder()
                        Globals.QsoData.WorkedCountries = DirectCast(formatter.Deserialize(fs), Dictionary(Of String, HashSet(Of (band As String, Mode As String))))
                    End Using
                    Logger.WriteDebug("SQLiteImporter: Loaded WorkedCountries cache", LogLevel.Info)
                End If

                If File.Exists(workedCountriesModegroupCache) Then
                    Using fs As New FileStream(workedCountriesModegroupCache, FileMode.Open)
                        Dim formatter As New BinaryFormatter()
                        formatter.Binder = New CacheTypeBinder()
                        Globals.QsoData.WorkedCountriesModegroup = DirectCast(formatter.Deserialize(fs), Dictionary(Of String, HashSet(Of (band As String, Mode As String))))
                    End Using
                    Logger.WriteDebug("SQLiteImporter: Loaded WorkedCountriesModegroup cache", LogLevel.Info)
                End If
                Catch ex As Exception
                    Logger.WriteDebug("SQLiteImporter: Cache unreadable, rebuilding: " & ex.Message, LogLevel.Error)
                    ' The qsoid set is cleared together with the dictionaries so that every row
                    ' counts as new again. Otherwise rows would be skipped while the dictionaries
                    ' they fed are empty.
                    Globals.QsoData.ClearAll()
                    knownQsoHashes.Clear()
                    ' Deleting the files keeps a bad cache from failing again on the next load,
                    ' and they are rewritten at the end of this run.
                    For Each f As String In {knownQsoHashFile, workedCallsignsCache, workedCountriesCache, workedCountriesModegroupCache}
                        If File.Exists(f) Then File.Delete(f)
                    Next
                End Try

                ' ============================================================
                ' Open SQLite in Read-Only mode to avoid locks with WSJT-X
                ' ============================================================
                Using conn As New SQLiteConnection($"Data Source={sqliteFilePath};Version=3;Read Only=True;")
                    ' The connection string opens the database read-only, so the import never
                    ' writes to the log file.
                    conn.Open()

                    ' WSJT-X SQL contains the important informations
                    Dim sql As String = "SELECT qsoid, callsign, band, mode, qsodate FROM LOG"

                    Using cmd As New SQLiteCommand(sql, conn)
                        Using reader As SQLiteDataReader = cmd.ExecuteReader()
                            Dim count As Integer = 0

                            While reader.Read()

                                ' Progress every 100 rows
                                If count Mod 100 = 0 Then
                                    ' CurrentCount and progress update before row 0, 100, 200 and
                                    ' so on are handled. The value is the number of rows read so
                                    ' far, known rows included.
                                    Globals.QsoData.CurrentCount = count
                                    progress?.Report(count)
                                End If

                                ' Callsigns are upper-cased but not trimmed, so the dictionary
                                ' keys keep any surrounding spaces from the database.
                                Dim callsign As String = reader("callsign").ToString().ToUpperInvariant()
                                Dim band As String = reader("band").ToString().Trim().ToUpperInvariant()
                                ' Puts a space before a trailing M when none exists, so "20m"
                                ' becomes "20M" and then "20 M", while "20 M" is left unchanged.
                                If band.EndsWith("M") AndAlso Not band.Contains(" ") Then
                                    band = band.Insert(band.Length - 1, " ")
                                End If
                                Dim mode As String = reader("mode").ToString().Trim().ToUpperInvariant()
                                Dim qsodate As String = reader("qsodate").ToString()
                                Dim qsoid As String = reader("qsoid").ToString()

                                ' Delta check: fast qsoid lookup
                                If knownQsoHashes.Contains(qsoid) Then
                                    ' Known rows still raise count, so QSOCount ends up as the
                                    ' total number of rows in LOG, not the number of new ones.
                                    count += 1
                                    Continue While
                                End If

                                ' New QSO – add qsoid to known hashes
                                knownQsoHashes.Add(qsoid)

                                ' Build worked callsigns cache
                                Dim modegroup As String = FrequencyManager.GetModeGroup(mode)
                                ' Each callsign maps to a set of (band, mode) pairs. Repeated
                                ' contacts on the same band and mode collapse into one entry.
                                If Not Globals.QsoData.WorkedCallsigns.ContainsKey(callsign) Then
                                    Globals.QsoData.WorkedCallsigns(callsign) = New HashSet(Of (band As String, Mode As String))
                                End If
                                Globals.QsoData.WorkedCallsigns(callsign).Add((band, mode))

                                ' Find country via countryDictionary
                                Dim country As String = "UNKNOWN"
                                ' An exact callsign key wins over prefixes. If nothing matches, or
                                ' the lookup throws, the QSO is filed under the country "UNKNOWN".
                                Try
                                    If countryDictionary.ContainsKey(callsign) Then
                                        country = countryDictionary(callsign).Country.ToUpperInvariant()
                                    Else
                                        For Each key As String In sortedKeys
                                            If callsign.StartsWith(key) Then
                                                country = countryDictionary(key).Country.ToUpperInvariant()
                                                Exit For
                                            End If
                                        Next
                                    End If
                                Catch ex As Exception
                                    Logger.WriteDebug($"SQLiteImporter: Matching error {callsign}: {ex.Message}", LogLevel.Error)
                                End Try

                                ' Fill WorkedCountries
                                If Not Globals.QsoData.WorkedCountries.ContainsKey(country) Then
                                    Globals.QsoData.WorkedCountries(country) = New HashSet(Of (band As String, Mode As String))
                                End If
                                Globals.QsoData.WorkedCountries(country).Add((band, mode))

                                ' Fill WorkedCountriesModegroup
                                If Not Globals.QsoData.WorkedCountriesModegroup.ContainsKey(country) Then
                                    Globals.QsoData.WorkedCountriesModegroup(country) = New HashSet(Of (band As String, Mode As String))
                                End If
                                ' This dictionary stores the mode group from
                                ' FrequencyManager.GetModeGroup in the tuple's Mode field instead
                                ' of the raw mode.
                                Globals.QsoData.WorkedCountriesModegroup(country).Add((band, modegroup))

                                count += 1
                            End While

                            ' QSOCount is set only after the reader is exhausted; while the loop
                            ' runs, CurrentCount carries the running value.
                            Globals.QsoData.QSOCount = count

                        End Using
                    End Using
                End Using
                progress?.Report(Globals.QsoData.QSOCount)
                ' Finalize counts
                Globals.QsoData.WorkedCountriesCount = Globals.QsoData.WorkedCountries.Count
                Globals.QsoData.WorkedCountriesModegroupCount = Globals.QsoData.WorkedCountriesModegroup.Count

                ' ============================================================
                ' Save caches to disk
                ' ============================================================
                Logger.WriteDebug("SQLiteImporter: Saving caches...", LogLevel.Info)

                ' Writes one qsoid per line, the same format that ReadAllLines parses on the next
                ' load.
                File.WriteAllLines(knownQsoHashFile, knownQsoHashes)

                ' FileMode.Create replaces any existing cache file with the full current
                ' dictionary, not only this run's additions.
                Using fs As New FileStream(workedCallsignsCache, FileMode.Create)
                    Dim format As New BinaryFormatter()
                    format.Serialize(fs, Globals.QsoData.WorkedCallsigns)
                End Using

                Using fs As New FileStream(workedCountriesCache, FileMode.Create)
                    Dim format As New BinaryFormatter()
                    format.Serialize(fs, Globals.QsoData.WorkedCountries)
                End Using

                Using fs As New FileStream(workedCountriesModegroupCache, FileMode.Create)
                    Dim format As New BinaryFormatter()
                    format.Serialize(fs, Globals.QsoData.WorkedCountriesModegroup)
                End Using

                ' Finalize
                progress?.Report(Globals.QsoData.QSOCount)
                ' LoadFinished becomes True only after every cache has been written. A failure
                ' before this point leaves it False, and the shared data stays partly filled.
                Globals.QsoData.LoadFinished = True

                totalStopwatch.Stop()

                Logger.WriteDebug($"SQLiteImporter: Completed. QSOs={Globals.QsoData.QSOCount}, " &
                                  $"Callsigns={Globals.QsoData.WorkedCallsigns.Count}, " &
                                  $"Countries={Globals.QsoData.WorkedCountries.Count}, " &
                                  $"Modegroups={Globals.QsoData.WorkedCountriesModegroup.Count} " &
                                  $"in {totalStopwatch.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)

            Catch ex As Exception
                ' The full exception text is logged, and the task still completes normally.
                Logger.WriteDebug("SQLiteImporter failed: " & ex.ToString(), LogLevel.Error)
                Globals.QsoData.LoadFinished = False
            End Try
        End Sub
    )
    End Function

    ' Restricts cache deserialization to the collection types the caches hold
    Private NotInheritable Class CacheTypeBinder
        Inherits SerializationBinder

        ''' <summary>
        ''' Generic types appear here as open definitions; IsAllowed compares each closed type's
        ''' definition and then checks its type arguments separately.
        ''' </summary>
        Private Shared ReadOnly AllowedTypes As Type() = {
            GetType(String), GetType(Dictionary(Of ,)), GetType(HashSet(Of )),
            GetType(ValueTuple(Of ,)), GetType(KeyValuePair(Of ,))}

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' With throwOnError True, a type name that cannot be resolved throws here before the
            ' allow-list check runs.
            Dim t As Type = Type.GetType(typeName & ", " & assemblyName, True)
            If Not IsAllowed(t) Then
                Throw New SerializationException("Unexpected type in cache: " & typeName)
            End If
            Return t
        End Function

        Private Shared Function IsAllowed(t As Type) As Boolean
            ' An array is accepted only if its element type is accepted.
            If t.IsArray Then Return IsAllowed(t.GetElementType())
            If t.IsGenericType Then
                Dim def As Type = t.GetGenericTypeDefinition()
                ' Besides the listed definitions, any generic type whose name ends in
                ' "EqualityComparer`1" passes, which covers the comparers that Dictionary and
                ' HashSet serialize with their contents.
                If Not AllowedTypes.Contains(def) AndAlso Not def.FullName.EndsWith("EqualityComparer`1") Then Return False
                ' Each type argument is checked recursively. Dictionary(Of String, HashSet(Of
                ' (String, String))) passes through Dictionary, String, HashSet, ValueTuple and
                ' String again.
                Return t.GetGenericArguments().All(AddressOf IsAllowed)
            End If
            ' A non-generic, non-array type passes only if it is String itself.
            Return AllowedTypes.Contains(t)
        End Function
    End Class

End Class
