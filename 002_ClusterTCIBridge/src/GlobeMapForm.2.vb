' Supports the globe view. It stages textures and script files in a per-process temp folder and
' turns them into URLs or data URIs, and it reacts to WebView2 navigation and to messages posted
' by page script. It also draws great-circle paths onto an equirectangular bitmap and loads and
' saves the band and mode filters in the INI file. A successful navigation sets _isPageReady,
' starts the refresh timer and queues a refresh. Page messages then update the filters (saved,
' then a refresh is queued), update the stats counters, or pass spot clicks to _ownerForm.
' _tempFolderPath is set lazily by the two temp-write methods, and EnsureLocalWebAssets combines
' paths with it without setting it. Filters are always reduced to the spellings in
' GlobeLegendBands and GlobeLegendModes, and an empty result falls back to the full list.
Option Strict On
Option Explicit On
Imports System.Diagnostics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Net

Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.MapProviders
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json


Partial Public Class GlobeMapForm
    Inherits Form

    ''' <summary>
    ''' Always returns a new bitmap and never alters the source, so the caller owns and must dispose
    ''' the result. A maxWidth of zero or less, or a source already narrow enough, gives a plain
    ''' full-size copy.
    ''' </summary>
    Private Shared Function ResizeBitmapPreservingAspect(source As Bitmap, maxWidth As Integer) As Bitmap
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If

        If maxWidth <= 0 OrElse source.Width <= maxWidth Then
            Return New Bitmap(source)
        End If

        Dim resizedWidth As Integer = maxWidth
        ' Height keeps the aspect ratio. For example, 4000x2000 with maxWidth 2048 gives 2000 *
        ' (2048 / 4000) = 1024. Math.Max keeps very flat images at one pixel or more: 100x1 scaled
        ' to width 10 would round to 0 and becomes 1.
        Dim resizedHeight As Integer = Math.Max(1, CInt(source.Height * (resizedWidth / CDbl(source.Width))))
        Dim resized As New Bitmap(resizedWidth, resizedHeight, Imaging.PixelFormat.Format32bppArgb)

        Using g As Graphics = Graphics.FromImage(resized)
            ' The target is 32bpp ARGB and starts fully transparent, so transparent areas of the
            ' source remain transparent after the draw.
            g.Clear(Color.Transparent)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.HighQuality
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.CompositingQuality = CompositingQuality.HighQuality
            g.DrawImage(source, New Rectangle(0, 0, resizedWidth, resizedHeight))
        End Using

        Return resized
    End Function

    ''' <summary>
    ''' Each call builds a new file name from the current UTC tick count and keeps the source file's
    ''' extension. Earlier copies are left in place, and the returned URL differs on every call.
    ''' </summary>
    Private Function WriteFileToTempTextureUrl(sourceFilePath As String) As String
        If String.IsNullOrWhiteSpace(_tempFolderPath) Then
            ' One folder per process id. The embedded-resource writer and EnsureLocalWebAssets use
            ' the same folder.
            _tempFolderPath = Path.Combine(Path.GetTempPath(), "ClusterTCIBridge", "GlobeMap", Process.GetCurrentProcess().Id.ToString(CultureInfo.InvariantCulture))
        End If

        Directory.CreateDirectory(_tempFolderPath)
        Dim fileName As String = "globe-local-texture-" & DateTime.UtcNow.Ticks.ToString(CultureInfo.InvariantCulture) & Path.GetExtension(sourceFilePath)
        Dim targetPath As String = Path.Combine(_tempFolderPath, fileName)
        ' Overwrite is allowed. A missing or locked source file throws to the caller, because
        ' nothing here catches it.
        File.Copy(sourceFilePath, targetPath, True)
        Logger.WriteDebug("GlobeMap: copied local globe texture file " & targetPath & " from " & sourceFilePath & " size=" & New FileInfo(targetPath).Length.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
        ' The URL carries only the file name under the fixed globemap-assets host, not the folder
        ' path.
        Return "https://globemap-assets/" & Path.GetFileName(targetPath)
    End Function

    ''' <summary>
    ''' Unlike the texture copy, the target name is fixed, so each call overwrites the previous file
    ''' through FileMode.Create.
    ''' </summary>
    Private Function WriteEmbeddedResourceToTempUrl(resourceName As String, targetFileName As String) As String
        If String.IsNullOrWhiteSpace(_tempFolderPath) Then
            _tempFolderPath = Path.Combine(Path.GetTempPath(), "ClusterTCIBridge", "GlobeMap", Process.GetCurrentProcess().Id.ToString(CultureInfo.InvariantCulture))
        End If

        Directory.CreateDirectory(_tempFolderPath)
        Dim targetPath As String = Path.Combine(_tempFolderPath, targetFileName)

        Using resourceStream As Stream = GetType(GlobeMapForm).Assembly.GetManifestResourceStream(resourceName)
            ' If the resource is missing, an empty string is returned before any file is opened,
            ' so no file is created.
            If resourceStream Is Nothing Then
                Return String.Empty
            End If

            Using fileStream As New FileStream(targetPath, FileMode.Create, FileAccess.Write, FileShare.Read)
                resourceStream.CopyTo(fileStream)
            End Using
        End Using

        Return "https://globemap-assets/" & Path.GetFileName(targetPath)
    End Function

    Private Sub EnsureLocalWebAssets()
        ' This sets the protocol for the whole process, not only for the downloads below.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        Logger.WriteDebug("GlobeMap: EnsureLocalWebAssets()", LogLevel.DebugLevel)
        ' Path.Combine here uses _tempFolderPath as it stands, so one of the temp-write methods
        ' must already have set it.
        DownloadFileIfMissing("https://unpkg.com/three@0.158.0/build/three.min.js", Path.Combine(_tempFolderPath, "three.min.js"))
        DownloadFileIfMissing("https://unpkg.com/globe.gl@2.32.1/dist/globe.gl.min.js", Path.Combine(_tempFolderPath, "globe.gl.min.js"))
    End Sub

    Private Shared Sub DownloadFileIfMissing(sourceUrl As String, targetPath As String)
        ' A zero-length file counts as missing and is downloaded again. Any existing non-empty
        ' file is reused as it is.
        If File.Exists(targetPath) AndAlso New FileInfo(targetPath).Length > 0 Then
            Logger.WriteDebug("GlobeMap: asset exists -> " & targetPath, LogLevel.DebugLevel)
            Return
        End If
        Logger.WriteDebug("GlobeMap: downloading asset " & sourceUrl & " -> " & targetPath, LogLevel.DebugLevel)
        Using client As New WebClient()
            ' Download errors are not caught here and reach the caller.
            client.DownloadFile(sourceUrl, targetPath)
        End Using
        Logger.WriteDebug("GlobeMap: downloaded asset size = " & New FileInfo(targetPath).Length.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
    End Sub

    Private Sub CoreWebView2_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        ' A failed navigation leaves _isPageReady false, and then neither the timer nor the first
        ' refresh starts.
        _isPageReady = e.IsSuccess
        Logger.WriteDebug("GlobeMap: NavigationCompleted success=" & e.IsSuccess.ToString() & " status=" & e.WebErrorStatus.ToString(), LogLevel.DebugLevel)
        If _isPageReady Then
            _refreshTimer.Start()
            ' The timer is started, then a refresh is queued at once, so the first data does not
            ' wait for the first tick.
            QueueRefreshSpotData()
        End If
    End Sub

    Private Sub CoreWebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        ' Any exception while handling a message is caught at the end and logged as a warning, so
        ' one bad message never stops later ones.
        Try
            Dim message As String = e.TryGetWebMessageAsString()
            ' Debug PNG payloads are logged only by name, and every other message is logged whole.
            ' This chain is separate from the dispatch below, which no debug message matches.
            If message.StartsWith("CloudDebugPng:", StringComparison.Ordinal) Then
                Logger.WriteDebug("GlobeMap JS: CloudDebugPng received", LogLevel.DebugLevel)
                SaveDebugCanvasDataUrl("cloud_overlay", message.Substring("CloudDebugPng:".Length))
            ElseIf message.StartsWith("CloudMercatorDebugPng:", StringComparison.Ordinal) Then
                Logger.WriteDebug("GlobeMap JS: CloudMercatorDebugPng received", LogLevel.DebugLevel)
                SaveDebugCanvasDataUrl("cloud_mercator", message.Substring("CloudMercatorDebugPng:".Length))
            Else
                Logger.WriteDebug("GlobeMap JS: " & message, LogLevel.DebugLevel)
            End If

            ' Each filter message is saved, replacing the in-memory list and writing the INI file,
            ' before a refresh is queued. The next refresh therefore sees the new filters.
            If message.StartsWith("BandFilter:", StringComparison.Ordinal) Then
                SaveActiveBandFilters(ParseBandFilterMessage(message))
                QueueRefreshSpotData()
            ElseIf message.StartsWith("ModeFilter:", StringComparison.Ordinal) Then
                SaveActiveModeFilters(ParseModeFilterMessage(message))
                QueueRefreshSpotData()
            Elseif message.StartsWith("SpotStats:", StringComparison.Ordinal) Then
                ' The payload is "rendered|frontVisible" with an optional third field for unique
                ' positions, for example "120|45|30".
                Dim stats() As String = message.Substring("SpotStats:".Length).Split("|"c)

                If stats.Length >= 2 Then
                    ' When parsing fails, TryParse leaves the target field at 0, so a malformed
                    ' count shows as 0 on the label.
                    Integer.TryParse(stats(0), _lastJsRenderedSpotCount)
                    Integer.TryParse(stats(1), _lastJsFrontVisibleSpotCount)
                    If stats.Length >= 3 Then
                        Integer.TryParse(stats(2), _lastJsFrontVisibleUniquePositionCount)
                    Else
                        ' With a two-field payload the unique-position count is reset, so a value
                        ' from an older message is not shown.
                        _lastJsFrontVisibleUniquePositionCount = 0
                    End If

                    Dim visibleSpotCount As Integer = 0
                    ' If the owner form is missing or disposed, the visible count stays 0.
                    If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
                        visibleSpotCount = _ownerForm.GetSpotTableStats().VisibleCount
                    End If

                    UpdateSpotStatsLabel(_lastPayloadSpotCount, visibleSpotCount)
                End If
            ElseIf message.StartsWith("DxSpotClick:", StringComparison.Ordinal) Then
                ' The callsign and the free-text info are passed to the owner form unchanged. A
                ' message that parses to Nothing is dropped silently.
                Dim parsedClick = ParseDxSpotMessage(message, "DxSpotClick:")
                If parsedClick IsNot Nothing Then
                    _ownerForm.HandleGlobeSpotClicked(parsedClick.Item1, parsedClick.Item2)
                End If
            ElseIf message.StartsWith("DxSpotDoubleClick:", StringComparison.Ordinal) Then
                Dim parsedDoubleClick = ParseDxSpotMessage(message, "DxSpotDoubleClick:")
                If parsedDoubleClick IsNot Nothing Then
                    _ownerForm.HandleGlobeSpotDoubleClicked(parsedDoubleClick.Item1, parsedDoubleClick.Item2)
                End If
            End If
        Catch ex As Exception
            Logger.WriteDebug("GlobeMap: WebMessageReceived parse error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a PNG data URL from the page into a GlobeDebug folder under the application folder.
    ''' Blank or non-PNG input is ignored. Names have one-second resolution, so two saves with the
    ''' same prefix in one second overwrite each other. Failures are only logged.
    ''' </summary>
    Private Shared Sub SaveDebugCanvasDataUrl(filePrefix As String, dataUrl As String)
        If String.IsNullOrWhiteSpace(dataUrl) Then
            Return
        End If

        If Not dataUrl.StartsWith("data:image/png;base64,", StringComparison.OrdinalIgnoreCase) Then
            Logger.WriteDebug("GlobeMap: debug canvas ignored, unsupported data url", LogLevel.Warn)
            Return
        End If

        Try
            Dim bytes As Byte() = Convert.FromBase64String(dataUrl.Substring("data:image/png;base64,".Length))
            Dim debugDirectory As String = Path.Combine(Application.StartupPath, "GlobeDebug")
            Directory.CreateDirectory(debugDirectory)
            Dim filePath As String = Path.Combine(debugDirectory, filePrefix & "_" & DateTime.UtcNow.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".png")
            File.WriteAllBytes(filePath, bytes)
            Logger.WriteDebug("GlobeMap: debug canvas saved -> " & filePath, LogLevel.Info)
        Catch ex As Exception
            Logger.WriteDebug("GlobeMap: debug canvas save failed: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' The payload is split at the first "|" only, so the info part may contain further pipes, and
    ''' both parts are then percent-decoded. For example, "DxSpotClick:A%7CB|C|D" splits into
    ''' "A%7CB" and "C|D" and gives callsign "A|B" and info "C|D".
    ''' </summary>
    Private Shared Function ParseDxSpotMessage(message As String, prefix As String) As Tuple(Of String, String)
        If String.IsNullOrEmpty(message) OrElse Not message.StartsWith(prefix, StringComparison.Ordinal) Then
            Return Nothing
        End If

        Dim parts() As String = message.Substring(prefix.Length).Split(New Char() {"|"c}, 2, StringSplitOptions.None)
        Dim callsign As String = Uri.UnescapeDataString(If(parts.Length > 0, parts(0), String.Empty))
        Dim info As String = Uri.UnescapeDataString(If(parts.Length > 1, parts(1), String.Empty))

        ' A blank callsign, including an empty payload, gives Nothing so that callers ignore the
        ' message.
        If String.IsNullOrWhiteSpace(callsign) Then
            Return Nothing
        End If

        Return Tuple.Create(callsign, info)
    End Function

    Private Sub UpdateSpotStatsLabel(payloadSpotCount As Integer, visibleSpotCount As Integer)
        If _spotStatsLabel IsNot Nothing Then
            ' The label shows the payload and table counts first, then the three page-reported
            ' counters, then _spotLimit.
            _spotStatsLabel.Text = String.Format("Globe spots: {0}/{1}  js:{2}/{3}/{4} (limit {5})", payloadSpotCount, visibleSpotCount, _lastJsRenderedSpotCount, _lastJsFrontVisibleSpotCount, _lastJsFrontVisibleUniquePositionCount, _spotLimit)
        End If
    End Sub

    ''' <summary>
    ''' An entry in MapStyleConfigs for the current style key overrides that style's default beam
    ''' colors. An unknown style with no config falls back to gray for the outer beam and green for
    ''' the center.
    ''' </summary>
    Private Function GetCurrentBeamColors() As Tuple(Of Color, Color)
        Dim style As MapStyleDef = Globals.MapStyles.FirstOrDefault(Function(item) String.Equals(item.Key, _currentMapStyleKey, StringComparison.OrdinalIgnoreCase))
        Dim defaultOuter As Color = If(style Is Nothing, Color.Gray, style.DefaultBeamColor)
        Dim defaultCenter As Color = If(style Is Nothing, Color.Green, style.DefaultBeamCenterColor)

        Dim styleConfig As MapStyleConfig = Nothing
        If Globals.MapStyleConfigs IsNot Nothing AndAlso Globals.MapStyleConfigs.TryGetValue(_currentMapStyleKey, styleConfig) AndAlso styleConfig IsNot Nothing Then
            Return Tuple.Create(styleConfig.BeamColor, styleConfig.BeamCenterColor)
        End If

        Return Tuple.Create(defaultOuter, defaultCenter)
    End Function

    Private Function ShouldRunPeriodicRefresh() As Boolean
        ' Periodic refresh is skipped while the form is hidden or minimized.
        Return Visible AndAlso WindowState <> FormWindowState.Minimized
    End Function

    ''' <summary>
    ''' A segment whose ends are more than half the bitmap width apart is taken to cross the date
    ''' line and is drawn as two pieces to opposite edges. For width 1000, 990 to 10 becomes 990 to
    ''' 1000 and 0 to 10. With fewer than two points nothing is drawn.
    ''' </summary>
    Private Shared Sub DrawWrappedPath(g As Graphics, pen As Pen, points As List(Of PointF), bitmapWidth As Integer)
        For i As Integer = 1 To points.Count - 1
            Dim p1 As PointF = points(i - 1)
            Dim p2 As PointF = points(i)

            If Math.Abs(p1.X - p2.X) > bitmapWidth / 2.0F Then
                If p1.X > p2.X Then
                    g.DrawLine(pen, p1, New PointF(bitmapWidth, p1.Y))
                    g.DrawLine(pen, New PointF(0, p2.Y), p2)
                Else
                    g.DrawLine(pen, p1, New PointF(0, p1.Y))
                    g.DrawLine(pen, New PointF(bitmapWidth, p2.Y), p2)
                End If
            Else
                g.DrawLine(pen, p1, p2)
            End If
        Next
    End Sub

    Private Shared Function CalculateGreatCirclePointsForGlobe(bitmapWidth As Integer, bitmapHeight As Integer, lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As List(Of PointF)
        Dim points As New List(Of PointF)
        Dim lat1Rad As Double = DegreesToRadiansShared(lat1)
        Dim lon1Rad As Double = DegreesToRadiansShared(lon1)
        Dim lat2Rad As Double = DegreesToRadiansShared(lat2)
        Dim lon2Rad As Double = DegreesToRadiansShared(lon2)

        ' d is the central angle in radians between the endpoints, from the haversine formula.
        Dim d As Double = 2 * Math.Asin(Math.Sqrt(Math.Pow(Math.Sin((lat2Rad - lat1Rad) / 2), 2) + Math.Cos(lat1Rad) * Math.Cos(lat2Rad) * Math.Pow(Math.Sin((lon2Rad - lon1Rad) / 2), 2)))
        ' The path uses at least 32 segments, or one per 4 degrees of longitude difference. For
        ' example, from -120 to 150 gives ceil(270 / 4) = 68. The loop returns pointCount + 1
        ' points.
        Dim pointCount As Integer = Math.Max(32, CInt(Math.Ceiling(Math.Abs(lon2 - lon1) / 4.0)))
        ' For coincident endpoints, sin(d) would be near zero in the weights below, so one linear
        ' segment with two identical points is used instead.
        If d < 0.000001 Then pointCount = 1

        For i As Integer = 0 To pointCount
            Dim f As Double = CDbl(i) / CDbl(pointCount)
            Dim latitude As Double
            Dim longitude As Double

            If d < 0.000001 Then
                latitude = lat1 + (lat2 - lat1) * f
                longitude = lon1 + (lon2 - lon1) * f
            Else
                ' These are spherical interpolation weights. f = 0 gives exactly the start point
                ' and f = 1 the end point, and the point in between is converted back to latitude
                ' and longitude through Atan2.
                Dim A As Double = Math.Sin((1 - f) * d) / Math.Sin(d)
                Dim B As Double = Math.Sin(f * d) / Math.Sin(d)
                Dim x As Double = A * Math.Cos(lat1Rad) * Math.Cos(lon1Rad) + B * Math.Cos(lat2Rad) * Math.Cos(lon2Rad)
                Dim y As Double = A * Math.Cos(lat1Rad) * Math.Sin(lon1Rad) + B * Math.Cos(lat2Rad) * Math.Sin(lon2Rad)
                latitude = RadiansToDegreesShared(Math.Atan2(A * Math.Sin(lat1Rad) + B * Math.Sin(lat2Rad), Math.Sqrt(x * x + y * y)))
                longitude = RadiansToDegreesShared(Math.Atan2(y, x))
            End If

            ' Equirectangular mapping: longitude -180 maps to x = 0 and +180 maps to the width,
            ' which is wrapped to 0 so x stays inside the bitmap.
            Dim pixelX As Single = CSng(((longitude + 180.0) / 360.0) * bitmapWidth)
            If pixelX >= bitmapWidth Then
                pixelX = 0
            ElseIf pixelX < 0 Then
                pixelX += bitmapWidth
            End If

            ' Latitude 90 maps to the top row (y = 0) and -90 to the bitmap height.
            Dim pixelY As Single = CSng(((90.0 - latitude) / 180.0) * bitmapHeight)
            points.Add(New PointF(pixelX, pixelY))
        Next

        Return points
    End Function

    Private Shared Function DegreesToRadiansShared(degrees As Double) As Double
        Return degrees * Math.PI / 180.0
    End Function

    Private Shared Function RadiansToDegreesShared(radians As Double) As Double
        Return radians * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' Returns the simulated time while Map.simulation is on. Any exception from reading those
    ''' values is swallowed, and real UTC is used instead.
    ''' </summary>
    Private Shared Function GetCurrentGreylineUtc() As DateTime
        Try
            If Map.simulation Then
                Return GreylineSim.currentUtcTimeSim
            End If

        Catch

        End Try
        Return Date.UtcNow
    End Function

    ''' <summary>
    ''' The mimeType must match imageFormat, because the method does not check that they agree.
    ''' </summary>
    Private Shared Function ConvertBitmapToDataUri(bitmap As Bitmap, imageFormat As ImageFormat, mimeType As String) As String
        Using memoryStream As New MemoryStream()
            bitmap.Save(memoryStream, imageFormat)
            Return "data:" & mimeType & ";base64," & Convert.ToBase64String(memoryStream.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Gives an empty string for a blank name or a missing resource, and only the missing resource
    ''' is logged.
    ''' </summary>
    Private Shared Function GetEmbeddedResourceDataUri(resourceName As String, mimeType As String) As String
        If String.IsNullOrWhiteSpace(resourceName) Then Return String.Empty

        Using resourceStream = GetType(GlobeMapForm).Assembly.GetManifestResourceStream(resourceName)
            If resourceStream Is Nothing Then
                Logger.WriteDebug("GlobeMap: embedded resource not found " & resourceName, LogLevel.Warn)
                Return String.Empty
            End If

            Using memoryStream As New MemoryStream()
                resourceStream.CopyTo(memoryStream)
                Return "data:" & mimeType & ";base64," & Convert.ToBase64String(memoryStream.ToArray())
            End Using
        End Using
    End Function

    Private Function LoadActiveBandFilters() As List(Of String)
        ' If the key is absent, the default is every legend band. A stored value that normalizes
        ' to nothing also falls back to all bands, so an empty selection is never loaded.
        Dim values As List(Of String) = ParseBandFilterList(helper.INI_ReadValueFromFile("GlobeMap", "BandFilters", String.Join(",", GlobeLegendBands), Form1.inifile))

        If values.Count = 0 Then
            values = GlobeLegendBands.ToList()
        End If

        Return values
    End Function

    Private Function LoadActiveModeFilters() As List(Of String)
        ' Same rules as for bands: an absent key or a value that normalizes to nothing gives every
        ' legend mode.
        Dim values As List(Of String) = ParseModeFilterList(helper.INI_ReadValueFromFile("GlobeMap", "ModeFilters", String.Join(",", GlobeLegendModes), Form1.inifile))

        If values.Count = 0 Then
            values = GlobeLegendModes.ToList()
        End If

        Return values
    End Function

    Private Sub SaveActiveBandFilters(bands As IEnumerable(Of String))
        ' The in-memory list is replaced before the INI write. The saved order is the order in
        ' which the entries first appear, not the legend order.
        Dim normalizedBands = NormalizeBandFilters(bands)

        If normalizedBands.Count = 0 Then
            normalizedBands = GlobeLegendBands.ToList()
        End If

        _activeBandFilters = normalizedBands
        helper.INI_WriteValueToFile("GlobeMap", "BandFilters", String.Join(",", normalizedBands), Form1.inifile)
    End Sub

    Private Sub SaveActiveModeFilters(modes As IEnumerable(Of String))
        ' An empty or fully unknown selection is saved as all modes, matching the load fallback.
        Dim normalizedModes = NormalizeModeFilters(modes)

        If normalizedModes.Count = 0 Then
            normalizedModes = GlobeLegendModes.ToList()
        End If

        _activeModeFilters = normalizedModes
        helper.INI_WriteValueToFile("GlobeMap", "ModeFilters", String.Join(",", normalizedModes), Form1.inifile)
    End Sub

    Private Shared Function ParseBandFilterMessage(message As String) As List(Of String)
        ' Pipe separators from the page are turned into commas, so page messages and INI values
        ' share one parser.
        Return ParseBandFilterList(message.Substring("BandFilter:".Length).Replace("|"c, ","c))
    End Function

    Private Shared Function ParseModeFilterMessage(message As String) As List(Of String)
        Return ParseModeFilterList(message.Substring("ModeFilter:".Length).Replace("|"c, ","c))
    End Function

    Private Shared Function ParseBandFilterList(rawValue As String) As List(Of String)
        ' Empty entries from doubled commas are dropped before normalization.
        Return NormalizeBandFilters(rawValue.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    Private Shared Function ParseModeFilterList(rawValue As String) As List(Of String)
        Return NormalizeModeFilters(rawValue.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>
    ''' Trims each entry, keeps only legend bands (compared case-insensitively), removes duplicates
    ''' and returns the legend's own spelling. If the legend has "X", then " x", "X" and "foo" give
    ''' just "X".
    ''' </summary>
    Private Shared Function NormalizeBandFilters(values As IEnumerable(Of String)) As List(Of String)
        Dim knownBands As New HashSet(Of String)(GlobeLegendBands, StringComparer.OrdinalIgnoreCase)

        Return values _
            .Select(Function(value) value.Trim()) _
            .Where(Function(value) knownBands.Contains(value)) _
            .GroupBy(Function(value) value, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) GlobeLegendBands.First(Function(knownBand) String.Equals(knownBand, group.Key, StringComparison.OrdinalIgnoreCase))) _
            .ToList()
    End Function

    Private Shared Function NormalizeModeFilters(values As IEnumerable(Of String)) As List(Of String)
        Dim knownModes As New HashSet(Of String)(GlobeLegendModes, StringComparer.OrdinalIgnoreCase)

        Return values _
            .Select(Function(value) value.Trim()) _
            .Select(Function(value) If(String.Equals(value, "SSB", StringComparison.OrdinalIgnoreCase), "PHONE", value)) _
            .Where(Function(value) knownModes.Contains(value)) _
            .GroupBy(Function(value) value, StringComparer.OrdinalIgnoreCase) _
            .Select(Function(group) GlobeLegendModes.First(Function(knownMode) String.Equals(knownMode, group.Key, StringComparison.OrdinalIgnoreCase))) _
            .ToList()
    End Function

End Class
