' Handles GlobeMap form events: menu and numeric changes store their setting in the INI section
' "GlobeMap" and then push the new state into the WebView2 page. The first Shown event builds the
' browser before refreshing spot data: temp asset folder, HTML document, host mapping and
' navigation. Later Shown events only refresh. In-progress flags keep refreshes from overlapping,
' and queued spot refreshes repeat while a pending flag is set. A reload rewrites the HTML and
' clears cached payload signatures so that the next refresh sends data again.
Imports System.Globalization
Imports System.IO
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json

Partial Public Class GlobeMapForm
    Inherits Form

    Private Async Sub ShowSpotterCallMenuItem_Click(sender As Object, e As EventArgs)
        _isSpotterCallEnabled = Not _isSpotterCallEnabled
        helper.INI_WriteValueToFile("GlobeMap", "ShowSpotterCall", If(_isSpotterCallEnabled, "1", "0"), Form1.inifile)
        UpdateShowSpotterCallMenuVisual()
        Await ApplySpotterCallStateAsync()
    End Sub

    Private Async Sub AutorotateSpeedNumeric_ValueChanged(sender As Object, e As EventArgs)
        ' Value changes are ignored while _isUpdatingAutorotateSpeedUi is set, and also when the
        ' clamped value equals the stored speed, so nothing is written or applied again.
        If _isUpdatingAutorotateSpeedUi Then Return

        Dim clampedSpeed As Decimal = ClampAutorotateSpeed(_autorotateSpeedNumeric.Value)
        If clampedSpeed = _autorotateSpeed Then Return

        _autorotateSpeed = clampedSpeed
        ' Invariant culture keeps the decimal point stable in the INI file, for example "1.5"
        ' rather than "1,5" under a German locale.
        helper.INI_WriteValueToFile("GlobeMap", "AutorotateSpeed", _autorotateSpeed.ToString(CultureInfo.InvariantCulture), Form1.inifile)
        UpdateAutorotateSpeedUi()
        Await ApplyAutorotateSpeedAsync()
    End Sub

    Private Async Sub SpotLimitNumeric_ValueChanged(sender As Object, e As EventArgs)
        If _isUpdatingSpotLimitUi Then Return

        Dim clampedSpotLimit As Integer = ClampSpotLimit(Convert.ToInt32(_spotLimitNumeric.Value))
        If clampedSpotLimit = _spotLimit Then Return

        _spotLimit = clampedSpotLimit
        helper.INI_WriteValueToFile("GlobeMap", "SpotLimit", _spotLimit.ToString(CultureInfo.InvariantCulture), Form1.inifile)
        UpdateSpotLimitUi()
        ' Clearing the signature makes the refresh resend markers under the new limit even if the
        ' payload signature would otherwise match.
        _lastPayloadSignature = String.Empty
        Await RefreshSpotDataInternalAsync()
    End Sub

    Private Async Sub GlobeMapForm_Shown(sender As Object, e As EventArgs)
        ' Only the first show initializes the browser. If initialization fails, the flag stays
        ' False and the next Shown event tries again.
        If _isBrowserInitialized Then
            RefreshSpotData()
            Return
        End If

        Await InitializeBrowserAsync()
        RefreshSpotData()
    End Sub

    Private Async Sub RefreshIssLivePositionAsync()
        ' The in-progress flag makes overlapping calls return at once, and the Finally block
        ' always resets it. Nothing is pushed before the page reports ready.
        If _isIssLiveRefreshInProgress OrElse Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing OrElse Form1.ISSManager Is Nothing Then Return

        _isIssLiveRefreshInProgress = True
        Try
            Dim issPosition As (Latitude As Double, Longitude As Double) = Form1.ISSManager.GetISSPosition()
            ' The position counts as valid only when ISS is enabled on this form and on the owner
            ' form, latitude is within ±90, longitude is within ±180 and neither equals 999.0. For
            ' example (51.5, -0.1) passes and (999, 999) does not.
            Dim hasValidIssPosition As Boolean = _isIssEnabled AndAlso _ownerForm.ISSEnabled AndAlso Math.Abs(issPosition.Latitude) <= 90.0 AndAlso Math.Abs(issPosition.Longitude) <= 180.0 AndAlso issPosition.Latitude <> 999.0 AndAlso issPosition.Longitude <> 999.0
            Dim issVelocity As (SpeedKmh As Integer, AltitudeKm As Double) = Form1.ISSManager.CalculateVelocityFromTle()
            Dim visibilityPoints As List(Of Object) = Nothing
            If hasValidIssPosition Then
                Const issVisibilityRadiusKm As Double = 2250
                Dim visibilityPointValues As List(Of (Latitude As Double, Longitude As Double)) = Form1.ISSManager.GetISSVisibilityPoints(issVisibilityRadiusKm, issPosition.Latitude, issPosition.Longitude, 80)
                ' The footprint is sent only with at least three points. Otherwise
                ' visibilityPoints stays Nothing and is serialized as null.
                If visibilityPointValues IsNot Nothing AndAlso visibilityPointValues.Count > 2 Then
                    visibilityPoints = visibilityPointValues.Select(Function(point) CObj(New With {.latitude = point.Latitude, .longitude = point.Longitude})).ToList()
                End If
            End If

            ' An invalid position is sent as latitude and longitude 0 with visible=false. Altitude
            ' and speed are clamped so that negative values never reach the page.
            Dim issPayloadJson As String = JsonConvert.SerializeObject(New With {.visible = hasValidIssPosition, .enabled = (_isIssEnabled AndAlso _ownerForm.ISSEnabled), .latitude = If(hasValidIssPosition, issPosition.Latitude, 0.0R), .longitude = If(hasValidIssPosition, issPosition.Longitude, 0.0R), .altitudeKm = Math.Max(0.0, issVelocity.AltitudeKm), .speedKmh = Math.Max(0, issVelocity.SpeedKmh), .visibilityPoints = visibilityPoints})
            ' The serialized JSON is inserted directly as the object-literal argument of the page
            ' function.
            Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetIssLive(" & issPayloadJson & ");")
        Catch ex As Exception
            ' Failures that happen while the form is closing or disposed are not logged.
            If Not _isClosing AndAlso Not IsDisposed Then Logger.WriteDebug("GlobeMap: ISS live refresh failed: " & ex.Message, LogLevel.Warn)
        Finally
            _isIssLiveRefreshInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' A call made while a pass is running returns at once. The running loop clears
    ''' _isRefreshPending before each pass, so a request set during a pass causes exactly one more
    ''' pass. The loop stops when the form closes.
    ''' </summary>
    Private Async Sub RunQueuedRefreshAsync()
        If _isRefreshInProgress Then Return
        _isRefreshInProgress = True

        Try
            Do
                _isRefreshPending = False
                Await RefreshSpotDataInternalAsync()
            Loop While _isRefreshPending AndAlso Not _isClosing AndAlso Not IsDisposed AndAlso Not Disposing
        Finally
            _isRefreshInProgress = False
        End Try
    End Sub

    Private Async Function InitializeBrowserAsync() As Task
        Try
            Logger.WriteDebug("GlobeMap: InitializeBrowserAsync() start", LogLevel.DebugLevel)
            ' The folder is per process, for example %TEMP%\ClusterTCIBridge\GlobeMap\1234, so
            ' parallel instances do not overwrite each other's assets.
            _tempFolderPath = Path.Combine(Path.GetTempPath(), "ClusterTCIBridge", "GlobeMap", Process.GetCurrentProcess().Id.ToString(CultureInfo.InvariantCulture))
            Directory.CreateDirectory(_tempFolderPath)
            Logger.WriteDebug("GlobeMap: temp folder = " & _tempFolderPath, LogLevel.DebugLevel)

            ' Assets and HTML are written before WebView2 starts, so the mapped folder already has
            ' content when the page loads.
            EnsureLocalWebAssets()
            Await WriteCurrentHtmlAsync()

            Await _webView.EnsureCoreWebView2Async(Nothing)
            Logger.WriteDebug("GlobeMap: WebView2 initialized", LogLevel.DebugLevel)

            ' The handlers are attached before the first navigation so that its
            ' NavigationCompleted event is not missed.
            AddHandler _webView.CoreWebView2.NavigationCompleted, AddressOf CoreWebView2_NavigationCompleted
            AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived
            _webView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
            _webView.CoreWebView2.Settings.AreDevToolsEnabled = True
            _webView.CoreWebView2.Settings.IsStatusBarEnabled = False
            ' The virtual host "globemap-assets" lets the HTML string load files from the temp
            ' folder.
            _webView.CoreWebView2.SetVirtualHostNameToFolderMapping("globemap-assets", _tempFolderPath, CoreWebView2HostResourceAccessKind.Allow)
            _navigationGeneration += 1
            _webView.NavigateToString(_currentHtmlDocument)
            Logger.WriteDebug("GlobeMap: navigating via NavigateToString() generation=" & _navigationGeneration.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
            ' This flag is set only after every step above has succeeded.
            _isBrowserInitialized = True
        Catch ex As Exception
            Logger.WriteDebug("GlobeMap: InitializeBrowserAsync() error: " & ex.ToString(), LogLevel.[Error])
            MessageBox.Show("GlobeMap konnte nicht initialisiert werden:" & Environment.NewLine & ex.Message, "GlobeMap", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    Private Async Function ReloadGlobeAsync() As Task
        If _isClosing OrElse IsDisposed OrElse Disposing Then Return
        Try
            Await WriteCurrentHtmlAsync()
            If _isBrowserInitialized AndAlso _webView.CoreWebView2 IsNot Nothing Then
                ' Clearing _isPageReady makes the ISS live refresh skip pushes until the new page
                ' is ready again.
                _isPageReady = False
                ' Signaturen der geloeschten Marker zuruecksetzen, sonst filtert
                ' RefreshSpotDataInternalAsync sie heraus und der Globus bleibt leer.
                _lastPayloadSignature = String.Empty
                ' Aurora-Cache auch zuruecksetzen, sonst ueberspringt
                ' RefreshAuroraDataAsync das erneute Script-Push nach dem Reload
                ' (identische Referenzzeit -> unveraenderte Signatur).
                _lastAuroraPayloadSignature = String.Empty
                _lastAuroraRefreshUtc = DateTime.MinValue
                ' Kompletten HTML-Dokument-Swap statt Navigate(), wie beim Start.
                _navigationGeneration += 1
                _webView.NavigateToString(_currentHtmlDocument)
                Logger.WriteDebug("GlobeMap: reloaded html for map style " & _currentMapStyleKey & " via NavigateToString() generation=" & _navigationGeneration.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
            End If
        Catch ex As Exception
            Logger.WriteDebug("GlobeMap: ReloadGlobeAsync error: " & ex.ToString(), LogLevel.[Error])
        End Try
    End Function

End Class
