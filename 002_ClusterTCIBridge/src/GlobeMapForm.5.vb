' Menu click handlers that each flip one globe-map display flag, save it as "1" or "0" under the
' GlobeMap section of the INI file named by Form1.inifile, update the matching menu check marks,
' and then await a step that applies the new flag to the map. Each handler toggles its field
' first, so the visual and apply calls that follow see the new value. The overlay handlers also
' update the parent Overlays menu, but the ISS, spot-path and spot handlers do not.
Imports Cluster_TCI_Bridge.GlobeMapForm
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports System.Drawing.Drawing2D
Imports System.Net.Http
Imports System.Runtime
Imports System.Security.Cryptography
Imports One_Sgp4
Imports System.IO.Compression

Partial Public Class GlobeMapForm
    Inherits Form

    ''' <summary>
    ''' Async Sub event handler, so exceptions from the awaited steps do not reach the caller.
    ''' Aurora is the only overlay that reloads its overlay content after applying its on/off state.
    ''' </summary>
    Private Async Sub AuroraMenuItem_Click(sender As Object, e As EventArgs)
        _isAuroraEnabled = Not _isAuroraEnabled
        ' The setting is written before any await, so it stays saved even if a later map step
        ' throws.
        INI_WriteValueToFile("GlobeMap", "Aurora", If(_isAuroraEnabled, "1", "0"), Form1.inifile)

        UpdateAuroraMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyAuroraStateAsync()
        Await RefreshAuroraOverlayAsync()
    End Sub

    Private Async Sub WeatherMenuItem_Click(sender As Object, e As EventArgs)
        _isWeatherEnabled = Not _isWeatherEnabled
        INI_WriteValueToFile("GlobeMap", "Weather", If(_isWeatherEnabled, "1", "0"), Form1.inifile)

        UpdateWeatherMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyWeatherStateAsync()
    End Sub

    Private Async Sub CountriesMenuItem_Click(sender As Object, e As EventArgs)
        _isCountriesEnabled = Not _isCountriesEnabled
        INI_WriteValueToFile("GlobeMap", "Countries", If(_isCountriesEnabled, "1", "0"), Form1.inifile)

        UpdateCountriesMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyCountriesStateAsync()
    End Sub

    Private Async Sub TimezonesMenuItem_Click(sender As Object, e As EventArgs)
        _isTimezonesEnabled = Not _isTimezonesEnabled
        INI_WriteValueToFile("GlobeMap", "Timezones", If(_isTimezonesEnabled, "1", "0"), Form1.inifile)

        UpdateTimezonesMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyTimezonesStateAsync()
    End Sub

    Private Async Sub CitiesMenuItem_Click(sender As Object, e As EventArgs)
        _isCitiesEnabled = Not _isCitiesEnabled
        INI_WriteValueToFile("GlobeMap", "Cities", If(_isCitiesEnabled, "1", "0"), Form1.inifile)

        UpdateCitiesMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyCitiesStateAsync()
    End Sub

    Private Async Sub CqZonesMenuItem_Click(sender As Object, e As EventArgs)
        _isCqZonesEnabled = Not _isCqZonesEnabled
        INI_WriteValueToFile("GlobeMap", "CQzones", If(_isCqZonesEnabled, "1", "0"), Form1.inifile)

        UpdateCqZonesMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyCqZonesStateAsync()
    End Sub

    Private Async Sub ItuZonesMenuItem_Click(sender As Object, e As EventArgs)
        _isItuZonesEnabled = Not _isItuZonesEnabled
        INI_WriteValueToFile("GlobeMap", "ITUzones", If(_isItuZonesEnabled, "1", "0"), Form1.inifile)

        UpdateItuZonesMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyItuZonesStateAsync()
    End Sub

    Private Async Sub IssMenuItem_Click(sender As Object, e As EventArgs)
        _isIssEnabled = Not _isIssEnabled
        INI_WriteValueToFile("GlobeMap", "ISS", If(_isIssEnabled, "1", "0"), Form1.inifile)

        UpdateIssMenuVisual()
        Await ApplyIssStateAsync()
        ' The remembered payload signature is emptied before the spot data refresh runs again, so
        ' that refresh starts without the previous signature.
        _lastPayloadSignature = String.Empty
        Await RefreshSpotDataInternalAsync()
    End Sub

    Private Async Sub HideSpotPathMenuItem_Click(sender As Object, e As EventArgs)
        ' Spot path and spots are stored as Hide flags, so "1" in the INI means hidden. For the
        ' overlay keys above, "1" means shown.
        _isSpotPathHidden = Not _isSpotPathHidden
        INI_WriteValueToFile("GlobeMap", "HideSpotPath", If(_isSpotPathHidden, "1", "0"), Form1.inifile)

        UpdateHideSpotPathMenuVisual()
        Await ApplySpotPathStateAsync()
    End Sub

    Private Async Sub HideSpotsMenuItem_Click(sender As Object, e As EventArgs)
        _isSpotsHidden = Not _isSpotsHidden
        INI_WriteValueToFile("GlobeMap", "HideSpots", If(_isSpotsHidden, "1", "0"), Form1.inifile)

        UpdateHideSpotsMenuVisual()
        Await ApplySpotsVisibilityStateAsync()
    End Sub

End Class
