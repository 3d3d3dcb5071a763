' Holds the part of a globe map window that manages its menus, its option values, the refresh of
' spot data and the base texture for the globe. Menu check marks and highlights are driven from a
' set of Boolean flags, and each group header is lit when any of its flags is on. Spot-limit and
' autorotate-speed values are clamped before they reach the numeric controls. Refresh requests
' from a timer, from other code and from ISS position events are marshalled onto the UI thread and
' collapsed through a pending flag while a refresh runs. The globe texture comes from a local tile
' folder, which is stitched once and then cached as a JPEG, or else from an embedded map style
' image.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Net.Http
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class GlobeMapForm
    Inherits Form

    ''' <summary>
    ''' Used only to restore and save this window's position; it is checked for disposal each time
    ''' because it may close before this form.
    ''' </summary>
    Private ReadOnly _ownerForm As Form1
    Private qo100 As Qo100Overlay
    Private qo100IconDataUri As String ' Cached base64 data URI for QO100 icon
    Private ReadOnly _webView As WebView2
    Private ReadOnly _refreshTimer As Timer
    Private ReadOnly _menuStrip As MenuStrip
    Private ReadOnly _mapsMenuItem As ToolStripMenuItem
    Private ReadOnly _behaviourMenuItem As ToolStripMenuItem
    Private ReadOnly _autorotateMenuItem As ToolStripMenuItem
    Private ReadOnly _useEarthAxisMenuItem As ToolStripMenuItem
    Private ReadOnly _displayMenuItem As ToolStripMenuItem
    Private ReadOnly _greylineMenuItem As ToolStripMenuItem
    Private ReadOnly _heatmapMenuItem As ToolStripMenuItem
    Private ReadOnly _overlaysMenuItem As ToolStripMenuItem
    Private ReadOnly _latLonGridMenuItem As ToolStripMenuItem
    Private ReadOnly _locatorMenuItem As ToolStripMenuItem
    Private ReadOnly _worldClocksMenuItem As ToolStripMenuItem
    Private ReadOnly _sunMoonMenuItem As ToolStripMenuItem
    Private ReadOnly _antennaBeamMenuItem As ToolStripMenuItem
    Private ReadOnly _auroraMenuItem As ToolStripMenuItem
    Private ReadOnly _weatherMenuItem As ToolStripMenuItem
    Private ReadOnly _countriesMenuItem As ToolStripMenuItem
    Private ReadOnly _timezonesMenuItem As ToolStripMenuItem
    Private ReadOnly _citiesMenuItem As ToolStripMenuItem
    Private ReadOnly _cqZonesMenuItem As ToolStripMenuItem
    Private ReadOnly _ituZonesMenuItem As ToolStripMenuItem
    Private ReadOnly _issMenuItem As ToolStripMenuItem
    Private ReadOnly _hideSpotPathMenuItem As ToolStripMenuItem
    Private ReadOnly _hideSpotsMenuItem As ToolStripMenuItem
    Private ReadOnly _showSpotterCallMenuItem As ToolStripMenuItem
    Private ReadOnly _autorotateSpeedLabel As ToolStripLabel
    Private ReadOnly _autorotateSpeedNumeric As NumericUpDown
    Private ReadOnly _autorotateSpeedHost As ToolStripControlHost
    Private ReadOnly _spotLimitLabel As ToolStripLabel
    Private ReadOnly _spotLimitNumeric As NumericUpDown
    Private ReadOnly _spotLimitHost As ToolStripControlHost
    Private ReadOnly _spotStatsLabel As Label
    Private _isBrowserInitialized As Boolean
    Private _isPageReady As Boolean
    Private _tempFolderPath As String
    ''' <summary>
    ''' Set at the start of FormClosing and checked by every refresh entry point, so callbacks that
    ''' arrive while the form is shutting down return early.
    ''' </summary>
    Private _isClosing As Boolean
    ''' <summary>
    ''' Compared case-insensitively against the keys in Globals.MapStyles and against
    ''' GlobeLocalTileStyleKey; it decides which menu entry is checked and which bitmap
    ''' GetCurrentMapStyleBitmap returns.
    ''' </summary>
    Private _currentMapStyleKey As String
    Private _isAutorotateEnabled As Boolean
    Private _useEarthAxis As Boolean
    Private _isGreylineEnabled As Boolean
    Private _isHeatmapEnabled As Boolean
    Private _isLatLonGridEnabled As Boolean
    Private _isLocatorEnabled As Boolean
    Private _isWorldClocksEnabled As Boolean
    Private _isSunMoonEnabled As Boolean
    Private _isAntennaBeamEnabled As Boolean
    Private _isAuroraEnabled As Boolean
    Private _isWeatherEnabled As Boolean
    Private _isCountriesEnabled As Boolean
    Private _isTimezonesEnabled As Boolean
    Private _isCitiesEnabled As Boolean
    Private _isCqZonesEnabled As Boolean
    Private _isItuZonesEnabled As Boolean
    Private _isIssEnabled As Boolean
    Private _isSpotPathHidden As Boolean
    Private _isSpotsHidden As Boolean
    Private _isSpotterCallEnabled As Boolean
    ''' <summary>
    ''' UpdateAutorotateSpeedUi keeps this value within 0.1..9999 at one decimal place.
    ''' </summary>
    Private _autorotateSpeed As Decimal
    Private _spotLimit As Int32
    ''' <summary>
    ''' True only while UpdateAutorotateSpeedUi is writing to the numeric control, so a change that
    ''' write raises can be told apart from a user edit.
    ''' </summary>
    Private _isUpdatingAutorotateSpeedUi As Boolean
    Private _isUpdatingSpotLimitUi As Boolean
    ''' <summary>
    ''' Together with _isRefreshPending this coalesces refreshes: QueueRefreshSpotData always sets
    ''' the pending flag but starts RunQueuedRefreshAsync only when this flag is false.
    ''' </summary>
    Private _isRefreshInProgress As Boolean
    Private _isRefreshPending As Boolean
    Private _isIssLiveRefreshInProgress As Boolean
    Private _navigationGeneration As Integer
    Private _activeBandFilters As List(Of String)
    Private _activeModeFilters As List(Of String)
    Private _lastPayloadSpotCount As Integer
    Private _lastJsRenderedSpotCount As Integer
    Private _lastJsFrontVisibleSpotCount As Integer
    Private _lastJsFrontVisibleUniquePositionCount As Integer
    ''' <summary>
    ''' Used when spot-limit text cannot be parsed; parsed values are clamped to
    ''' MinGlobeSpotLimit..MaxGlobeSpotLimit, so 0 becomes 1 and 500 becomes 300.
    ''' </summary>
    Private Const DefaultGlobeSpotLimit As Integer = 50
    Private Const MinGlobeSpotLimit As Integer = 1
    Private Const MaxGlobeSpotLimit As Integer = 300
    ''' <summary>
    ''' Fallback speed for text that parses in neither the invariant nor the current culture.
    ''' </summary>
    Private Shared ReadOnly DefaultAutorotateSpeed As Decimal = 1.0D
    Private Shared ReadOnly MinAutorotateSpeed As Decimal = 0.1D
    Private Shared ReadOnly MaxAutorotateSpeed As Decimal = 9999.0D
    Private Shared ReadOnly DefaultRefreshInterval As TimeSpan = TimeSpan.FromSeconds(5)
    Private Shared ReadOnly AuroraRefreshInterval As TimeSpan = TimeSpan.FromSeconds(60)
    ''' <summary>
    ''' This key is not in Globals.MapStyles; the menu, the existence check and the bitmap loader
    ''' each handle it separately and offer it only while the tile folder is on disk.
    ''' </summary>
    Private Const GlobeLocalTileStyleKey As String = "globe_local_nasa_blue_marble_4326"
    Private Const GlobeLocalTileStyleName As String = "NASA Blue Marble HighRes"
    ''' <summary>
    ''' Caps the width of the stitched texture and also forms part of the cache file name, so
    ''' changing it makes a new cache file rather than reusing one built at another width.
    ''' </summary>
    Private Const MaxLocalTileTextureWidth As Integer = 8192
    Private Shared ReadOnly GlobeLegendBands As String() = {
        "160 M", "80 M", "60 M", "40 M", "30 M", "20 M", "17 M", "15 M", "12 M", "10 M", "6 M"
    }
    Private Shared ReadOnly GlobeLegendModes As String() = {"PHONE", "CW", "DIGI"}
    ''' <summary>
    ''' Resolved against the executable's folder; it must contain manifest.json and one subfolder
    ''' per zoom level.
    ''' </summary>
    Private Shared ReadOnly GlobeLocalTileProviderPath As String =
        IO.Path.Combine(Application.StartupPath, "globe_tiles", "nasa_blue_marble_4326")

    '--------------------------------------------------------------------------------------------------
    ' Populate map menu in order of MapStyles definition file
    '--------------------------------------------------------------------------------------------------
    Private Sub PopulateMapMenu()
        ' Clearing first lets this method be called again to rebuild the menu, for example after
        ' the current style changes, instead of appending duplicates.
        _mapsMenuItem.DropDownItems.Clear()
        _mapsMenuItem.BackColor = MenuStripTheme.MenuBackColor

        ' Items follow the order of Globals.MapStyles; each carries its style key in Tag for
        ' MapStyleMenuItem_Click, and the item whose key matches the current key is both checked
        ' and given the active colour.
        For Each mapStyle In Globals.MapStyles
            Dim menuItem As New ToolStripMenuItem(mapStyle.DisplayName) With {
                .Tag = mapStyle.Key,
                .Checked = String.Equals(mapStyle.Key, _currentMapStyleKey, StringComparison.OrdinalIgnoreCase),
                .BackColor = If(String.Equals(mapStyle.Key, _currentMapStyleKey, StringComparison.OrdinalIgnoreCase), MenuStripTheme.MenuActiveColor, MenuStripTheme.MenuBackColor),
                .ForeColor = MenuStripTheme.MenuTextColor
            }
            AddHandler menuItem.Click, AddressOf MapStyleMenuItem_Click
            _mapsMenuItem.DropDownItems.Add(menuItem)
        Next

        ' The local tile entry is added after a separator, so it is always last, and only when
        ' GlobeLocalTileStyleAvailable finds both the folder and its manifest.
        If GlobeLocalTileStyleAvailable() Then
            Dim localTileMenuItem As New ToolStripMenuItem(GlobeLocalTileStyleName) With {
                .Tag = GlobeLocalTileStyleKey,
                .Checked = String.Equals(GlobeLocalTileStyleKey, _currentMapStyleKey, StringComparison.OrdinalIgnoreCase),
                .BackColor = If(String.Equals(GlobeLocalTileStyleKey, _currentMapStyleKey, StringComparison.OrdinalIgnoreCase), MenuStripTheme.MenuActiveColor, MenuStripTheme.MenuBackColor),
                .ForeColor = MenuStripTheme.MenuTextColor
            }
            AddHandler localTileMenuItem.Click, AddressOf MapStyleMenuItem_Click
            _mapsMenuItem.DropDownItems.Add(New ToolStripSeparator())
            _mapsMenuItem.DropDownItems.Add(localTileMenuItem)
        End If

    End Sub

    ''' <summary>
    ''' Shared by all the Update*MenuVisual methods so that highlight colours stay consistent; a
    ''' Nothing item is ignored.
    ''' </summary>
    Private Sub SetMenuItemVisual(item As ToolStripMenuItem, isActive As Boolean)
        If item Is Nothing Then
            Return
        End If
        item.BackColor = If(isActive, MenuStripTheme.MenuActiveColor, MenuStripTheme.MenuBackColor)
        item.ForeColor = MenuStripTheme.MenuTextColor
    End Sub

    ''' <summary>
    ''' Each Update*MenuVisual method copies its flag to the item's Checked state and colour; those
    ''' under a group header then recompute that header.
    ''' </summary>
    Private Sub UpdateAutorotateMenuVisual()
        _autorotateMenuItem.Checked = _isAutorotateEnabled
        SetMenuItemVisual(_autorotateMenuItem, _isAutorotateEnabled)
        UpdateBehaviourMenuVisual()
    End Sub

    Private Sub UpdateUseEarthAxisMenuVisual()
        _useEarthAxisMenuItem.Checked = _useEarthAxis
        SetMenuItemVisual(_useEarthAxisMenuItem, _useEarthAxis)
        UpdateBehaviourMenuVisual()
    End Sub

    Private Sub UpdateBehaviourMenuVisual()
        ' The Behaviour header is highlighted when autorotate or the Earth-axis option is on.
        Dim isActive As Boolean = _isAutorotateEnabled OrElse _useEarthAxis
        SetMenuItemVisual(_behaviourMenuItem, isActive)
    End Sub

    ''' <summary>
    ''' Greyline and heatmap also recompute the Overlays header, but that header's test does not
    ''' include these two flags.
    ''' </summary>
    Private Sub UpdateGreylineMenuVisual()
        _greylineMenuItem.Checked = _isGreylineEnabled
        SetMenuItemVisual(_greylineMenuItem, _isGreylineEnabled)
        UpdateOverlaysMenuVisual()
    End Sub

    Private Sub UpdateHeatmapMenuVisual()
        _heatmapMenuItem.Checked = _isHeatmapEnabled
        SetMenuItemVisual(_heatmapMenuItem, _isHeatmapEnabled)
        UpdateOverlaysMenuVisual()
    End Sub

    ''' <summary>
    ''' Unlike the greyline and heatmap updates, this one and the overlay updates below leave the
    ''' Overlays header as it is; the header changes only when UpdateOverlaysMenuVisual runs.
    ''' </summary>
    Private Sub UpdateLatLonGridMenuVisual()
        _latLonGridMenuItem.Checked = _isLatLonGridEnabled
        SetMenuItemVisual(_latLonGridMenuItem, _isLatLonGridEnabled)
    End Sub

    Private Sub UpdateLocatorMenuVisual()
        _locatorMenuItem.Checked = _isLocatorEnabled
        SetMenuItemVisual(_locatorMenuItem, _isLocatorEnabled)
    End Sub


    Private Sub UpdateWorldClocksMenuVisual()
        _worldClocksMenuItem.Checked = _isWorldClocksEnabled
        SetMenuItemVisual(_worldClocksMenuItem, _isWorldClocksEnabled)
    End Sub

    Private Sub UpdateSunMoonMenuVisual()
        _sunMoonMenuItem.Checked = _isSunMoonEnabled
        SetMenuItemVisual(_sunMoonMenuItem, _isSunMoonEnabled)
    End Sub

    Private Sub UpdateAntennaBeamMenuVisual()
        _antennaBeamMenuItem.Checked = _isAntennaBeamEnabled
        SetMenuItemVisual(_antennaBeamMenuItem, _isAntennaBeamEnabled)
    End Sub

    Private Sub UpdateAuroraMenuVisual()
        _auroraMenuItem.Checked = _isAuroraEnabled
        SetMenuItemVisual(_auroraMenuItem, _isAuroraEnabled)
    End Sub

    Private Sub UpdateWeatherMenuVisual()
        _weatherMenuItem.Checked = _isWeatherEnabled
        SetMenuItemVisual(_weatherMenuItem, _isWeatherEnabled)
    End Sub

    Private Sub UpdateCountriesMenuVisual()
        _countriesMenuItem.Checked = _isCountriesEnabled
        SetMenuItemVisual(_countriesMenuItem, _isCountriesEnabled)
    End Sub

    Private Sub UpdateTimezonesMenuVisual()
        _timezonesMenuItem.Checked = _isTimezonesEnabled
        SetMenuItemVisual(_timezonesMenuItem, _isTimezonesEnabled)
    End Sub

    Private Sub UpdateCitiesMenuVisual()
        _citiesMenuItem.Checked = _isCitiesEnabled
        SetMenuItemVisual(_citiesMenuItem, _isCitiesEnabled)
    End Sub

    Private Sub UpdateCqZonesMenuVisual()
        _cqZonesMenuItem.Checked = _isCqZonesEnabled
        SetMenuItemVisual(_cqZonesMenuItem, _isCqZonesEnabled)
    End Sub

    Private Sub UpdateItuZonesMenuVisual()
        _ituZonesMenuItem.Checked = _isItuZonesEnabled
        SetMenuItemVisual(_ituZonesMenuItem, _isItuZonesEnabled)
    End Sub

    Private Sub UpdateOverlaysMenuVisual()
        ' The header is lit when at least one of these twelve overlay flags is on.
        Dim isActive As Boolean =
            _isLatLonGridEnabled OrElse _isLocatorEnabled OrElse _isWorldClocksEnabled OrElse
            _isSunMoonEnabled OrElse _isAntennaBeamEnabled OrElse _isAuroraEnabled OrElse
            _isWeatherEnabled OrElse _isCountriesEnabled OrElse _isTimezonesEnabled OrElse
            _isCitiesEnabled OrElse _isCqZonesEnabled OrElse _isItuZonesEnabled
        SetMenuItemVisual(_overlaysMenuItem, isActive)
    End Sub

    Private Sub UpdateDisplayMenuVisual()
        ' The Display header is lit when the ISS, hide-path, hide-spots or spotter-call option is
        ' on.
        Dim isActive As Boolean = _isIssEnabled OrElse _isSpotPathHidden OrElse _isSpotsHidden OrElse _isSpotterCallEnabled
        SetMenuItemVisual(_displayMenuItem, isActive)
    End Sub

    Private Sub UpdateIssMenuVisual()
        _issMenuItem.Checked = _isIssEnabled
        SetMenuItemVisual(_issMenuItem, _isIssEnabled)
        UpdateDisplayMenuVisual()
    End Sub

    Private Sub UpdateHideSpotPathMenuVisual()
        _hideSpotPathMenuItem.Checked = _isSpotPathHidden
        SetMenuItemVisual(_hideSpotPathMenuItem, _isSpotPathHidden)
        UpdateDisplayMenuVisual()
    End Sub

    Private Sub UpdateHideSpotsMenuVisual()
        _hideSpotsMenuItem.Checked = _isSpotsHidden
        SetMenuItemVisual(_hideSpotsMenuItem, _isSpotsHidden)
        UpdateDisplayMenuVisual()
    End Sub

    Private Sub UpdateShowSpotterCallMenuVisual()
        _showSpotterCallMenuItem.Checked = _isSpotterCallEnabled
        SetMenuItemVisual(_showSpotterCallMenuItem, _isSpotterCallEnabled)
        UpdateDisplayMenuVisual()
    End Sub

    Private Sub UpdateAutorotateSpeedUi()
        ' The flag is cleared in Finally so that it cannot stay set if assigning Value throws, for
        ' example when the value lies outside the control's Minimum..Maximum.
        _isUpdatingAutorotateSpeedUi = True
        Try
            ' The stored field is corrected as well as the control, so a stored 12345 becomes 9999
            ' in both places.
            Dim clampedValue As Decimal = ClampAutorotateSpeed(_autorotateSpeed)
            If _autorotateSpeed <> clampedValue Then
                _autorotateSpeed = clampedValue
            End If

            ' Writing only when the value differs avoids raising ValueChanged for no change.
            If _autorotateSpeedNumeric.Value <> clampedValue Then
                _autorotateSpeedNumeric.Value = clampedValue
            End If
        Finally
            _isUpdatingAutorotateSpeedUi = False
        End Try
    End Sub

    Private Shared Function ClampAutorotateSpeed(rawValue As String) As Decimal
        Dim parsedValue As Decimal
        ' Invariant culture is tried first, then the current one. Float does not allow group
        ' separators, so "1,5" fails the invariant parse and, under a culture that uses a comma as
        ' its decimal mark, becomes 1.5; "abc" fails both and gives 1.0.
        If Not Decimal.TryParse(rawValue, NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) AndAlso
           Not Decimal.TryParse(rawValue, NumberStyles.Float, CultureInfo.CurrentCulture, parsedValue) Then
            parsedValue = DefaultAutorotateSpeed
        End If

        Return ClampAutorotateSpeed(parsedValue)
    End Function

    ''' <summary>
    ''' Clamps to 0.1..9999 and rounds to one decimal, with midpoints going away from zero: 1.25
    ''' becomes 1.3 and 1.24 becomes 1.2. The bounds come from Min/MaxAutorotateSpeed.
    ''' </summary>
    Private Shared Function ClampAutorotateSpeed(value As Decimal) As Decimal
        If value < MinAutorotateSpeed Then
            Return MinAutorotateSpeed
        End If

        If value > MaxAutorotateSpeed Then
            Return MaxAutorotateSpeed
        End If

        Return Decimal.Round(value, 1, MidpointRounding.AwayFromZero)
    End Function

    Private Sub UpdateSpotLimitUi()
        ' Same guard pattern as UpdateAutorotateSpeedUi: clamp the field, write the control only
        ' on change, and always clear the flag.
        _isUpdatingSpotLimitUi = True
        Try
            Dim clampedValue As Integer = ClampSpotLimit(_spotLimit)
            If _spotLimit <> clampedValue Then
                _spotLimit = clampedValue
            End If

            If _spotLimitNumeric.Value <> clampedValue Then
                _spotLimitNumeric.Value = clampedValue
            End If
        Finally
            _isUpdatingSpotLimitUi = False
        End Try
    End Sub

    Private Shared Function ClampSpotLimit(rawValue As String) As Integer
        Dim parsedValue As Integer
        ' NumberStyles.Integer allows surrounding spaces and a sign but no decimal point, so " 400
        ' " gives 300 after clamping, "-3" gives 1, and "12.5" fails both parses and gives 50.
        If Not Integer.TryParse(rawValue, NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) AndAlso
           Not Integer.TryParse(rawValue, NumberStyles.Integer, CultureInfo.CurrentCulture, parsedValue) Then
            parsedValue = DefaultGlobeSpotLimit
        End If

        Return ClampSpotLimit(parsedValue)
    End Function

    ''' <summary>
    ''' Integers need no rounding, so only the two bounds are applied.
    ''' </summary>
    Private Shared Function ClampSpotLimit(value As Integer) As Integer
        If value < MinGlobeSpotLimit Then
            Return MinGlobeSpotLimit
        End If

        If value > MaxGlobeSpotLimit Then
            Return MaxGlobeSpotLimit
        End If

        Return value
    End Function

    '--------------------------------------------------------------------------------------------------
    ' Form load event: apply dark title bar and restore window position
    '--------------------------------------------------------------------------------------------------
    Private Sub GlobeMapForm_Load(sender As Object, e As EventArgs)
        ' The dark title bar is applied through the window handle, which exists once Load runs;
        ' the position is restored only when the owner form is still alive.
        DarkModeHelper.UseImmersiveDarkMode(Handle, True)
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.RestorePosition(Me, Application.ProductName)
        End If
    End Sub

    Private Sub GlobeMapForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' _isClosing is set before anything else so that ISS events and queued refreshes arriving
        ' during shutdown return early.
        _isClosing = True
        _refreshTimer.Stop()
        If Form1.ISSManager IsNot Nothing Then
            ' Removing the handler stops the ISS manager from calling into this form after it
            ' closes.
            RemoveHandler Form1.ISSManager.ISSPositionUpdated, AddressOf OnIssPositionUpdated
        End If
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SavePosition(Me, Application.ProductName)
        End If
    End Sub

    Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs)
        ' QueueRefreshSpotData repeats this check, so the check here only saves a call when a
        ' refresh should not run.
        If ShouldRunPeriodicRefresh() Then
            QueueRefreshSpotData()
        End If
    End Sub

    Private Sub OnIssPositionUpdated()
        ' The event may be raised on a worker thread after the form has begun closing or has lost
        ' its handle, so these states are checked before anything touches the form.
        If _isClosing OrElse IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then
            Return
        End If

        ' Off the UI thread, the method posts itself back through BeginInvoke, where the checks
        ' above run again on the UI thread. If the handle goes away between the check and the
        ' call, BeginInvoke throws InvalidOperationException, which is logged at trace level and
        ' otherwise ignored.
        If InvokeRequired Then
            Try
                BeginInvoke(New MethodInvoker(AddressOf OnIssPositionUpdated))
            Catch ex As InvalidOperationException
                Logger.WriteDebug("GlobeMap: ISS live refresh skipped: " & ex.Message, LogLevel.Trace)
            End Try
            Return
        End If

        RefreshIssLivePositionAsync()
    End Sub

    ''' <summary>
    ''' Callable from any thread. It always posts through BeginInvoke, even on the UI thread, so the
    ''' refresh starts later from the message loop and not inside the caller's stack.
    ''' </summary>
    Public Sub RefreshSpotData()
        If _isClosing OrElse IsDisposed OrElse Disposing OrElse Not IsHandleCreated Then
            Return
        End If

        Try
            BeginInvoke(New Action(AddressOf QueueRefreshSpotData))
        Catch ex As InvalidOperationException
            Logger.WriteDebug("GlobeMap: RefreshSpotData BeginInvoke skipped: " & ex.Message, LogLevel.Trace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, so the two refresh flags need no locking. Five calls made while a
    ''' refresh is running leave one pending flag set and start no second run.
    ''' </summary>
    Private Sub QueueRefreshSpotData()
        If _isClosing OrElse IsDisposed OrElse Disposing Then
            Return
        End If

        If Not ShouldRunPeriodicRefresh() Then
            Return
        End If

        ' The pending flag is set before the in-progress test, so a request made during a run is
        ' recorded rather than dropped.
        _isRefreshPending = True

        If _isRefreshInProgress Then
            Return
        End If

        RunQueuedRefreshAsync()
    End Sub

    ''' <summary>
    ''' Tries three sources in order: the local tile texture when that key is current and its folder
    ''' still exists, then the matching embedded style's image, then the map_nasamarble resource.
    ''' Each path returns a new Bitmap that the caller can dispose without affecting the shared
    ''' style images. Errors from reading the tile manifest are not caught here.
    ''' </summary>
    Private Function GetCurrentMapStyleBitmap() As Bitmap
        If String.Equals(_currentMapStyleKey, GlobeLocalTileStyleKey, StringComparison.OrdinalIgnoreCase) AndAlso
           GlobeLocalTileStyleAvailable() Then
            Logger.WriteDebug("GlobeMap: using local tile style key=" & GlobeLocalTileStyleKey &
                       " providerPath=" & GlobeLocalTileProviderPath, LogLevel.DebugLevel)
            Return LoadGlobeLocalTileTextureBitmap()
        End If

        Dim style As MapStyleDef = Globals.MapStyles.FirstOrDefault(
            Function(s) String.Equals(s.Key, _currentMapStyleKey, StringComparison.OrdinalIgnoreCase))

        If style IsNot Nothing AndAlso style.DefaultImage IsNot Nothing Then
            Logger.WriteDebug("GlobeMap: using embedded style key=" & style.Key & " imageSize=" & style.DefaultImage.Width.ToString(CultureInfo.InvariantCulture) & "x" & style.DefaultImage.Height.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
            Return New Bitmap(style.DefaultImage)
        End If

        Logger.WriteDebug("GlobeMap: style key " & _currentMapStyleKey & " not found, falling back to map_nasamarble", LogLevel.Warn)
        Return New Bitmap(My.Resources.map_nasamarble)
    End Function

    ''' <summary>
    ''' A blank key never exists, and the local tile key exists only while its folder and manifest
    ''' are on disk.
    ''' </summary>
    Private Shared Function GlobeMapStyleExists(styleKey As String) As Boolean
        If String.IsNullOrWhiteSpace(styleKey) Then
            Return False
        End If

        If String.Equals(styleKey, GlobeLocalTileStyleKey, StringComparison.OrdinalIgnoreCase) Then
            Return GlobeLocalTileStyleAvailable()
        End If

        Return Globals.MapStyles.Any(
            Function(style) String.Equals(style.Key, styleKey, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Both the folder and manifest.json must exist; the tiles themselves are checked only when the
    ''' texture is loaded.
    ''' </summary>
    Private Shared Function GlobeLocalTileStyleAvailable() As Boolean
        Return IO.Directory.Exists(GlobeLocalTileProviderPath) AndAlso
               IO.File.Exists(IO.Path.Combine(GlobeLocalTileProviderPath, "manifest.json"))
    End Function

    ''' <summary>
    ''' The cache name records the max zoom, the tile matrix and the width cap. With maxZoom 3 and a
    ''' 16x8 matrix, it gives stitched_level3_16x8_w8192.jpg in the provider folder. A missing
    ''' matrixWidth or matrixHeight throws InvalidOperationException when .Value is read.
    ''' </summary>
    Private Shared Function GetLocalTileTextureCachePath() As String
        Dim manifest As JObject = JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(GlobeLocalTileProviderPath, "manifest.json"), System.Text.Encoding.UTF8))
        Dim maxZoom As Integer? = manifest.Value(Of Integer?)("maxZoom")
        If Not maxZoom.HasValue Then
            Throw New InvalidOperationException("Globe local tile manifest does not contain maxZoom.")
        End If

        Dim zoomInfo As JToken = manifest.SelectToken("tilesPerZoom." & maxZoom.Value.ToString(CultureInfo.InvariantCulture))
        If zoomInfo Is Nothing Then
            Throw New InvalidOperationException("Globe local tile manifest does not contain zoom metadata.")
        End If

        Dim matrixWidth As Integer = zoomInfo.Value(Of Integer?)("matrixWidth").Value
        Dim matrixHeight As Integer = zoomInfo.Value(Of Integer?)("matrixHeight").Value
        Return IO.Path.Combine(GlobeLocalTileProviderPath,
                               "stitched_level" & maxZoom.Value.ToString(CultureInfo.InvariantCulture) & "_" &
                               matrixWidth.ToString(CultureInfo.InvariantCulture) & "x" & matrixHeight.ToString(CultureInfo.InvariantCulture) &
                               "_w" & MaxLocalTileTextureWidth.ToString(CultureInfo.InvariantCulture) & ".jpg")
    End Function

    Private Shared Function LoadGlobeLocalTileTextureBitmap() As Bitmap
        ' The manifest is read again here, apart from GetLocalTileTextureCachePath, and supplies
        ' the zoom level and the tile counts per column and row.
        Dim manifest As JObject = JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(GlobeLocalTileProviderPath, "manifest.json"), System.Text.Encoding.UTF8))
        Dim maxZoom As Integer? = manifest.Value(Of Integer?)("maxZoom")
        If Not maxZoom.HasValue Then
            Throw New InvalidOperationException("Globe local tile manifest does not contain maxZoom.")
        End If

        Dim zoomInfo As JToken = manifest.SelectToken("tilesPerZoom." & maxZoom.Value.ToString(CultureInfo.InvariantCulture))
        If zoomInfo Is Nothing Then
            Throw New InvalidOperationException("Globe local tile manifest does not contain zoom metadata.")
        End If

        Dim matrixWidth As Integer = zoomInfo.Value(Of Integer?)("matrixWidth").Value
        Dim matrixHeight As Integer = zoomInfo.Value(Of Integer?)("matrixHeight").Value
        Dim levelRoot As String = IO.Path.Combine(GlobeLocalTileProviderPath, maxZoom.Value.ToString(CultureInfo.InvariantCulture))
        ' Any file under the level folder is taken as a sample tile. Its extension is used for
        ' every tile path and its size is used for the full texture size, so all tiles are assumed
        ' to share both.
        Dim firstTilePath As String = IO.Directory.EnumerateFiles(levelRoot, "*.*", IO.SearchOption.AllDirectories).FirstOrDefault()
        If String.IsNullOrWhiteSpace(firstTilePath) Then
            Throw New IO.FileNotFoundException("No local globe tiles were found.", levelRoot)
        End If

        ' The cache is consulted only after tiles are found, so a leftover stitched file is not
        ' used once the tile folder is emptied.
        Dim cachedTexturePath As String = GetLocalTileTextureCachePath()
        If IO.File.Exists(cachedTexturePath) Then
            Logger.WriteDebug("GlobeMap: using stitched local tile cache " & cachedTexturePath, LogLevel.DebugLevel)
            Return LoadBitmapFromFile(cachedTexturePath)
        End If

        Using firstTile As Bitmap = LoadBitmapFromFile(firstTilePath)
            ' Example: 32x16 tiles of 512 px give 16384x8192; the scale is min(1, 8192/16384) =
            ' 0.5, so the texture is 8192x4096. A 16x8 matrix of 512 px tiles gives a scale of 1
            ' and keeps its full 8192x4096 size.
            Dim fullTextureWidth As Integer = matrixWidth * firstTile.Width
            Dim fullTextureHeight As Integer = matrixHeight * firstTile.Height
            Dim textureScale As Double = Math.Min(1.0, MaxLocalTileTextureWidth / fullTextureWidth)
            Dim textureWidth As Integer = Math.Max(1, CInt(fullTextureWidth * textureScale))
            Dim textureHeight As Integer = Math.Max(1, CInt(fullTextureHeight * textureScale))
            ' The texture is 24-bit with no alpha and is cleared to black, so tiles missing from
            ' disk show as black areas.
            Dim texture As New Bitmap(textureWidth, textureHeight, Drawing.Imaging.PixelFormat.Format24bppRgb)
            ' On any failure the partly built texture is disposed and the exception is rethrown;
            ' on success it goes to the caller.
            Try
            texture.SetResolution(firstTile.HorizontalResolution, firstTile.VerticalResolution)
            Using textureGraphics As Graphics = Graphics.FromImage(texture)
                textureGraphics.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                textureGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                textureGraphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                textureGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                textureGraphics.Clear(Color.Black)

                For tileRow As Integer = 0 To matrixHeight - 1
                    ' Each edge comes from the same formula as its neighbour's, so adjacent tiles
                    ' share an edge with no gap. With a width of 8192 and 32 columns, column 5
                    ' spans 1280 to 1536.
                    Dim destTop As Integer = CInt(tileRow * textureHeight / matrixHeight)
                    Dim destBottom As Integer = CInt((tileRow + 1) * textureHeight / matrixHeight)
                    For tileCol As Integer = 0 To matrixWidth - 1
                        Dim destLeft As Integer = CInt(tileCol * textureWidth / matrixWidth)
                        Dim destRight As Integer = CInt((tileCol + 1) * textureWidth / matrixWidth)
                        ' Tiles are expected at level folder, column folder, then row plus the
                        ' sample extension, such as 3\5\2.jpg.
                        Dim tilePath As String = IO.Path.Combine(levelRoot,
                            tileCol.ToString(CultureInfo.InvariantCulture),
                            tileRow.ToString(CultureInfo.InvariantCulture) & IO.Path.GetExtension(firstTilePath))
                        ' A missing tile is skipped rather than treated as an error.
                        If Not IO.File.Exists(tilePath) Then
                            Continue For
                        End If

                        Using tileBitmap As Bitmap = LoadBitmapFromFile(tilePath)
                            ' Each tile is scaled into its slot, and the slot size is kept at
                            ' least 1 px so that rounding cannot give a zero-sized rectangle.
                            textureGraphics.DrawImage(tileBitmap,
                                               New Rectangle(destLeft, destTop,
                                                             Math.Max(1, destRight - destLeft),
                                                             Math.Max(1, destBottom - destTop)))
                        End Using
                    Next
                Next
            End Using
            ' The stitched texture is written as a JPEG when the folder allows it, then returned
            ' either way. The caller owns the returned bitmap and must dispose it.
            Try
                texture.Save(cachedTexturePath, Drawing.Imaging.ImageFormat.Jpeg)
            Catch ex As Exception
                Logger.WriteDebug("GlobeMap: stitched local tile cache not saved: " & ex.Message, LogLevel.Warn)
            End Try
            Logger.WriteDebug("GlobeMap: built local tile texture " &
                       textureWidth.ToString(CultureInfo.InvariantCulture) & "x" &
                       textureHeight.ToString(CultureInfo.InvariantCulture) &
                       " from " & GlobeLocalTileProviderPath, LogLevel.DebugLevel)
            Catch
                texture.Dispose()
                Throw
            End Try
            Return texture
        End Using
    End Function

    Private Shared Function LoadBitmapFromFile(filePath As String) As Bitmap
        ' FileShare.ReadWrite allows opening a file that another process holds open for writing.
        ' The image is copied into a new Bitmap because an image from Image.FromStream needs its
        ' stream kept open, and this stream closes on return.
        Using stream As New IO.FileStream(filePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Using img As Image = Image.FromStream(stream)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    Private Shared Function LoadBitmapFromEmbeddedResource(resourceName As String) As Bitmap
        ' Returns Nothing when no resource has the given name; otherwise it returns an independent
        ' copy, as LoadBitmapFromFile does.
        Using stream = GetType(GlobeMapForm).Assembly.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Return Nothing
            End If
            Using img = Drawing.Image.FromStream(stream)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Finds the bounding box of pixels whose alpha is above the threshold, default 8, and crops to
    ''' it. It reads each pixel with GetPixel, so time grows with the image area.
    ''' </summary>
    Private Shared Function TrimBitmapTransparency(source As Bitmap, Optional alphaThreshold As Integer = 8) As Bitmap
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If

        ' Starting min at the size and max at -1 means the first counted pixel sets all four
        ' bounds.
        Dim minX As Integer = source.Width
        Dim minY As Integer = source.Height
        Dim maxX As Integer = -1
        Dim maxY As Integer = -1

        For y As Integer = 0 To source.Height - 1
            For x As Integer = 0 To source.Width - 1
                If source.GetPixel(x, y).A <= alphaThreshold Then
                    Continue For
                End If

                If x < minX Then minX = x
                If y < minY Then minY = y
                If x > maxX Then maxX = x
                If y > maxY Then maxY = y
            Next
        Next

        ' With no pixel above the threshold, max stays -1 and below min, and an uncropped copy is
        ' returned.
        If maxX < minX OrElse maxY < minY Then
            Return New Bitmap(source)
        End If

        ' Bounds are inclusive, hence the +1. Opaque pixels from (10,12) to (50,40) give a 41x29
        ' rectangle at (10,12). The result is always a new 32-bit ARGB bitmap and the source is
        ' unchanged.
        Dim cropRect As New Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1)
        Return source.Clone(cropRect, Drawing.Imaging.PixelFormat.Format32bppArgb)
    End Function

End Class
