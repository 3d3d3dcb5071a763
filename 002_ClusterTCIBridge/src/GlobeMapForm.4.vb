' Turns the globe-map menu items into on/off settings that are saved and pushed to the embedded
' page. Each click handler flips a private flag, writes it as "1" or "0" under the "GlobeMap"
' section of Form1's INI file, redraws the menu item, and then awaits a method that applies the
' new state. Autorotate reloads the whole globe instead. Sun/moon and antenna-beam also clear the
' stored payload signature and refresh spot data.
Imports System.Net.Http
Imports GMap.NET
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class GlobeMapForm
    Inherits Form

    ''' <summary>
    ''' The map menu is always rebuilt, but the globe reloads only when the browser is initialized
    ''' and the page is ready, so an early call just updates the menu.
    ''' </summary>
    Public Async Function RefreshMapStylesAsync() As Task
        PopulateMapMenu()
        If _isBrowserInitialized AndAlso _isPageReady Then
            Await ReloadGlobeAsync()
        End If
    End Function

#Region "Autorotate menu handler"

    ''' <summary>
    ''' Unlike the other toggles, this one reloads the entire globe instead of applying the change
    ''' to the loaded page.
    ''' </summary>
    Private Async Sub AutorotateMenuItem_Click(sender As Object, e As EventArgs)
        _isAutorotateEnabled = Not _isAutorotateEnabled
        helper.INI_WriteValueToFile("GlobeMap", "Autorotate", If(_isAutorotateEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateAutorotateMenuVisual()
        Await ReloadGlobeAsync()
    End Sub

#End Region

    ''' <summary>
    ''' The setting is written to the INI file before the apply call is awaited, so the saved value
    ''' matches the toggle even if that call throws.
    ''' </summary>
    Private Async Sub UseEarthAxisMenuItem_Click(sender As Object, e As EventArgs)
        _useEarthAxis = Not _useEarthAxis
        helper.INI_WriteValueToFile("GlobeMap", "UseEarthAxis", If(_useEarthAxis, "1", "0"), My.Forms.Form1.inifile)
        UpdateUseEarthAxisMenuVisual()
        Await ApplyUseEarthAxisStateAsync()
    End Sub

    Private Async Sub GreylineMenuItem_Click(sender As Object, e As EventArgs)
        _isGreylineEnabled = Not _isGreylineEnabled
        helper.INI_WriteValueToFile("GlobeMap", "Greyline", If(_isGreylineEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateGreylineMenuVisual()
        Await ApplyGreylineStateAsync()
    End Sub

    Private Async Sub HeatmapMenuItem_Click(sender As Object, e As EventArgs)
        _isHeatmapEnabled = Not _isHeatmapEnabled
        helper.INI_WriteValueToFile("GlobeMap", "Heatmap", If(_isHeatmapEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateHeatmapMenuVisual()
        Await ApplyHeatmapStateAsync()
    End Sub

    ''' <summary>
    ''' The lat/lon grid, locator, world-clock, sun/moon and antenna-beam toggles also refresh the
    ''' overlays menu visual after their own item.
    ''' </summary>
    Private Async Sub LatLonGridMenuItem_Click(sender As Object, e As EventArgs)
        _isLatLonGridEnabled = Not _isLatLonGridEnabled
        helper.INI_WriteValueToFile("GlobeMap", "LatLonGrid", If(_isLatLonGridEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateLatLonGridMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyLatLonGridStateAsync()
    End Sub

    Private Async Sub LocatorMenuItem_Click(sender As Object, e As EventArgs)
        _isLocatorEnabled = Not _isLocatorEnabled
        helper.INI_WriteValueToFile("GlobeMap", "Locator", If(_isLocatorEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateLocatorMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyLocatorStateAsync()
    End Sub

    Private Async Sub WorldClocksMenuItem_Click(sender As Object, e As EventArgs)
        _isWorldClocksEnabled = Not _isWorldClocksEnabled
        helper.INI_WriteValueToFile("GlobeMap", "WorldClocks", If(_isWorldClocksEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateWorldClocksMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyWorldClocksStateAsync()
    End Sub

    Private Async Sub SunMoonMenuItem_Click(sender As Object, e As EventArgs)
        _isSunMoonEnabled = Not _isSunMoonEnabled
        helper.INI_WriteValueToFile("GlobeMap", "SunMoon", If(_isSunMoonEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateSunMoonMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplySunMoonStateAsync()
        ' The signature is emptied before the refresh, so the refresh no longer holds the
        ' signature of the previous payload.
        _lastPayloadSignature = String.Empty
        Await RefreshSpotDataInternalAsync()
    End Sub

    Private Async Sub AntennaBeamMenuItem_Click(sender As Object, e As EventArgs)
        _isAntennaBeamEnabled = Not _isAntennaBeamEnabled
        helper.INI_WriteValueToFile("GlobeMap", "AntennaBeam", If(_isAntennaBeamEnabled, "1", "0"), My.Forms.Form1.inifile)
        UpdateAntennaBeamMenuVisual()
        UpdateOverlaysMenuVisual()
        Await ApplyAntennaBeamStateAsync()
        ' As with sun/moon, the signature is cleared before the spot data is refreshed.
        _lastPayloadSignature = String.Empty
        Await RefreshSpotDataInternalAsync()
    End Sub

End Class
