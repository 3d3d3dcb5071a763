' Pushes on/off display settings from form fields into the page hosted in a WebView2 control. Each
' method handles one setting and calls a matching window.globeMap JavaScript function with a
' literal true or false. All of them share the same guard on the browser-initialized flag, the
' page-ready flag and CoreWebView2, and the same way of turning a Boolean field into script text.
' Callers set the field first and then call the method, so the page sees the new value only when
' the method gets past the guard.
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Net.Http
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class GlobeMapForm
    Inherits Form

    ' -----------------------------------------------------------------------
    ' Countries outlines state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplyCountriesStateAsync() As Task
        ' When the browser or page is not ready, the method returns without running any script and
        ' the page keeps whatever state it had. The field still holds the value, and it reaches
        ' the page only if this method runs again after both flags are set.
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        ' The explicit "true"/"false" text is needed because a VB Boolean converts to "True" or
        ' "False", which JavaScript would read as an undefined identifier. For example,
        ' _isCountriesEnabled = True yields the script window.globeMapSetCountriesEnabled(true);.
        Dim enabledStr As String = If(_isCountriesEnabled, "true", "false")
        ' The caller resumes only after the script has run in the page; the JSON result returned
        ' by ExecuteScriptAsync is not inspected.
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetCountriesEnabled(" & enabledStr & ");")
    End Function

    ' -----------------------------------------------------------------------
    ' Time zones outlines state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplyTimezonesStateAsync() As Task
        ' Same guard and Boolean-to-script conversion as the countries method; only the field read
        ' and the page function called differ.
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enabledStr As String = If(_isTimezonesEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetTimezonesEnabled(" & enabledStr & ");")
    End Function

#Region "Cities State"

    ' -----------------------------------------------------------------------
    ' Cities state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplyCitiesStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enabledStr As String = If(_isCitiesEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetCitiesEnabled(" & enabledStr & ");")
    End Function

#End Region

    ' -----------------------------------------------------------------------
    ' CQ zones state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplyCqZonesStateAsync() As Task
        ' CQ and ITU zones each go through their own field and page function, so applying one
        ' leaves the other as it was.
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enabledStr As String = If(_isCqZonesEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetCqZonesEnabled(" & enabledStr & ");")
    End Function

    ' -----------------------------------------------------------------------
    ' ITU zones state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplyItuZonesStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enabledStr As String = If(_isItuZonesEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetItuZonesEnabled(" & enabledStr & ");")
    End Function

    ' -----------------------------------------------------------------------
    ' Earth axis state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplyUseEarthAxisStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        ' _useEarthAxis = False produces window.globeMapSetUseEarthAxis(false); the guard is the
        ' same as for the overlay settings.
        Dim useStr As String = If(_useEarthAxis, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetUseEarthAxis(" & useStr & ");")
    End Function

#Region "ISS State"

    ' -----------------------------------------------------------------------
    ' ISS state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplyIssStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enabledStr As String = If(_isIssEnabled, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetIssEnabled(" & enabledStr & ");")
    End Function

    ' -----------------------------------------------------------------------
    ' Spot Path state application 
    ' -----------------------------------------------------------------------

    Private Async Function ApplySpotPathStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        ' This method and the spots method below send a hidden flag rather than an enabled one, so
        ' the sense is inverted: _isSpotPathHidden = True sends
        ' window.globeMapSetSpotPathHidden(true);.
        Dim hiddenStr As String = If(_isSpotPathHidden, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetSpotPathHidden(" & hiddenStr & ");")
    End Function

    ' -----------------------------------------------------------------------
    ' Spots visibility state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplySpotsVisibilityStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        ' A false value here plays the role that true plays in the enabled-style methods, so a
        ' caller that toggles visibility must negate rather than copy an enabled value.
        Dim hiddenStr As String = If(_isSpotsHidden, "true", "false")
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetSpotsHidden(" & hiddenStr & ");")
    End Function

    ' -----------------------------------------------------------------------
    ' Spotter Call Callsign state application
    ' -----------------------------------------------------------------------

    Private Async Function ApplySpotterCallStateAsync() As Task
        If Not _isBrowserInitialized OrElse Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then Return
        Dim enabledStr As String = If(_isSpotterCallEnabled, "true", "false")
        ' Sends the spotter-call setting as an enabled flag, so True yields
        ' window.globeMapSetSpotterCallEnabled(true);.
        Await _webView.CoreWebView2.ExecuteScriptAsync("window.globeMapSetSpotterCallEnabled(" & enabledStr & ");")
    End Function

#End Region

End Class
