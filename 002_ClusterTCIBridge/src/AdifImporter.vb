' Loads an ADIF log into the shared worked-before tables in Globals.QsoData, and caches the
' results on disk so an unchanged log is not parsed again. LoadAsync takes a lock shared by every
' instance and clears the shared data. It then reloads the known-record hash set and the three
' worked tables from the cache folder, and parses the log again only when the cty helper reports
' invalidation, the versioned file hash changed, or the hash set file is missing. Parsing splits
' the text on <EOR>, skips records whose text hash is already known, and pulls call, band and mode
' through ExtractCallBandMode and ExtractField. Each record then goes into tables keyed by call
' and by resolved country. After a parse, the log hash, the hash set and the tables are written
' back for the next run.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text

<Serializable>
Public Class AdifImporter
    ''' <summary>
    ''' Part of every cache file name and mixed into the log hash, so changing it leaves older cache
    ''' files unused and forces a full parse.
    ''' </summary>
    Private Const ImporterVersion As String = "v5"
    ' alle folders
    Private ReadOnly cacheFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
    ' alle caches
    Private ReadOnly adifHashFile As String = Path.Combine(cacheFolder, $"all.adi.{ImporterVersion}.hash")
    Private ReadOnly knownQsoHashFile As String = Path.Combine(cacheFolder, $"knownqsos.adif.{ImporterVersion}.hashset")
    Private ReadOnly workedCallsignsCache As String = Path.Combine(cacheFolder, $"worked.callsigns.adif.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesCache As String = Path.Combine(cacheFolder, $"worked.countries.adif.{ImporterVersion}.cache")
    Private ReadOnly workedCountriesModegroupCache As String = Path.Combine(cacheFolder, $"worked.countriesmodegroup.adif.{ImporterVersion}.cache")
    Private ReadOnly ctyCacheMetaFile As String = Path.Combine(cacheFolder, $"ctyversion.adif.{ImporterVersion}.txt")

    ''' <summary>
    ''' Hashes of the trimmed record texts already counted. The set lives as long as this instance,
    ''' across LoadAsync calls, and is emptied only by ClearAllCaches or a True result from the cty
    ''' helper.
    ''' </summary>
    Private ReadOnly knownQsoHashes As New HashSet(Of String)

    ''' <summary>
    ''' Shared by all instances, so at most one load runs at a time even when there are several
    ''' importers.
    ''' </summary>
    Private Shared ReadOnly _importLock As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Expects upper-cased record text, because it searches for upper-case tags; LoadAsync
    ''' upper-cases the whole file first. All three outputs are set to empty strings up front, and
    ''' the result is False when any tag is missing or any value comes back blank.
    ''' </summary>
    Private Function ExtractCallBandMode(qso As String,
                                    ByRef callVal As String,
                                    ByRef bandVal As String,
                                    ByRef modeVal As String) As Boolean
        callVal = ""
        bandVal = ""
        modeVal = ""

        Dim callIndex = qso.IndexOf("<CALL:")
        Dim bandIndex = qso.IndexOf("<BAND:")
        Dim modeIndex = qso.IndexOf("<MODE:")
        If callIndex = -1 OrElse bandIndex = -1 OrElse modeIndex = -1 Then
            Return False
        End If

        callVal = ExtractField(qso, callIndex).ToUpperInvariant()
        bandVal = ExtractField(qso, bandIndex).ToUpperInvariant()
        modeVal = ExtractField(qso, modeIndex).ToUpperInvariant()

        ' A band ending in M gets a space before the M, so 20M becomes 20 M.
        If bandVal.EndsWith("M") Then
            bandVal = bandVal.Insert(bandVal.Length - 1, " ")
        End If

        Return Not String.IsNullOrWhiteSpace(callVal) AndAlso
           Not String.IsNullOrWhiteSpace(bandVal) AndAlso
           Not String.IsNullOrWhiteSpace(modeVal)
    End Function
    ''' <summary>
    ''' Reads one field of the form &lt;NAME:len&gt;value, where startIndex points at its '&lt;'.
    ''' For &lt;BAND:3&gt;20M the text between ':' and '&gt;' is 3, so the three characters after
    ''' '&gt;' are taken, giving 20M. A type suffix such as &lt;CALL:5:S&gt; leaves a length that
    ''' cannot be parsed and returns an empty string. A length running past the end of the text does
    ''' the same.
    ''' </summary>
    Private Function ExtractField(line As String, startIndex As Integer) As String
        ' Adding 1 turns a missing colon (-1) into 0, which the check below rejects.
        Dim colon = line.IndexOf(":", startIndex) + 1
        Dim endAngle = line.IndexOf(">", colon)
        If colon = 0 OrElse endAngle = -1 Then Return ""
        Dim length As Integer
        If Not Integer.TryParse(line.Substring(colon, endAngle - colon), length) Then Return ""

        Dim valueStart = endAngle + 1
        If valueStart + length > line.Length Then Return ""

        Return line.Substring(valueStart, length).Trim()
    End Function
    ''' <summary>
    ''' Hashes the file with SHA-256, then hashes that digest followed by the UTF-8 bytes of
    ''' ImporterVersion, so the same log gives a different value under a new version. The result is
    ''' 64 lowercase hex characters, stored in adifHashFile and compared on the next load.
    ''' </summary>
    Private Function ComputeFileHash(filePath As String) As String
        Using sha = SHA256.Create()
            Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read)
                Dim hashBytes = sha.ComputeHash(stream)
                Dim versionBytes = System.Text.Encoding.UTF8.GetBytes(ImporterVersion)
                Dim combined = (hashBytes.Concat(versionBytes)).ToArray()
                Dim finalHash = sha.ComputeHash(combined)
                Return BitConverter.ToString(finalHash).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Gives each record its identity for deduplication: the same trimmed, upper-cased record text
    ''' always gives the same hex value, so repeated records reach the worked tables once.
    ''' </summary>
    Private Function ComputeTextHash(text As String) As String
        Using sha = SHA256.Create()
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(text)
            Dim hash = sha.ComputeHash(bytes)
            Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Only empties the in-memory hash set. The cache files and Globals.QsoData are left as they
    ''' are, so the next LoadAsync still reloads hashes from knownQsoHashFile if that file exists.
    ''' </summary>
    Public Sub ClearAllCaches()
        knownQsoHashes.Clear()
    End Sub
    Public Async Function LoadAsync(adifFilePath As String, Optional progress As IProgress(Of Integer) = Nothing) As Task
        ' The Finally below releases the semaphore on every exit, including the early Return for a
        ' missing file.
        Await _importLock.WaitAsync()
        Try
            ' initial reset
            Globals.QsoData.LoadFinished = False
            ' This happens before the file check, so a missing log leaves empty tables and
            ' LoadFinished False.
            Globals.QsoData.ClearAll()

            ' voorwaarden
            If Not File.Exists(adifFilePath) Then
                Logger.WriteDebug("ADIFImporter LoadAsync: File '" & adifFilePath & "' does not exist", LogLevel.Warn)
                Return
            End If
            If Not Directory.Exists(cacheFolder) Then
                Directory.CreateDirectory(cacheFolder)
                Logger.WriteDebug("ADIFImporter: cache-hash folder created at " & cacheFolder, LogLevel.Info)
            End If

            ' Read on the calling thread before the work moves to the thread pool. It may be
            ' Nothing, in which case every country becomes UNKNOWN.
            Dim ctyData = Form1.CTYManager

            Await Task.Run(
            Sub()
                Logger.WriteDebug($"ADIFImporter LoadAsync: Task started (ImporterVersion={ImporterVersion})", LogLevel.DebugLevel)
                Dim loadWatch As New Stopwatch()
                loadWatch.Start()
                Try
                    Dim helperInvalidated = helper.PrepareImporterCacheForCurrentCty(
                        "ADIFImporter",
                        ctyData,
                        ctyCacheMetaFile,
                        knownQsoHashFile,
                        workedCallsignsCache,
                        workedCountriesCache,
                        workedCountriesModegroupCache
                )
                    ' Drops hashes kept in memory from earlier loads on this instance, so records
                    ' are matched against the file's hashes only.
                    If helperInvalidated Then
                        knownQsoHashes.Clear()
                    End If
                    Dim currentHash = ComputeFileHash(adifFilePath)
                    Dim cachedHash = If(File.Exists(adifHashFile), File.ReadAllText(adifHashFile), "")


                    ' Cached tables are loaded below even when a full update follows. The parse
                    ' then adds only records whose hash is not yet known, so a log that only grew
                    ' is handled incrementally on top of the restored tables.
                    Dim needsFullUpdate = helperInvalidated OrElse cachedHash <> currentHash OrElse Not File.Exists(knownQsoHashFile)

                    ' load caches
                    If File.Exists(knownQsoHashFile) Then
                        Logger.WriteDebug("ADIFImporter LoadAsync: Loading known QSO hashes...", LogLevel.Info)
                        knownQsoHashes.UnionWith(File.ReadAllLines(knownQsoHashFile))
                        Logger.WriteDebug($"ADIFImporter LoadAsync: Loaded {knownQsoHashes.Count} known QSO hashes", LogLevel.Info)
                    End If

                    ' Each cache replaces the whole dictionary in Globals.QsoData rather than
                    ' merging into it.
                    If File.Exists(workedCallsignsCache) Then
                        Using fs = New FileStream(workedCallsignsCache, FileMode.Open)
                            Dim formatter = New BinaryFormatter()
                            Globals.QsoData.WorkedCallsigns = DirectCast(formatter.Deserialize(fs), Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))
                        End Using
                        Logger.WriteDebug("ADIFImporter LoadAsync: Loaded WorkedCallsigns cache", LogLevel.Info)
                    End If

                    If File.Exists(workedCountriesCache) Then
                        Using fs = New FileStream(workedCountriesCache, FileMode.Open)
                            Dim formatter = New BinaryFormatter()
                            Globals.QsoData.WorkedCountries = DirectCast(formatter.Deserialize(fs), Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))
                        End Using
                        Logger.WriteDebug("ADIFImporter LoadAsync: Loaded WorkedCountries cache", LogLevel.Info)
                    End If

                    If File.Exists(workedCountriesModegroupCache) Then
                        Using fs = New FileStream(workedCountriesModegroupCache, FileMode.Open)
                            Dim formatter = New BinaryFormatter()
                            Globals.QsoData.WorkedCountriesModegroup = DirectCast(formatter.Deserialize(fs), Dictionary(Of String, HashSet(Of (Band As String, Mode As String))))
                        End Using
                        Logger.WriteDebug("ADIFImporter LoadAsync: Loaded WorkedCountriesModegroup cache", LogLevel.Info)
                    End If

                    ' reload times
                    If needsFullUpdate Then
                        Logger.WriteDebug("ADIFImporter LoadAsync: Change detected in all.adi, processing...", LogLevel.Info)
                        ' Upper-casing the whole text lets the split and the tag searches also
                        ' match lower-case files. Any header before the first record becomes the
                        ' first piece. It is hashed like a record, but it only adds to the tables
                        ' if it holds CALL, BAND and MODE tags.
                        Dim qsos = File.ReadAllText(adifFilePath).ToUpperInvariant().Split(New String() {"<EOR>"}, System.StringSplitOptions.RemoveEmptyEntries)
                        Logger.WriteDebug($"ADIFImporter LoadAsync: QSOs in all.adi: {qsos.Length}", LogLevel.Info)
                        For i As Integer = 0 To qsos.Length - 1
                            ' CurrentCount and progress are updated at pieces 0, 100, 200 and so
                            ' on; the trace line is written every 1000 pieces, starting at 1000.
                            If i Mod 100 = 0 Then
                                Globals.QsoData.CurrentCount = i
                                progress?.Report(i)
                            End If
                            If (i Mod 1000 = 0) AndAlso (i > 999) Then
                                Logger.WriteDebug($"ADIFImporter LoadAsync: Processed {i} QSOs in all.adi...", LogLevel.Trace)
                            End If
                            Dim line = qsos(i).Trim()
                            If String.IsNullOrWhiteSpace(line) Then Continue For
                            ' sla op welke qso's ik al gehad heb
                            Dim qsoHash = ComputeTextHash(line)
                            If knownQsoHashes.Contains(qsoHash) Then Continue For
                            ' The hash is added before parsing, so a record that fails extraction
                            ' is still marked known and is not tried again while its hash stays in
                            ' the set.
                            knownQsoHashes.Add(qsoHash)

                            Dim tcall As String = "", tband As String = "", tmode As String = ""
                            If ExtractCallBandMode(line, tcall, tband, tmode) Then
                                Dim modegroup = FrequencyManager.GetModeGroup(tmode)
                                If Not Globals.QsoData.WorkedCallsigns.ContainsKey(tcall) Then
                                    Globals.QsoData.WorkedCallsigns(tcall) = New HashSet(Of (Band As String, Mode As String))
                                End If
                                Globals.QsoData.WorkedCallsigns(tcall).Add((Band:=tband, Mode:=tmode))

                                ' Falls back to UNKNOWN when there is no cty data, the resolved
                                ' country is blank, or resolution throws; all such calls share one
                                ' country key.
                                Dim tcountry As String = "UNKNOWN"
                                Try
                                    If ctyData IsNot Nothing Then
                                        Dim resolved = ctyData.ResolveCallsign(tcall)
                                        If Not String.IsNullOrWhiteSpace(resolved.Country) Then
                                            tcountry = resolved.Country.ToUpperInvariant()
                                        End If
                                    End If
                                Catch ex As Exception
                                    Logger.WriteDebug($"ADIFImporter LoadAsync: Matching error {tcall}: {ex.Message}", LogLevel.Warn)
                                End Try

                                If Not Globals.QsoData.WorkedCountries.ContainsKey(tcountry) Then
                                    Globals.QsoData.WorkedCountries(tcountry) = New HashSet(Of (Band As String, Mode As String))
                                End If
                                Globals.QsoData.WorkedCountries(tcountry).Add((Band:=tband, Mode:=tmode))

                                If Not Globals.QsoData.WorkedCountriesModegroup.ContainsKey(tcountry) Then
                                    Globals.QsoData.WorkedCountriesModegroup(tcountry) = New HashSet(Of (Band As String, Mode As String))
                                End If
                                ' The mode group goes into the Mode slot, so this table pairs each
                                ' country with band and mode group instead of band and exact mode.
                                Globals.QsoData.WorkedCountriesModegroup(tcountry).Add((Band:=tband, Mode:=modegroup))
                            End If
                        Next
                        progress?.Report(CInt(Globals.QsoData.QSOCount))
                        Logger.WriteDebug($"ADIFImporter LoadAsync: Processed {qsos.Length} QSOs in all.adi...", LogLevel.Trace)
                        ' Here the count is every split piece, including duplicates, but not the
                        ' blank rest after the last <EOR>. When the log is unchanged, the count
                        ' instead comes from the known-hash set.
                        Globals.QsoData.QSOCount = qsos.Count(Function(q) Not String.IsNullOrWhiteSpace(q))
                        ' These are counts of distinct country keys, including UNKNOWN when it
                        ' occurs.
                        Globals.QsoData.WorkedCountriesCount = Globals.QsoData.WorkedCountries.Count
                        Globals.QsoData.WorkedCountriesModegroupCount = Globals.QsoData.WorkedCountriesModegroup.Count

                        ' nieuwe cache
                        File.WriteAllText(adifHashFile, currentHash)
                        Logger.WriteDebug("ADIFImporter LoadAsync: Saved hash", LogLevel.Info)

                        Logger.WriteDebug("ADIFImporter LoadAsync: Saving known QSO hashes...", LogLevel.Info)
                        ' Writes every known hash, including those loaded from the old file, so
                        ' the file holds all records seen so far.
                        File.WriteAllLines(knownQsoHashFile, knownQsoHashes)
                        Logger.WriteDebug("ADIFImporter LoadAsync: QSO hashes saved.", LogLevel.Info)

                        ' FileMode.Create overwrites the previous cache file.
                        Using fs = New FileStream(workedCallsignsCache, FileMode.Create)
                            Dim formatter = New BinaryFormatter()
                            formatter.Serialize(fs, Globals.QsoData.WorkedCallsigns)
                        End Using
                        Logger.WriteDebug("ADIFImporter LoadAsync: Saved WorkedCallsigns cache", LogLevel.Info)

                        Using fs = New FileStream(workedCountriesCache, FileMode.Create)
                            Dim formatter = New BinaryFormatter()
                            formatter.Serialize(fs, Globals.QsoData.WorkedCountries)
                        End Using
                        Logger.WriteDebug("ADIFImporter LoadAsync: Saved WorkedCountries cache", LogLevel.Info)

                        Using fs = New FileStream(workedCountriesModegroupCache, FileMode.Create)
                            Dim formatter = New BinaryFormatter()
                            formatter.Serialize(fs, Globals.QsoData.WorkedCountriesModegroup)
                        End Using
                        Logger.WriteDebug("ADIFImporter LoadAsync: Saved WorkedCountriesModegroup cache", LogLevel.Info)

                        ' Called only after the hash file and all caches have been written.
                        helper.SaveImporterCtyCacheVersion(
                        "ADIFImporter",
                        ctyData,
                        ctyCacheMetaFile
                    )
                    Else
                        Logger.WriteDebug("ADIFImporter LoadAsync: No change in all.adi, skipped reprocessing.", LogLevel.Info)
                        ' geen verandering
                        ' tel QSO's 
                        Globals.QsoData.QSOCount = knownQsoHashes.Count
                        Globals.QsoData.WorkedCountriesCount = Globals.QsoData.WorkedCountries.Count
                        Globals.QsoData.WorkedCountriesModegroupCount = Globals.QsoData.WorkedCountriesModegroup.Count
                        progress?.Report(CInt(Globals.QsoData.QSOCount))
                    End If

                    ' Reached only when the whole body succeeds. Any exception is logged and
                    ' leaves LoadFinished False, and it is not rethrown, so the awaited task
                    ' completes normally.
                    Globals.QsoData.LoadFinished = True
                    Logger.WriteDebug($"ADIFImporter LoadAsync: Total callsigns: {Globals.QsoData.WorkedCallsigns.Count}, countries: {Globals.QsoData.WorkedCountries.Count}, countriesModegroup: {Globals.QsoData.WorkedCountriesModegroup.Count}", LogLevel.Info)
                    loadWatch.Stop()
                    Logger.WriteDebug($"ADIFImporter LoadAsync: completed in {loadWatch.Elapsed.TotalSeconds:N1} seconds", LogLevel.Info)

                Catch ex As Exception
                    Logger.WriteDebug("ADIFImporter LoadAsync: failed: " & ex.ToString(), LogLevel.Error)
                    Globals.QsoData.LoadFinished = False
                End Try
            End Sub)
        Finally
            _importLock.Release()
        End Try
    End Function

End Class
