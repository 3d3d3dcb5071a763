' Builds the HTML page that a WebView2 control shows as a 3D globe, and pushes live data into that
' page by running its window.globeMap* script functions. WriteCurrentHtmlAsync gathers the earth
' texture, overlay images and sun, moon and ISS images as data URIs or temp-file URLs, then stores
' the finished page in _currentHtmlDocument. The two script-sending methods return early until
' _isBrowserInitialized and _isPageReady are set and CoreWebView2 exists.
' RefreshSpotDataInternalAsync awaits its scripts one at a time in a fixed order: QO-100, sun,
' sun/moon, ISS, the spot payload, then the aurora overlay. It skips the spot update when the
' serialized payload matches _lastPayloadSignature.
Imports System
Imports System.IO
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Diagnostics
Imports System.Globalization
Imports System.Linq
Imports System.Math
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Class GlobeMapForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends _autorotateSpeed to the page. A call made before the page is ready is dropped, not
    ''' queued.
    ''' </summary>
    Private Async Function ApplyAutorotateSpeedAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' The invariant culture keeps a decimal point in the script literal, so 0.5 stays "0.5"
        ' and never becomes "0,5" under a comma-decimal culture, which would split it into two
        ' arguments.
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetAutorotateSpeed(" & _autorotateSpeed.ToString(CultureInfo.InvariantCulture) & ");")
    End Function

    ''' <summary>
    ''' Only prepares the page text in _currentHtmlDocument and does not touch the WebView. Every
    ''' image reference is resolved here, so the page needs no extra resource requests from the
    ''' form.
    ''' </summary>
    Private Async Function WriteCurrentHtmlAsync() As Task
        Dim earthTextureUrl As String
        Dim maidenheadFieldsUrl As String = String.Empty
        Dim countryOverlayUrl As String = String.Empty
        Dim timezoneOverlayUrl As String = String.Empty
        Dim cityOverlayUrl As String = String.Empty
        Dim cqZonesUrl As String = String.Empty
        Dim ituZonesUrl As String = String.Empty

        ' The local-tile style uses a cached texture file served through a temp URL. Every other
        ' style encodes the current style bitmap as a JPEG data URI.
        If String.Equals(_currentMapStyleKey, GlobeLocalTileStyleKey, StringComparison.OrdinalIgnoreCase) Then
            Dim localTileTexturePath = GlobeMapForm.GetLocalTileTextureCachePath()
            ' The loaded bitmap is disposed at once without being used; only the call itself
            ' matters before the cache path is read below.
            If Not File.Exists(localTileTexturePath) Then
                Using localTileTexture = GlobeMapForm.LoadGlobeLocalTileTextureBitmap()
                End Using
            End If

            earthTextureUrl = WriteFileToTempTextureUrl(localTileTexturePath)
        Else
            Using currentMapStyleBitmap = GetCurrentMapStyleBitmap()
                earthTextureUrl = GlobeMapForm.ConvertBitmapToDataUri(currentMapStyleBitmap, System.Drawing.Imaging.ImageFormat.Jpeg, "image/jpeg")
            End Using
        End If

        ' ISS30 is the default ISS icon and also the default model image. Both are replaced
        ' further down when the embedded real ISS image exists.
        Dim issDataUri As String
        Using issDataUriBitmap = New Bitmap(My.Resources.ISS30)
            issDataUri = GlobeMapForm.ConvertBitmapToDataUri(issDataUriBitmap, System.Drawing.Imaging.ImageFormat.Png, "image/png")
        End Using

        Dim sunDataUri As String
        ' Prefers the embedded sun image, scaled with ResizeBitmapPreservingAspect and 320, and
        ' falls back to the sun resource when that image is absent.
        Using sunEmbeddedBitmap = GlobeMapForm.LoadBitmapFromEmbeddedResource("Cluster_TCI_Bridge.sun_globe.png")
            If sunEmbeddedBitmap IsNot Nothing Then
                Using resizedSunBitmap = GlobeMapForm.ResizeBitmapPreservingAspect(sunEmbeddedBitmap, 320)
                    sunDataUri = GlobeMapForm.ConvertBitmapToDataUri(resizedSunBitmap, System.Drawing.Imaging.ImageFormat.Png, "image/png")
                End Using
            Else
                Using sunBitmap = New Bitmap(My.Resources.sun)
                    sunDataUri = GlobeMapForm.ConvertBitmapToDataUri(sunBitmap, System.Drawing.Imaging.ImageFormat.Png, "image/png")
                End Using
            End If
        End Using

        Dim moonDataUri As String
        Using moonBitmap = New Bitmap(My.Resources.moon)
            moonDataUri = GlobeMapForm.ConvertBitmapToDataUri(moonBitmap, System.Drawing.Imaging.ImageFormat.Png, "image/png")
        End Using

        ' issModelDataUri starts equal to the icon, so when iss_real.png is missing both ISS
        ' arguments to BuildHtmlDocument carry the ISS30 image.
        Dim issModelDataUri As String = issDataUri
        Using issRealEmbeddedBitmap = GlobeMapForm.LoadBitmapFromEmbeddedResource("Cluster_TCI_Bridge.iss_real.png")
            If issRealEmbeddedBitmap IsNot Nothing Then
                Logger.WriteDebug("GlobeMap: using embedded ISS real image Cluster_TCI_Bridge.iss_real.png", LogLevel.DebugLevel)
                ' The real image is trimmed, resized, and then used for both the icon and the
                ' model URI.
                Using trimmedIssBitmap = GlobeMapForm.TrimBitmapTransparency(issRealEmbeddedBitmap, 8)
                    Using resizedIssBitmap = GlobeMapForm.ResizeBitmapPreservingAspect(trimmedIssBitmap, 220)
                        issModelDataUri = GlobeMapForm.ConvertBitmapToDataUri(resizedIssBitmap, System.Drawing.Imaging.ImageFormat.Png, "image/png")
                        issDataUri = issModelDataUri
                    End Using
                End Using
            Else
                Logger.WriteDebug("GlobeMap: embedded iss_real.png not found, falling back to ISS30 resource", LogLevel.DebugLevel)
            End If
        End Using

        ' For a data URI this length includes the whole encoded image, so it shows roughly how
        ' large the texture is.
        Logger.WriteDebug("GlobeMap: prepared texture source length = " & earthTextureUrl.Length.ToString(CultureInfo.InvariantCulture) & " style=" & _currentMapStyleKey, LogLevel.DebugLevel)
        ' The Maidenhead grid is inlined as a data URI. The other overlays are written to temp
        ' files under the given names and referenced by URL.
        maidenheadFieldsUrl = GlobeMapForm.GetEmbeddedResourceDataUri("Cluster_TCI_Bridge.maidenhead_fields_globe.png", "image/png")
        countryOverlayUrl = WriteEmbeddedResourceToTempUrl("Cluster_TCI_Bridge.countries_overlay.png", "countries-globe.png")
        timezoneOverlayUrl = WriteEmbeddedResourceToTempUrl("Cluster_TCI_Bridge.timezones_overlay.png", "timezones-globe.png")
        cityOverlayUrl = WriteEmbeddedResourceToTempUrl("Cluster_TCI_Bridge.cities_overlay.png", "cities-globe.png")
        cqZonesUrl = WriteEmbeddedResourceToTempUrl("Cluster_TCI_Bridge.cqzones.png", "cqzones-globe.png")
        ituZonesUrl = WriteEmbeddedResourceToTempUrl("Cluster_TCI_Bridge.ituzones.png", "ituzones-globe.png")

        ' The arguments are positional, so their order must match BuildHtmlDocument's parameter
        ' list.
        _currentHtmlDocument = BuildHtmlDocument(earthTextureUrl, maidenheadFieldsUrl, countryOverlayUrl, timezoneOverlayUrl, cityOverlayUrl, cqZonesUrl, ituZonesUrl, issDataUri, issModelDataUri, sunDataUri, moonDataUri)
        ' Nothing else is awaited; this keeps the Task-returning signature while all the work runs
        ' synchronously.
        Await Task.CompletedTask
    End Function

    ''' <summary>
    ''' Rebuilds the globe's live state from the owner form and sends it to the page. Each step is
    ''' awaited, so the page sees the updates in the order they are sent.
    ''' </summary>
    Private Async Function RefreshSpotDataInternalAsync() As Task
        If _isClosing OrElse IsDisposed OrElse Disposing Then
            Logger.WriteDebug("GlobeMap: Refresh skipped closing/disposed", LogLevel.Trace)
            Return
        End If

        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then
            Logger.WriteDebug("GlobeMap: Refresh skipped browserReady=" & _isBrowserInitialized.ToString() & " pageReady=" & _isPageReady.ToString() & " coreNil=" & (_webView.CoreWebView2 Is Nothing).ToString(), LogLevel.Trace)
            Return
        End If

        If _ownerForm Is Nothing OrElse _ownerForm.IsDisposed Then
            Logger.WriteDebug("GlobeMap: Refresh skipped owner not available", LogLevel.Warn)
            Return
        End If

        ' QO-100 state is applied first, before any position or spot script runs.
        Await ApplyQo100Async()

        Dim homeLat = _ownerForm.homelocatorLat
        Dim homeLon = _ownerForm.homelocatorLon
        ' The home location counts only when latitude is within ±90 and longitude within ±180. For
        ' example, lat 999 gives hasHome False, so the home marker and the beam are both sent as
        ' null.
        Dim hasHome = Math.Abs(homeLat) <= 90.0 AndAlso Math.Abs(homeLon) <= 180.0 AndAlso homeLat <> 999.0 AndAlso homeLon <> 999.0
        Dim beamColors = GetCurrentBeamColors()
        ' Sun and moon positions and distances all come from one greyline UTC instant, so the
        ' bodies and the terminator match.
        Dim greylineUtc = GetCurrentGreylineUtc()
        Dim sunPosition = GetSunGeographicPosition(greylineUtc)
        Dim moonPosition = GetMoonGeographicPosition(greylineUtc)
        Dim sunDistanceKm = GetSunDistanceKm(greylineUtc)
        Dim moonDistanceKm = GetMoonDistanceKm(greylineUtc)
        Dim issHasPosition As Boolean = False
        Dim issLat As Double = 0.0
        Dim issLon As Double = 0.0
        Dim issAltitudeKm As Double = 0.0
        Dim issSpeedKmh As Integer = 0
        Dim issDistanceKm As Double? = Nothing
        Dim issAzimuthDeg As Double? = Nothing
        Dim issElevationDeg As Double? = Nothing
        Dim issVisibleFromHome As Boolean? = Nothing
        Dim issVisibilityTrackPoints As List(Of Object) = Nothing
        Dim issCourseTrackPoints As List(Of Object) = Nothing

        ' The ISS needs the local toggle, the owner's ISSEnabled and an existing ISSManager. If
        ' any is missing, the ISS fields keep their defaults and visible stays False.
        If _isIssEnabled AndAlso _ownerForm.ISSEnabled AndAlso Form1.ISSManager IsNot Nothing Then
            Dim issPosition = Form1.ISSManager.GetISSPosition()
            issHasPosition = Math.Abs(issPosition.Item1) <= 90.0 AndAlso Math.Abs(issPosition.Item2) <= 180.0 AndAlso issPosition.Item1 <> 999.0 AndAlso issPosition.Item2 <> 999.0
            If issHasPosition Then
                issLat = issPosition.Item1
                issLon = issPosition.Item2
                Dim velocity = Form1.ISSManager.CalculateVelocityFromTle()
                ' The velocity tuple carries speed in Item1 and altitude in Item2. Negative values
                ' are clamped to zero.
                issAltitudeKm = Math.Max(0.0, velocity.Item2)
                issSpeedKmh = Math.Max(0, velocity.Item1)
                Try
                    ' Only the first predicted entry is read, for distance (Item7), azimuth
                    ' (Item5), elevation (Item6) and visibility from home (Item4).
                    Dim nextEvents = Form1.ISSManager.PredictFuturePositions(2, 1.0)
                    If nextEvents IsNot Nothing AndAlso nextEvents.Count > 0 Then
                        issDistanceKm = nextEvents(0).Item7
                        issAzimuthDeg = nextEvents(0).Item5
                        issElevationDeg = nextEvents(0).Item6
                        issVisibleFromHome = nextEvents(0).Item4
                    End If

                    ' The footprint is kept only when it has more than two points, and each point
                    ' is reshaped into latitude/longitude properties so the JSON carries those
                    ' names.
                    Dim visibilityPoints = Form1.ISSManager.GetISSVisibilityPoints(2250.0, issLat, issLon, 80)
                    If visibilityPoints IsNot Nothing AndAlso visibilityPoints.Count > 2 Then
                        issVisibilityTrackPoints = visibilityPoints.Select(Function(point) CObj(New With {.latitude = point.Item1, .longitude = point.Item2})).ToList()
                    End If

                    Dim courseEvents = Form1.ISSManager.PredictFuturePositions(92, 1.0)
                    ' The course track is sent only when it has at least two points. Otherwise
                    ' coursePoints is serialized as null.
                    If courseEvents IsNot Nothing AndAlso courseEvents.Count > 1 Then
                        issCourseTrackPoints = courseEvents.Select(Function(point) CObj(New With {.latitude = point.Item1, .longitude = point.Item2})).ToList()
                    End If
                Catch ex As Exception
                    Logger.WriteDebug("GlobeMap: ISS prediction lookup failed: " & ex.Message, LogLevel.Warn)
                End Try
            End If
        End If

        ' visibleSpotCount is the table's full visible count, while visibleSpots is capped by
        ' _spotLimit. The stats label shows both numbers.
        Dim visibleSpotCount As Integer = 0
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            visibleSpotCount = _ownerForm.GetSpotTableStats().VisibleCount
        End If
        Dim visibleSpots = If(_ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed, _ownerForm.GetVisibleGlobeMapSpots(_spotLimit), New List(Of GlobeMapSpot)())
        Dim homeLocation = If(hasHome, New With {.latitude = homeLat, .longitude = homeLon}, Nothing)
        ' The beam is sent only with a valid home. Colors go out as ARGB integers, and the enabled
        ' flag lets the page hide the beam even though it is always included.
        Dim antennaBeam = If(hasHome, New With {.enabled = _isAntennaBeamEnabled, .azimuth = _ownerForm.beamAzimuth, .width = _ownerForm.beamWidth, .distanceKm = 20000.0, .steps = 220, .beamColor = beamColors.Item1.ToArgb(), .beamCenterColor = beamColors.Item2.ToArgb()}, Nothing)
        Dim payload = New With {.home = homeLocation, .beam = antennaBeam, .spots = visibleSpots}
        _lastPayloadSpotCount = visibleSpots.Count
        UpdateSpotStatsLabel(_lastPayloadSpotCount, visibleSpotCount)
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.RecordUiSubsystemActivityExternal("GLOBE", "refresh payload spots=" & payload.spots.Count.ToString(CultureInfo.InvariantCulture))
        End If
        Logger.WriteDebug("GlobeMap: Refresh payload spots=" & payload.spots.Count.ToString(CultureInfo.InvariantCulture) & " hasHome=" & hasHome.ToString(), LogLevel.DebugLevel)
        ' The sun position is sent on its own before the combined sun/moon payload. Phase markers
        ' around each script record which step is running.
        Dim sunPayloadJson = JsonConvert.SerializeObject(New With {.latitude = sunPosition.Item1, .longitude = sunPosition.Item2})
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:before-setSun")
        End If
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetSun(" & sunPayloadJson & ");")
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:after-setSun")
        End If
        Dim sunMoonPayloadJson = JsonConvert.SerializeObject(New With {.enabled = _isSunMoonEnabled, .sun = New With {.latitude = sunPosition.Item1, .longitude = sunPosition.Item2, .distanceKm = sunDistanceKm}, .moon = New With {.latitude = moonPosition.Item1, .longitude = moonPosition.Item2, .distanceKm = moonDistanceKm}})
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:before-setSunMoon")
        End If
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetSunMoon(" & sunMoonPayloadJson & ");")
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:after-setSunMoon")
        End If
        ' The ISS payload is sent on every refresh, even when disabled or without a position, so
        ' the page always receives the current enabled and visible flags.
        Dim issPayloadJson = JsonConvert.SerializeObject(New With {.visible = issHasPosition, .enabled = _isIssEnabled AndAlso _ownerForm.ISSEnabled, .latitude = issLat, .longitude = issLon, .altitudeKm = issAltitudeKm, .speedKmh = issSpeedKmh, .distanceKm = issDistanceKm, .azimuthDeg = issAzimuthDeg, .elevationDeg = issElevationDeg, .visibleFromHome = issVisibleFromHome, .visibilityPoints = issVisibilityTrackPoints, .coursePoints = issCourseTrackPoints})
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:before-setIss")
        End If
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetIss(" & issPayloadJson & ");")
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:after-setIss")
        End If

        ' Change detection covers only home, beam and spots, using an ordinal comparison of the
        ' JSON text. Sun, moon and ISS are re-sent every time. With the same spots in the same
        ' order and an unchanged home and beam, the strings match and globeMapUpdate is skipped.
        Dim payloadJson = JsonConvert.SerializeObject(payload)
        If String.Equals(payloadJson, _lastPayloadSignature, StringComparison.Ordinal) Then
            If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
                _ownerForm.RecordUiSubsystemActivityExternal("GLOBE", "refresh unchanged payload")
                _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:unchanged")
            End If
            ' The aurora overlay is refreshed even when the spot payload is unchanged.
            Await RefreshAuroraOverlayAsync()
            Return
        End If

        ' The new JSON becomes the signature that the next refresh compares against.
        _lastPayloadSignature = payloadJson
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:before-update")
        End If
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapUpdate(" & payloadJson & ");")
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:after-update")
        End If
        ' The aurora runs after the spot update on this path too, so both branches end with it.
        Await RefreshAuroraOverlayAsync()
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.RecordUiSubsystemActivityExternal("GLOBE", "refresh applied")
            _ownerForm.SetUiPhaseExternal("GlobeMap:Refresh:applied")
        End If
        Logger.WriteDebug("GlobeMap: Refresh payload applied", LogLevel.DebugLevel)
    End Function

End Class
