' Resolves amateur radio callsigns to country, continent, zone and coordinate data, built from a
' cty.dat list (an external file or an embedded copy) plus prefixdetails overrides. Load first
' tries a JSON cache whose metadata must still match the source and parser version; otherwise
' BuildFromSource parses header and indented alias lines into an exact-callsign map and a prefix
' map, merges the overrides, and writes a fresh cache. ResolveCallsign checks exact entries first,
' then the longest matching prefix. DownloadMissingFileAsync can fetch a missing cty.dat, checking
' it with ValidateDownloadedFile before it replaces anything.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Public Class CTYDataManager

    ''' <summary>
    ''' Part of both cache file names and the cache metadata, so changing it makes Load ignore
    ''' existing caches and rebuild.
    ''' </summary>
    Private Const ParserVersion As String = "v8"
    Friend Const EmbeddedSourcePath As String = "embedded:cty.dat"
    ''' <summary>
    ''' A header line needs eight colon-terminated fields: country, CQ zone, ITU zone, two-letter
    ''' continent, latitude, longitude, GMT offset and primary prefix. For example, "Austria: 15:
    ''' 28: EU: 47.33: -13.33: -1.0: OE:" matches with prefix "OE".
    ''' </summary>
    Private Shared ReadOnly HeaderPattern As Regex = New Regex("^(?<country>.+?):\s*(?<cq>-?\d+):\s*(?<itu>-?\d+):\s*(?<continent>[A-Z]{2}):\s*(?<lat>-?\d+(?:\.\d+)?):\s*(?<lon>-?\d+(?:\.\d+)?):\s*(?<gmt>-?\d+(?:\.\d+)?):\s*(?<prefix>[^:]+):$", RegexOptions.Compiled)
    ''' <summary>
    ''' Full-callsign entries that ResolveCallsign checks before any prefix; the key comparison is
    ''' whatever comparer the passed dictionary carries.
    ''' </summary>
    Private ReadOnly exactMatches As Dictionary(Of String, CTYPrefixEntry)
    Private ReadOnly prefixEntries As List(Of CTYPrefixEntry)
    Private ReadOnly versionToken As String

    Private Sub New(exactEntries As Dictionary(Of String, CTYPrefixEntry), prefixEntries As List(Of CTYPrefixEntry), versionToken As String)
        Me.exactMatches = exactEntries
        ' Sorting longest first lets ResolveCallsign take the first StartsWith hit as the longest
        ' match; this also reorders entries read back from the cache.
        Me.prefixEntries = prefixEntries.OrderByDescending(Function(p) p.Prefix.Length).ToList()
        Me.versionToken = versionToken
    End Sub

    Public ReadOnly Property ExactMatchCount As Integer
        Get
            Return exactMatches.Count
        End Get
    End Property

    Public ReadOnly Property PrefixCount As Integer
        Get
            Return prefixEntries.Count
        End Get
    End Property

    Public ReadOnly Property UniqueCountryCount As Integer
        Get
            ' Counts countries only among prefix entries, ignoring exact-only ones and treating
            ' names that differ only in case as one.
            Return prefixEntries.Select(Function(entry) entry.Country).Where(Function(country) Not String.IsNullOrWhiteSpace(country)).Distinct(StringComparer.OrdinalIgnoreCase).Count()
        End Get
    End Property

    Public ReadOnly Property CacheVersion As String
        Get
            Return versionToken
        End Get
    End Property

    ''' <summary>
    ''' Any cache read failure or mismatch falls back to a full parse. A failed cache write is only
    ''' logged, and the parsed manager is still returned.
    ''' </summary>
    Public Shared Function Load(baseDirectory As String) As CTYDataManager
        Dim ctyPath = Path.Combine(baseDirectory, "cty.dat")
        Dim cacheDirectory = Path.Combine(baseDirectory, "cache-hash")
        ' Created on every call so the later cache writes have a directory; this does nothing if
        ' it already exists.
        Directory.CreateDirectory(cacheDirectory)
        Dim cachePath = Path.Combine(cacheDirectory, $"ctydat.{ParserVersion}.cache.json")
        Dim metadataPath = Path.Combine(cacheDirectory, $"ctydat.{ParserVersion}.meta.json")
        Dim sourceDescriptor = GetSourceDescriptor(baseDirectory, ctyPath)

        If File.Exists(cachePath) AndAlso File.Exists(metadataPath) Then
            Try
                Dim metadata = JsonConvert.DeserializeObject(Of CTYCacheMetadata)(File.ReadAllText(metadataPath))
                ' The cache is reused only when the parser version, the source path
                ' (case-insensitive) and the source write ticks all match, and no prefixdetails
                ' file was written or created after the cache. Any other case falls
                ' through to a full rebuild from source.
                If metadata IsNot Nothing AndAlso String.Equals(metadata.ParserVersion, ParserVersion, StringComparison.Ordinal) AndAlso String.Equals(metadata.SourcePath, sourceDescriptor.SourcePath, StringComparison.OrdinalIgnoreCase) AndAlso metadata.SourceLastWriteUtcTicks = sourceDescriptor.SourceLastWriteUtcTicks AndAlso Not IsLegacySourceNewerThan(baseDirectory, cachePath) Then
                    Dim payload = JsonConvert.DeserializeObject(Of CTYCachePayload)(File.ReadAllText(cachePath))
                    If payload IsNot Nothing Then
                        ' The cache stores exact entries as a list, so the case-insensitive map is
                        ' rebuilt here; a duplicate prefix throws and is caught below, forcing a
                        ' rebuild.
                        Dim exactMap = payload.ExactEntries.ToDictionary(Function(e) e.Prefix, StringComparer.OrdinalIgnoreCase)
                        Dim pfxEntries = payload.PrefixEntries
                        Logger.WriteDebug($"CTYDataManager: loaded cache ({exactMap.Count} exact, {pfxEntries.Count} prefixes)", LogLevel.Info)
                        Return New CTYDataManager(exactMap, pfxEntries, BuildVersionToken(metadata.ParserVersion, metadata.SourcePath, metadata.SourceLastWriteUtcTicks))
                    End If
                End If
            Catch ex As Exception
                Logger.WriteDebug("CTYDataManager: cache load failed, rebuilding. ex=" & ex.Message, LogLevel.Warn)
            End Try
        End If

        ' Reached when cache files are missing, metadata does not match, the payload is null, or
        ' reading the cache threw.
        Dim manager = BuildFromSource(sourceDescriptor, baseDirectory)

        Try
            Dim payload = New CTYCachePayload() With {
                .ExactEntries = manager.exactMatches.Values.ToList(),
                .PrefixEntries = manager.prefixEntries
            }
            Dim metadata = New CTYCacheMetadata() With {
                .ParserVersion = ParserVersion,
                .SourcePath = sourceDescriptor.SourcePath,
                .SourceLastWriteUtcTicks = sourceDescriptor.SourceLastWriteUtcTicks
            }
            ' The payload is written before the metadata, and a failure in either is only logged.
            File.WriteAllText(cachePath, JsonConvert.SerializeObject(payload))
            File.WriteAllText(metadataPath, JsonConvert.SerializeObject(metadata))
            Logger.WriteDebug($"CTYDataManager: cache written ({manager.ExactMatchCount} exact, {manager.PrefixCount} prefixes)", LogLevel.Info)
        Catch ex As Exception
            Logger.WriteDebug("CTYDataManager: cache write failed. ex=" & ex.Message, LogLevel.Warn)
        End Try

        Return manager
    End Function

    ''' <summary>
    ''' Throws InvalidDataException unless the file has at least 100 parseable header lines and a
    ''' full build yields at least 100 prefixes. That build also merges any prefixdetails found from
    ''' the file's directory upward, so those entries count toward the total.
    ''' </summary>
    Friend Shared Sub ValidateDownloadedFile(filePath As String)
        Dim countryRowCount = 0
        For Each line In File.ReadLines(filePath)
            ' Indented lines are alias continuations, so only unindented lines are tested as
            ' headers.
            If String.IsNullOrWhiteSpace(line) OrElse Char.IsWhiteSpace(line(0)) Then
                Continue For
            End If

            If ParseHeader(line) IsNot Nothing Then
                countryRowCount += 1
            End If
        Next

        If countryRowCount < 100 Then
            Throw New InvalidDataException("The downloaded file does not contain a complete CTY country list.")
        End If

        Dim validationManager = BuildFromSource(CTYSourceDescriptor.FromFile(filePath), Path.GetDirectoryName(filePath))
        If validationManager.PrefixCount < 100 Then
            Throw New InvalidDataException("The downloaded CTY file contains too few usable prefixes.")
        End If
    End Sub

    ''' <summary>
    ''' A null or blank callsign gives an "Unknown" result with an empty callsign. Otherwise an
    ''' exact entry wins over any prefix, and no match gives "Unknown" carrying the normalized
    ''' callsign.
    ''' </summary>
    Public Function ResolveCallsign(callsign As String) As CTYResolvedInfo
        Dim normalized = NormalizeCallsign(callsign)
        If String.IsNullOrWhiteSpace(normalized) Then
            Return CreateUnknown("")
        End If

        Dim exactEntry As CTYPrefixEntry = Nothing
        If exactMatches.TryGetValue(normalized, exactEntry) Then
            Return CreateResolved(normalized, exactEntry)
        End If

        ' With prefixes "TX" and "TX5" both present, "TX5N" meets "TX5" first because of the
        ' length ordering, so it resolves to that entry.
        For Each entry In prefixEntries
            If normalized.StartsWith(entry.Prefix, StringComparison.OrdinalIgnoreCase) Then
                Return CreateResolved(normalized, entry)
            End If
        Next

        Return CreateUnknown(normalized)
    End Function

    ''' <summary>
    ''' Only formats one lookup per fixed sample for display; nothing is asserted.
    ''' </summary>
    Public Function RunSelfTests() As List(Of String)
        Dim samples = New String() {"TX5N", "TX5EU", "TX5S", "FO", "OE1XYZ"}
        Dim results = New List(Of String)()
        For Each sample In samples
            Dim resolved = ResolveCallsign(sample)
            results.Add($"{sample} => {resolved.Country} [{resolved.MatchedPrefix}] exact={resolved.IsExact}")
        Next
        Return results
    End Function

    ''' <summary>
    ''' Groups lines into blocks: each unindented line starts a new header, and the indented lines
    ''' after it hold that header's comma-separated aliases.
    ''' </summary>
    Private Shared Function BuildFromSource(sourceDescriptor As CTYSourceDescriptor, baseDirectory As String) As CTYDataManager
        Dim parseTimer = Stopwatch.StartNew()
        Dim exactMap = New Dictionary(Of String, CTYPrefixEntry)(StringComparer.OrdinalIgnoreCase)
        Dim prefixMap = New Dictionary(Of String, CTYPrefixEntry)(StringComparer.OrdinalIgnoreCase)

        Dim currentHeader As CTYPrefixEntry = Nothing
        Dim currentAliases As New List(Of String)()

        For Each rawLine In sourceDescriptor.ReadLines.Invoke()
            If String.IsNullOrWhiteSpace(rawLine) Then
                Continue For
            End If

            ' Indented lines before any valid header are dropped.
            If Char.IsWhiteSpace(rawLine(0)) Then
                If currentHeader IsNot Nothing Then
                    currentAliases.Add(rawLine.Trim())
                End If
                Continue For
            End If

            ' The previous block must be flushed before the alias list is cleared, or its aliases
            ' would be lost.
            FinalizeEntry(currentHeader, currentAliases, exactMap, prefixMap)
            currentAliases.Clear()
            ' An unparseable header sets this to Nothing, so that block's alias lines are dropped
            ' too.
            currentHeader = ParseHeader(rawLine)
        Next

        ' Flushes the last block, which no following header line would trigger.
        FinalizeEntry(currentHeader, currentAliases, exactMap, prefixMap)
        ' Runs after parsing because the merge assigns keys outright, letting prefixdetails values
        ' replace cty.dat entries with the same key.
        MergeLegacyCountries(baseDirectory, exactMap, prefixMap)
        parseTimer.Stop()
        Logger.WriteDebug($"CTYDataManager: parsed cty.dat in {parseTimer.ElapsedMilliseconds} ms ({exactMap.Count} exact, {prefixMap.Count} prefixes)", LogLevel.Info)
        Return New CTYDataManager(exactMap, prefixMap.Values.ToList(), BuildVersionToken(ParserVersion, sourceDescriptor.SourcePath, sourceDescriptor.SourceLastWriteUtcTicks))
    End Function

    ''' <summary>
    ''' Reads pipe-separated rows from the first prefixdetails.txt found by
    ''' GetLegacyCountriesSource, or from the embedded copy. A failure part-way is logged, and any
    ''' rows already merged stay in the maps.
    ''' </summary>
    Private Shared Sub MergeLegacyCountries(baseDirectory As String, exactEntries As Dictionary(Of String, CTYPrefixEntry), prefixMap As Dictionary(Of String, CTYPrefixEntry))
        Dim legacySource = GetLegacyCountriesSource(baseDirectory)
        If legacySource Is Nothing Then
            Logger.WriteDebug("CTYDataManager: no prefixdetails source available for prefix overrides", LogLevel.Warn)
            Return
        End If

        Try
            Logger.WriteDebug("CTYDataManager: using prefixdetails from " & legacySource.SourcePath, LogLevel.Info)
            For Each line In legacySource.ReadLines.Invoke()
                ' Skips blank lines and the "Key|" column header row.
                If String.IsNullOrWhiteSpace(line) OrElse line.StartsWith("Key|", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim parts = line.Split("|"c)
                ' Rows with fewer than ten fields are ignored without logging.
                If parts.Length < 10 Then
                    Continue For
                End If

                Dim key = parts(0).Trim().ToUpperInvariant()
                If String.IsNullOrWhiteSpace(key) Then
                    Continue For
                End If

                ' Field index 3 is not read. Longitude is negated, the same as in ParseHeader, and
                ' a non-zero tenth field marks the row as an exact callsign.
                Dim entry = New CTYPrefixEntry() With {
                    .Prefix = key,
                    .Country = parts(1).Trim(),
                    .Continent = parts(2).Trim(),
                    .Latitude = ParseDoubleInvariant(parts(4)),
                    .Longitude = -ParseDoubleInvariant(parts(5)),
                    .CQZone = ParseIntegerInvariant(parts(6)),
                    .ADIF = ParseIntegerInvariant(parts(7)),
                    .ITUZone = ParseIntegerInvariant(parts(8)),
                    .IsExact = ParseIntegerInvariant(parts(9)) <> 0
                }

                If entry.IsExact Then
                    exactEntries(key) = entry
                Else
                    prefixMap(key) = entry
                End If
            Next
            Logger.WriteDebug("CTYDataManager: merged prefixdetails overrides", LogLevel.Info)
        Catch ex As Exception
            Logger.WriteDebug("CTYDataManager: failed to merge prefixdetails overrides. ex=" & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a file-backed prefixdetails is at least as new as the cache, by write or
    ''' creation time, so equal timestamps also invalidate it. A source whose path is not an
    ''' existing file gives False.
    ''' </summary>
    Private Shared Function IsLegacySourceNewerThan(baseDirectory As String, cachePath As String) As Boolean
        Dim legacySource = GetLegacyCountriesSource(baseDirectory)
        If legacySource Is Nothing OrElse Not File.Exists(legacySource.SourcePath) Then
            Return False
        End If

        Dim cacheWrittenUtc = File.GetLastWriteTimeUtc(cachePath)
        Return File.GetLastWriteTimeUtc(legacySource.SourcePath) >= cacheWrittenUtc OrElse File.GetCreationTimeUtc(legacySource.SourcePath) >= cacheWrittenUtc
    End Function

    Private Shared Function GetLegacyCountriesSource(baseDirectory As String) As LegacyCountriesSourceDescriptor
        Dim currentDirectory As DirectoryInfo = Nothing
        Try
            currentDirectory = New DirectoryInfo(baseDirectory)
        Catch
            Return LegacyCountriesSourceDescriptor.FromEmbedded()
        End Try

        ' Checks baseDirectory and up to six parent directories, seven levels in all, and stops
        ' early at the root.
        For depth = 0 To 6
            If currentDirectory Is Nothing Then
                Exit For
            End If

            Dim candidate = Path.Combine(currentDirectory.FullName, "prefixdetails.txt")
            If File.Exists(candidate) Then
                Return LegacyCountriesSourceDescriptor.FromFile(candidate)
            End If

            currentDirectory = currentDirectory.Parent
        Next

        Return LegacyCountriesSourceDescriptor.FromEmbedded()
    End Function

    ''' <summary>
    ''' Produces "parserVersion:sourcePath:ticks", exposed as CacheVersion.
    ''' </summary>
    Private Shared Function BuildVersionToken(versionName As String, sourcePath As String, sourceTicks As Long) As String
        Return $"{versionName}:{sourcePath}:{sourceTicks}"
    End Function

    ''' <summary>
    ''' Falls back to the embedded copy when cty.dat is missing or FromFile throws; the failure is
    ''' only logged.
    ''' </summary>
    Private Shared Function GetSourceDescriptor(baseDirectory As String, ctyPath As String) As CTYSourceDescriptor
        If File.Exists(ctyPath) Then
            Try
                Return CTYSourceDescriptor.FromFile(ctyPath)
            Catch ex As Exception
                Logger.WriteDebug("CTYDataManager: failed to read external cty.dat, using embedded fallback. ex=" & ex.Message, LogLevel.Warn)
            End Try
        Else
            Logger.WriteDebug("CTYDataManager: external cty.dat missing, using embedded fallback", LogLevel.Warn)
        End If

        Return CTYSourceDescriptor.FromEmbedded()
    End Function

    ''' <summary>
    ''' Returns Nothing for any line the header pattern rejects. Header lines give ADIF 0, and
    ''' longitude is stored with the opposite sign to the file, so -13.33 becomes 13.33.
    ''' </summary>
    Private Shared Function ParseHeader(line As String) As CTYPrefixEntry
        Dim match = HeaderPattern.Match(line.Trim())
        If Not match.Success Then
            Return Nothing
        End If

        Return New CTYPrefixEntry() With {
            .Prefix = NormalizePattern(match.Groups("prefix").Value),
            .Country = match.Groups("country").Value.Trim(),
            .Continent = match.Groups("continent").Value.Trim(),
            .Latitude = ParseDoubleInvariant(match.Groups("lat").Value),
            .Longitude = -ParseDoubleInvariant(match.Groups("lon").Value),
            .CQZone = ParseIntegerInvariant(match.Groups("cq").Value),
            .ITUZone = ParseIntegerInvariant(match.Groups("itu").Value),
            .ADIF = 0,
            .IsExact = False
        }
    End Function

    ''' <summary>
    ''' The header's own prefix is added first, and within cty.dat the first entry for a key wins
    ''' because of the ContainsKey checks. An alias starting with "=" becomes an exact callsign
    ''' entry; the others become prefixes.
    ''' </summary>
    Private Shared Sub FinalizeEntry(currentHeader As CTYPrefixEntry, aliasTokens As List(Of String), exactEntries As Dictionary(Of String, CTYPrefixEntry), prefixMap As Dictionary(Of String, CTYPrefixEntry))
        If currentHeader Is Nothing Then
            Return
        End If

        If Not String.IsNullOrWhiteSpace(currentHeader.Prefix) AndAlso Not prefixMap.ContainsKey(currentHeader.Prefix) Then
            prefixMap(currentHeader.Prefix) = CloneEntry(currentHeader, currentHeader.Prefix, False)
        End If

        If aliasTokens.Count = 0 Then
            Return
        End If

        ' Continuation lines are joined before splitting on commas, so an alias list spread over
        ' several lines is read as one list.
        Dim aliases = String.Join(" ", aliasTokens).Split(","c)
        For Each aliasToken In aliases
            Dim candidate = aliasToken.Trim()
            If String.IsNullOrWhiteSpace(candidate) Then
                Continue For
            End If

            ' Only the trailing semicolon that ends a block is removed; the "=" marker is then
            ' checked on what remains.
            candidate = candidate.TrimEnd(";"c)
            Dim isExact = candidate.StartsWith("=", StringComparison.Ordinal)
            If isExact Then
                candidate = candidate.Substring(1)
            End If

            candidate = NormalizePattern(candidate)
            If String.IsNullOrWhiteSpace(candidate) Then
                Continue For
            End If

            If isExact Then
                If Not exactEntries.ContainsKey(candidate) Then
                    exactEntries(candidate) = CloneEntry(currentHeader, candidate, True)
                End If
            ElseIf Not prefixMap.ContainsKey(candidate) Then
                prefixMap(candidate) = CloneEntry(currentHeader, candidate, False)
            End If
        Next
    End Sub

    Private Shared Function CloneEntry(source As CTYPrefixEntry, prefix As String, isExact As Boolean) As CTYPrefixEntry
        Return New CTYPrefixEntry() With {
            .Prefix = prefix,
            .Country = source.Country,
            .Continent = source.Continent,
            .Latitude = source.Latitude,
            .Longitude = source.Longitude,
            .CQZone = source.CQZone,
            .ITUZone = source.ITUZone,
            .ADIF = source.ADIF,
            .IsExact = isExact
        }
    End Function

    Private Shared Function NormalizeCallsign(callsign As String) As String
        If String.IsNullOrWhiteSpace(callsign) Then
            Return ""
        End If

        Return callsign.Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Uppercases the pattern and cuts it at the first "(", "[", "{", "&lt;" or "~", dropping any
    ''' per-entry override markers. For example, "w1aw(5)[8]" becomes "W1AW", and a pattern that
    ''' starts with a marker becomes empty, which callers skip.
    ''' </summary>
    Private Shared Function NormalizePattern(pattern As String) As String
        If String.IsNullOrWhiteSpace(pattern) Then
            Return ""
        End If

        Dim value = pattern.Trim().ToUpperInvariant()
        Dim markerIndex = value.IndexOfAny({"("c, "["c, "{"c, "<"c, "~"c})
        If markerIndex >= 0 Then
            value = value.Substring(0, markerIndex)
        End If

        Return value.Trim()
    End Function

    Private Shared Function CreateResolved(callsign As String, entry As CTYPrefixEntry) As CTYResolvedInfo
        Return New CTYResolvedInfo() With {
            .Callsign = callsign,
            .Country = entry.Country,
            .Continent = entry.Continent,
            .Latitude = entry.Latitude,
            .Longitude = entry.Longitude,
            .CQZone = entry.CQZone,
            .ITUZone = entry.ITUZone,
            .ADIF = entry.ADIF,
            .MatchedPrefix = entry.Prefix,
            .IsExact = entry.IsExact
        }
    End Function

    ''' <summary>
    ''' Country and continent are both "Unknown", and all numeric fields are zero.
    ''' </summary>
    Private Shared Function CreateUnknown(callsign As String) As CTYResolvedInfo
        Return New CTYResolvedInfo() With {
            .Callsign = callsign,
            .Country = "Unknown",
            .Continent = "Unknown",
            .Latitude = 0,
            .Longitude = 0,
            .CQZone = 0,
            .ITUZone = 0,
            .ADIF = 0,
            .MatchedPrefix = "",
            .IsExact = False
        }
    End Function

    ''' <summary>
    ''' Returns 0 when the text does not parse as an invariant-culture float, so bad fields become
    ''' zero instead of throwing.
    ''' </summary>
    Private Shared Function ParseDoubleInvariant(value As String) As Double
        Dim parsed As Double
        If Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then
            Return parsed
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns 0 when the text is not an invariant-culture integer.
    ''' </summary>
    Private Shared Function ParseIntegerInvariant(value As String) As Integer
        Dim parsed As Integer
        If Integer.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            Return parsed
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns True at once if the target already exists, without downloading. Returns False after
    ''' any download, write, validation or move failure, which is only logged, leaving the embedded
    ''' data in use.
    ''' </summary>
    Public Shared Async Function DownloadMissingFileAsync(targetPath As String) As Task(Of Boolean)
        If File.Exists(targetPath) Then
            Return True
        End If

        ' A unique temporary name keeps a partial or unvalidated download from ever sitting at the
        ' target path.
        Dim temporaryPath = targetPath & "." & Guid.NewGuid().ToString("N") & ".download"
        Try
            Logger.WriteDebug("CTYDataManager: downloading missing cty.dat from https://www.country-files.com/bigcty/cty.dat", LogLevel.Info)
            Using client As New HttpClient With {.Timeout = TimeSpan.FromSeconds(30)}
                Dim contents = Await client.GetByteArrayAsync("https://www.country-files.com/bigcty/cty.dat")
                File.WriteAllBytes(temporaryPath, contents)
            End Using

            ValidateDownloadedFile(temporaryPath)
            ' If another writer created the target in the meantime, that file is kept and the
            ' temporary copy is removed in Finally.
            If Not File.Exists(targetPath) Then
                File.Move(temporaryPath, targetPath)
            End If

            Logger.WriteDebug("CTYDataManager: external cty.dat available", LogLevel.Info)
            Return True
        Catch ex As Exception
            Logger.WriteDebug("CTYDataManager: cty.dat download failed; retaining embedded fallback. ex=" & ex.ToString(), LogLevel.Warn)
            Return False
        Finally
            ' Removes the temporary file after failed validation or a skipped move; a cleanup
            ' error is only logged, so the return value is unchanged.
            Try
                If File.Exists(temporaryPath) Then
                    File.Delete(temporaryPath)
                End If
            Catch ex As Exception
                Logger.WriteDebug("CTYDataManager: download cleanup failed. ex=" & ex.Message, LogLevel.Warn)
            End Try
        End Try
    End Function

End Class
