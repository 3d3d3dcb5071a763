' Pushes the form's map state into the page hosted in the WebView by building small JavaScript
' calls and running them through ExecuteScriptAsync. Each method first checks the same readiness
' conditions: the browser is initialized, the page is ready and CoreWebView2 exists. If any check
' fails it returns without doing anything, so a caller must call again once the page is ready. The
' QO-100 method builds a JSON payload from the satellite object and the owner form's home
' coordinates, and caches the satellite icon as a data URI in a field shared across calls. Each
' toggle method passes one boolean field to one page function.
Option Strict On

Partial Public Class GlobeMapForm
    Inherits Form

    ' ══════════════════════════════════════════════════════════════════════════
    ' QO-100 ASYNC UPDATE (WebView)
    ' ══════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Push the current QO-100 payload into the page. Safe to call
    ''' repeatedly; bails out when the WebView isn't ready yet.
    ''' </summary>
    Private Async Function ApplyQo100Async() As Task
        ' A missing qo100 object is treated like an unready page, so nothing is sent and the page
        ' keeps whatever it last showed.
        If qo100 Is Nothing OrElse
           Not _isBrowserInitialized OrElse
           Not _isPageReady OrElse
           _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        ' Any failure in icon loading, serialization or the script call is logged as a warning and
        ' swallowed, so the awaiting caller never sees an exception from this method.
        Try
            ' One-time load of the embedded satellite icon as a data URI.
            If qo100IconDataUri Is Nothing Then
                ' Runs only while the cached URI is Nothing, so if loading throws, the field stays
                ' Nothing and the next call tries again.
                Using sourceBitmap As Bitmap = LoadBitmapFromEmbeddedResource("Cluster_TCI_Bridge.qo100_satellite.png")
                    ' Both bitmaps are disposed once encoding finishes, and only the resulting
                    ' string is kept.
                    Using resized As Bitmap = ResizeBitmapPreservingAspect(sourceBitmap, 320)
                        qo100IconDataUri = ConvertBitmapToDataUri(resized, Imaging.ImageFormat.Png, "image/png")
                    End Using
                End Using
            End If

            ' Going through JObject lets the iconUrl key be added after serialization, and the
            ' payload is rebuilt on every call from the current home latitude and longitude.
            Dim payload = Newtonsoft.Json.Linq.JObject.FromObject(qo100.Payload(_ownerForm.homelocatorLat, _ownerForm.homelocatorLon))
            payload("iconUrl") = qo100IconDataUri
            Dim payloadJson As String = payload.ToString(Newtonsoft.Json.Formatting.None)
            ' Compact JSON is a valid JavaScript object literal, so it is inserted directly as the
            ' function argument with no extra quoting.
            Dim script As String = "window.globeMapSetQo100(" & payloadJson & ");"
            Await _webView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As Exception
            Logger.WriteDebug("GlobeMap: QO-100 update failed: " & ex.Message, LogLevel.Warn)
        End Try
    End Function

    ''' <summary>Toggle the day/night shading without rebuilding the page.</summary>
    Private Async Function ApplyGreylineStateAsync() As Task
        ' Unlike the QO-100 method, the toggle methods have no Try block, so an exception from the
        ' script call reaches the awaiting caller.
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        ' Writes the JavaScript literals true and false, because VB's Boolean.ToString gives
        ' "True" and "False", which the script would not read as booleans.
        Dim enableStr As String = If(_isGreylineEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetGreylineEnabled(" & enableStr & ");")
    End Function

    ''' <summary>
    ''' Follows the greyline pattern, sending _isHeatmapEnabled to the page's heatmap setter.
    ''' </summary>
    Private Async Function ApplyHeatmapStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isHeatmapEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetHeatmapEnabled(" & enableStr & ");")
    End Function

    Private Async Function ApplyLatLonGridStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isLatLonGridEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetLatLonGridEnabled(" & enableStr & ");")
    End Function

    Private Async Function ApplyLocatorStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isLocatorEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetLocatorEnabled(" & enableStr & ");")
    End Function

    ''' <summary>
    ''' Same guard and literal mapping, here for the world clocks layer.
    ''' </summary>
    Private Async Function ApplyWorldClocksStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isWorldClocksEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetWorldClocksEnabled(" & enableStr & ");")
    End Function

    Private Async Function ApplySunMoonStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isSunMoonEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetSunMoonEnabled(" & enableStr & ");")
    End Function

    Private Async Function ApplyAntennaBeamStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isAntennaBeamEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetAntennaBeamEnabled(" & enableStr & ");")
    End Function

    Private Async Function ApplyAuroraStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isAuroraEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetAuroraEnabled(" & enableStr & ");")
    End Function

    ''' <summary>
    ''' Last of the toggle setters; each one relies on the page defining the window function it
    ''' names.
    ''' </summary>
    Private Async Function ApplyWeatherStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enableStr As String = If(_isWeatherEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetWeatherEnabled(" & enableStr & ");")
    End Function

End Class
