' Pushes aurora forecast points into the globe map's WebView page through a script call, and
' handles map style menu clicks. The aurora push is skipped when the browser or page is not ready,
' when the overlay is off, before the refresh interval has passed, after a navigation during
' loading, or when the serialized payload matches the last one sent. The last payload JSON serves
' both as the change signature and as the marker that an overlay is shown. A style click saves the
' chosen key to the INI file, rebuilds the menu and reloads the globe.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Net.Http
Imports System.Threading.Tasks
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class GlobeMapForm
    Inherits Form

    Private Async Function RefreshAuroraOverlayAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then
            Logger.WriteDebug($"GlobeMap: Aurora refresh skipped browserReady={_isBrowserInitialized} pageReady={_isPageReady} coreNil={_webView.CoreWebView2 Is Nothing}", LogLevel.DebugLevel)
            Return
        End If

        If Not _isAuroraEnabled Then
            Logger.WriteDebug("GlobeMap: Aurora refresh skipped because overlay is disabled", LogLevel.DebugLevel)
            ' An empty signature means nothing is currently shown, so the clearing script runs
            ' once per disable. Resetting the signature also keeps the next enabled refresh from
            ' being treated as unchanged.
            If _lastAuroraPayloadSignature <> String.Empty Then
                _lastAuroraPayloadSignature = String.Empty
                Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetAurora({""updatedUtc"":null,""points"":[]});")
            End If
            Return
        End If

        Dim now As DateTime = DateTime.UtcNow
        ' MinValue means no push has happened yet, so the first call always proceeds. The
        ' timestamp is set only after a payload is actually pushed, so skipped or unchanged
        ' refreshes do not restart the interval.
        If _lastAuroraRefreshUtc <> DateTime.MinValue AndAlso now - _lastAuroraRefreshUtc < AuroraRefreshInterval Then
            Logger.WriteDebug("GlobeMap: Aurora refresh skipped by interval", LogLevel.Trace)
            Return
        End If

        Try
            ' The generation is captured before any await so that a page navigation during loading
            ' can be detected before pushing.
            Dim startGen As Integer = _navigationGeneration
            Logger.WriteDebug("GlobeMap: Aurora refresh start", LogLevel.DebugLevel)
            If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then _ownerForm.SetUiPhaseExternal("GlobeMap:Aurora:enter")
            Await _auroraData.EnsureLoadedAsync(5)
            Dim rawPoints As List(Of AuroraPoint) = _auroraData.GetPoints()
            Dim updatedUtc As DateTime = _auroraData.LastUpdatedUtc
            Dim observationTimeUtc As DateTime = _auroraData.ObservationTimeUtc
            Dim forecastTimeUtc As DateTime = _auroraData.ForecastTimeUtc
            ' Drops null and negative-probability points and copies the rest. Sorting by latitude
            ' and then longitude makes the same data serialize to the same JSON whatever the
            ' source order is, which the unchanged-payload comparison depends on.
            Dim filteredCandidatePoints = rawPoints.Where(Function(point) point IsNot Nothing AndAlso point.Probability >= 0) _
                                         .Select(Function(point) New AuroraPoint With {
                                             .Latitude = point.Latitude,
                                             .Longitude = point.Longitude,
                                             .Probability = point.Probability
                                         }) _
                                         .OrderBy(Function(point) point.Latitude) _
                                         .ThenBy(Function(point) point.Longitude)
            Dim points As List(Of AuroraPoint) = filteredCandidatePoints.ToList()
            ' Max throws on an empty sequence, so an empty result reports 0 instead.
            Dim pointMax As Integer = If(points.Count > 0, points.Max(Function(point) point.Probability), 0)

            Logger.WriteDebug("Aurora RAW: " & rawPoints.Count.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
            Logger.WriteDebug("Aurora FILTERED: " & points.Count.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
            Logger.WriteDebug("Aurora MAX: " & pointMax.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)

            ' Times still at MinValue are sent as JSON null. Other times use the round-trip "o"
            ' format with invariant culture, so the page receives ISO 8601 strings.
            Dim payloadJson As String = JsonConvert.SerializeObject(New With {
                .updatedUtc = If(updatedUtc = DateTime.MinValue, Nothing, updatedUtc.ToString("o", CultureInfo.InvariantCulture)),
                .observationUtc = If(observationTimeUtc = DateTime.MinValue, Nothing, observationTimeUtc.ToString("o", CultureInfo.InvariantCulture)),
                .forecastUtc = If(forecastTimeUtc = DateTime.MinValue, Nothing, forecastTimeUtc.ToString("o", CultureInfo.InvariantCulture)),
                .points = points
            })
            ' Pushing after a navigation would target a page that did not request this data.
            If startGen <> _navigationGeneration OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then
                Logger.WriteDebug("GlobeMap: Aurora refresh discarded due to navigation change startGen=" & startGen.ToString(CultureInfo.InvariantCulture) & " currentGen=" & _navigationGeneration.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
                If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then _ownerForm.SetUiPhaseExternal("GlobeMap:Aurora:discarded-navigation-change")
                Return
            End If
            If String.Equals(payloadJson, _lastAuroraPayloadSignature, StringComparison.Ordinal) Then
                Logger.WriteDebug("GlobeMap: Aurora refresh skipped unchanged payload", LogLevel.DebugLevel)
                If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then _ownerForm.SetUiPhaseExternal("GlobeMap:Aurora:unchanged")
                Return
            End If

            ' Both fields are updated before the script runs. If ExecuteScriptAsync throws, the
            ' same payload counts as unchanged on the next call.
            _lastAuroraRefreshUtc = now
            _lastAuroraPayloadSignature = payloadJson
            If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then _ownerForm.SetUiPhaseExternal("GlobeMap:Aurora:before-push")
            Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetAurora(" & payloadJson & ");")
            If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then _ownerForm.SetUiPhaseExternal("GlobeMap:Aurora:after-push")
            Logger.WriteDebug("GlobeMap: Aurora payload pushed to WebView", LogLevel.DebugLevel)
        Catch ex As Exception
            If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then _ownerForm.SetUiPhaseExternal("GlobeMap:Aurora:exception")
            Logger.WriteDebug("GlobeMap: Aurora refresh failed: " & ex.ToString(), LogLevel.Warn)
        End Try
    End Function

    ''' <summary>
    ''' The menu item's Tag holds the style key.
    ''' </summary>
    Private Async Sub MapStyleMenuItem_Click(sender As Object, e As EventArgs)
        Dim menuItem As ToolStripMenuItem = TryCast(sender, ToolStripMenuItem)
        If menuItem Is Nothing Then Return

        Dim requestedStyleKey As String = Convert.ToString(menuItem.Tag)
        ' Because the comparison ignores case, choosing the current style again does nothing and
        ' avoids a reload.
        If String.IsNullOrWhiteSpace(requestedStyleKey) OrElse String.Equals(requestedStyleKey, _currentMapStyleKey, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        _currentMapStyleKey = requestedStyleKey
        ' The choice is saved before the reload, so it persists even if the reload fails.
        helper.INI_WriteValueToFile("GlobeMap", "MapStyle", _currentMapStyleKey, Form1.inifile)
        PopulateMapMenu()
        Await ReloadGlobeAsync()
    End Sub

End Class
