' Builds the globe map window. It first restores the map style, every overlay and display flag,
' the autorotate speed, the spot limit and the band and mode filters from the GlobeMap section of
' the INI file. It then builds a dark-themed menu strip whose check items and spin boxes are
' synced to those values, and hosts a WebView2 that fills the window with a spot-count label above
' it. The flags must be read before the Update...Visual calls run, because those calls copy the
' flags onto the menu items. The Load, Shown and FormClosing events, a refresh timer and the ISS
' position event are wired up, but the timer is not started here.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports One_Sgp4
Imports SgpVector = One_Sgp4.Vector

Partial Public Class GlobeMapForm
    Inherits Form

#Region "Constructor and Lifecycle"

    ''' <summary>
    ''' Keeps a reference to the owning main form, then builds all UI in code rather than through a
    ''' designer.
    ''' </summary>
    Public Sub New(ownerForm As Form1)
        _ownerForm = ownerForm
        Name = "GlobeMapForm"
        Text = "GlobeMap - " & Application.ProductName & " (" & Application.ProductVersion & ")"
        BackColor = Color.Black
        ForeColor = Color.Gainsboro
        ' With Manual start position, a Location assigned before the form is shown is kept instead
        ' of being replaced by default window placement.
        StartPosition = FormStartPosition.Manual
        Size = New Size(1280, 860)
        MinimumSize = New Size(720, 480)
        ' Reuses the icon embedded in the running executable, so the window matches the main
        ' application.
        Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        MainMenuStrip = Nothing

        ' An empty or whitespace entry in the INI can come back instead of the default, so it is
        ' replaced with the nasamarble style explicitly.
        _currentMapStyleKey = helper.INI_ReadValueFromFile("GlobeMap", "MapStyle", "map_nasamarble", Form1.inifile)
        If String.IsNullOrWhiteSpace(_currentMapStyleKey) Then
            _currentMapStyleKey = "map_nasamarble"
        End If
        ' Each flag is on only when the stored text is exactly "1"; any other value, such as
        ' "true" or "yes", reads as off.
        _isAutorotateEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Autorotate", "0", Form1.inifile) = "1"
        _useEarthAxis = helper.INI_ReadValueFromFile("GlobeMap", "UseEarthAxis", "1", Form1.inifile) = "1"
        _isGreylineEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Greyline", "1", Form1.inifile) = "1"
        _isHeatmapEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Heatmap", "0", Form1.inifile) = "1"
        _isLatLonGridEnabled = helper.INI_ReadValueFromFile("GlobeMap", "LatLonGrid", "0", Form1.inifile) = "1"
        _isLocatorEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Locator", "0", Form1.inifile) = "1"
        _isWorldClocksEnabled = helper.INI_ReadValueFromFile("GlobeMap", "WorldClocks", "1", Form1.inifile) = "1"
        _isSunMoonEnabled = helper.INI_ReadValueFromFile("GlobeMap", "SunMoon", "1", Form1.inifile) = "1"
        ' The inner read supplies the default for the outer one. For example, with no GlobeMap
        ' AntennaBeam key and Map Beam=1, the beam overlay starts enabled. Once a GlobeMap value
        ' is saved, it takes precedence over the Map setting.
        _isAntennaBeamEnabled = helper.INI_ReadValueFromFile("GlobeMap", "AntennaBeam", helper.INI_ReadValueFromFile("Map", "Beam", "0", Form1.inifile), Form1.inifile) = "1"
        _isAuroraEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Aurora", "0", Form1.inifile) = "1"
        _isWeatherEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Weather", "0", Form1.inifile) = "1"
        ' Clouds is written as "0" on every construction and never read into a field, so it is
        ' always forced off when the window opens.
        helper.INI_WriteValueToFile("GlobeMap", "Clouds", "0", Form1.inifile)
        _isCountriesEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Countries", "0", Form1.inifile) = "1"
        _isTimezonesEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Timezones", "0", Form1.inifile) = "1"
        _isCitiesEnabled = helper.INI_ReadValueFromFile("GlobeMap", "Cities", "0", Form1.inifile) = "1"
        _isCqZonesEnabled = helper.INI_ReadValueFromFile("GlobeMap", "CQzones", "0", Form1.inifile) = "1"
        _isItuZonesEnabled = helper.INI_ReadValueFromFile("GlobeMap", "ITUzones", "0", Form1.inifile) = "1"
        _isIssEnabled = helper.INI_ReadValueFromFile("GlobeMap", "ISS", "1", Form1.inifile) = "1"
        _isSpotPathHidden = helper.INI_ReadValueFromFile("GlobeMap", "HideSpotPath", "0", Form1.inifile) = "1"
        _isSpotsHidden = helper.INI_ReadValueFromFile("GlobeMap", "HideSpots", "0", Form1.inifile) = "1"
        _isSpotterCallEnabled = helper.INI_ReadValueFromFile("GlobeMap", "ShowSpotterCall", "0", Form1.inifile) = "1"
        ' The raw INI strings pass through the clamp functions because these values later become
        ' NumericUpDown.Value, and a value outside Minimum..Maximum there would throw
        ' ArgumentOutOfRangeException.
        _autorotateSpeed = ClampAutorotateSpeed(helper.INI_ReadValueFromFile("GlobeMap", "AutorotateSpeed", DefaultAutorotateSpeed.ToString(CultureInfo.InvariantCulture), Form1.inifile))
        _spotLimit = ClampSpotLimit(helper.INI_ReadValueFromFile("GlobeMap", "SpotLimit", DefaultGlobeSpotLimit.ToString(CultureInfo.InvariantCulture), Form1.inifile))
        ' Restores the saved band and mode filter selections along with the other settings.
        _activeBandFilters = LoadActiveBandFilters()
        _activeModeFilters = LoadActiveModeFilters()

        ' Every menu item gets a WhiteSmoke foreground so it stays readable on the dark menu
        ' renderer.
        _mapsMenuItem = New ToolStripMenuItem("Maps") With {
            .ForeColor = Color.WhiteSmoke
            }
        _behaviourMenuItem = New ToolStripMenuItem("Behaviour") With {
            .ForeColor = Color.WhiteSmoke
            }
        _autorotateMenuItem = New ToolStripMenuItem("Autorotate") With {
            .ForeColor = Color.WhiteSmoke
            }
        ' Click handlers are attached as each item is created, before it is placed in a dropdown.
        AddHandler _autorotateMenuItem.Click, AddressOf AutorotateMenuItem_Click
        _useEarthAxisMenuItem = New ToolStripMenuItem("Use Earth Axis") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _useEarthAxisMenuItem.Click, AddressOf UseEarthAxisMenuItem_Click
        _displayMenuItem = New ToolStripMenuItem("Display") With {
            .ForeColor = Color.WhiteSmoke
            }
        _greylineMenuItem = New ToolStripMenuItem("Greyline (Day/Night)") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _greylineMenuItem.Click, AddressOf GreylineMenuItem_Click
        _heatmapMenuItem = New ToolStripMenuItem("Heatmap") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _heatmapMenuItem.Click, AddressOf HeatmapMenuItem_Click
        _overlaysMenuItem = New ToolStripMenuItem("Overlays") With {
            .ForeColor = Color.WhiteSmoke
            }
        _latLonGridMenuItem = New ToolStripMenuItem("Lat/Lon Grid") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _latLonGridMenuItem.Click, AddressOf LatLonGridMenuItem_Click
        _locatorMenuItem = New ToolStripMenuItem("Locator") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _locatorMenuItem.Click, AddressOf LocatorMenuItem_Click
        _worldClocksMenuItem = New ToolStripMenuItem("World clocks") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _worldClocksMenuItem.Click, AddressOf WorldClocksMenuItem_Click
        _sunMoonMenuItem = New ToolStripMenuItem("Sun & Moon") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _sunMoonMenuItem.Click, AddressOf SunMoonMenuItem_Click
        _antennaBeamMenuItem = New ToolStripMenuItem("Antenna beam") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _antennaBeamMenuItem.Click, AddressOf AntennaBeamMenuItem_Click
        _auroraMenuItem = New ToolStripMenuItem("Aurora") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _auroraMenuItem.Click, AddressOf AuroraMenuItem_Click
        _weatherMenuItem = New ToolStripMenuItem("Precipitation") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _weatherMenuItem.Click, AddressOf WeatherMenuItem_Click
        _countriesMenuItem = New ToolStripMenuItem("Countries") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _countriesMenuItem.Click, AddressOf CountriesMenuItem_Click
        _timezonesMenuItem = New ToolStripMenuItem("Timezones") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _timezonesMenuItem.Click, AddressOf TimezonesMenuItem_Click
        _citiesMenuItem = New ToolStripMenuItem("Cities") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _citiesMenuItem.Click, AddressOf CitiesMenuItem_Click
        _cqZonesMenuItem = New ToolStripMenuItem("CQ Zones") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _cqZonesMenuItem.Click, AddressOf CqZonesMenuItem_Click
        _ituZonesMenuItem = New ToolStripMenuItem("ITU Zones") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _ituZonesMenuItem.Click, AddressOf ItuZonesMenuItem_Click
        _overlaysMenuItem.DropDownItems.Add(_latLonGridMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_locatorMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_worldClocksMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_sunMoonMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_antennaBeamMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_auroraMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_weatherMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_countriesMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_timezonesMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_citiesMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_cqZonesMenuItem)
        _overlaysMenuItem.DropDownItems.Add(_ituZonesMenuItem)
        ' The QO-100 overlay builds its own submenu. Its callback is an Async Sub lambda so it can
        ' await ApplyQo100Async, but the menu receives no task it could wait on or observe for
        ' failures.
        qo100 = New Qo100Overlay("GlobeMap")
        _overlaysMenuItem.DropDownItems.Add(qo100.CreateMenu(Async Sub() Await Me.ApplyQo100Async()))
        _issMenuItem = New ToolStripMenuItem("ISS") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _issMenuItem.Click, AddressOf IssMenuItem_Click
        _hideSpotPathMenuItem = New ToolStripMenuItem("Hide spot path") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _hideSpotPathMenuItem.Click, AddressOf HideSpotPathMenuItem_Click
        _hideSpotsMenuItem = New ToolStripMenuItem("Hide spots") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _hideSpotsMenuItem.Click, AddressOf HideSpotsMenuItem_Click
        _showSpotterCallMenuItem = New ToolStripMenuItem("Show spotter call") With {
            .ForeColor = Color.WhiteSmoke
            }
        AddHandler _showSpotterCallMenuItem.Click, AddressOf ShowSpotterCallMenuItem_Click
        _behaviourMenuItem.DropDownItems.Add(_autorotateMenuItem)
        _behaviourMenuItem.DropDownItems.Add(_useEarthAxisMenuItem)
        ' Greyline is inserted at index 0 after the other overlays are added, so it appears first
        ' in the Overlays menu even though it was created earlier.
        _overlaysMenuItem.DropDownItems.Insert(0, _greylineMenuItem)
        _displayMenuItem.DropDownItems.Add(_issMenuItem)
        _displayMenuItem.DropDownItems.Add(_hideSpotPathMenuItem)
        _displayMenuItem.DropDownItems.Add(_hideSpotsMenuItem)
        _displayMenuItem.DropDownItems.Add(_showSpotterCallMenuItem)
        _autorotateSpeedLabel = New ToolStripLabel("Rotate x") With {
            .ForeColor = Color.Gainsboro,
            .Margin = New Padding(14, 0, 4, 0)
            }
        ' Initializer assignments run in written order, so Minimum and Maximum are set before
        ' Value; assigning Value first could fall outside the default 0..100 range and throw.
        _autorotateSpeedNumeric = New NumericUpDown With {
            .Minimum = MinAutorotateSpeed,
            .Maximum = MaxAutorotateSpeed,
            .DecimalPlaces = 1,
            .Increment = 1.0D,
            .Value = _autorotateSpeed,
            .Width = 72,
            .BackColor = Color.FromArgb(35, 45, 58),
            .ForeColor = Color.Gainsboro,
            .BorderStyle = BorderStyle.FixedSingle,
            .TextAlign = HorizontalAlignment.Center
            }
        ' The handler is attached after the initial Value is assigned, so loading the saved speed
        ' does not trigger ValueChanged.
        AddHandler _autorotateSpeedNumeric.ValueChanged, AddressOf AutorotateSpeedNumeric_ValueChanged
        ' The NumericUpDown is wrapped in a ToolStripControlHost so it can sit inline in the menu
        ' strip. The tooltip explains that the value is a time multiplier rather than a
        ' degrees-per-second rate.
        _autorotateSpeedHost = New ToolStripControlHost(_autorotateSpeedNumeric) With {
            .Margin = New Padding(0, 0, 0, 0),
            .ToolTipText = "Earth rotation multiplier: 1 = realtime, 60 = 60x, 3600 = 1 hour per second"
            }
        _spotLimitLabel = New ToolStripLabel("Spots") With {
            .ForeColor = Color.Gainsboro,
            .Margin = New Padding(14, 0, 4, 0)
            }
        _spotLimitNumeric = New NumericUpDown With {
            .Minimum = MinGlobeSpotLimit,
            .Maximum = MaxGlobeSpotLimit,
            .Value = _spotLimit,
            .Width = 60,
            .BackColor = Color.FromArgb(35, 45, 58),
            .ForeColor = Color.Gainsboro,
            .BorderStyle = BorderStyle.FixedSingle,
            .TextAlign = HorizontalAlignment.Center
            }
        AddHandler _spotLimitNumeric.ValueChanged, AddressOf SpotLimitNumeric_ValueChanged
        _spotLimitHost = New ToolStripControlHost(_spotLimitNumeric) With {
            .Margin = New Padding(0, 0, 0, 0)
            }

        ' The label's position is computed from the initial client size: 258 is its 250 width plus
        ' an 8 margin, and 28 is its 20 height plus 8. The bottom-right anchor keeps that gap when
        ' the window is resized.
        Dim spotStatsLabel As New Label With {
            .AutoSize = False,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
            .Size = New Size(250, 20),
            .Location = New Point(ClientSize.Width - 258, ClientSize.Height - 28),
            .BackColor = Color.FromArgb(35, 45, 58),
            .ForeColor = Color.Gainsboro,
            .TextAlign = ContentAlignment.MiddleRight,
            .Text = "Globe spots: 0/0"
        }
        _spotStatsLabel = spotStatsLabel
        _menuStrip = New MenuStrip With {
            .Dock = DockStyle.Top,
            .Renderer = New FormMenuRenderer()
        }
        ' The shared base style is applied before items are added, so the whole strip uses the
        ' common theme.
        MenuStripTheme.ApplyMenuStripBaseStyle(_menuStrip)
        _menuStrip.Items.Add(_mapsMenuItem)
        _menuStrip.Items.Add(_behaviourMenuItem)
        _menuStrip.Items.Add(_overlaysMenuItem)
        _menuStrip.Items.Add(_displayMenuItem)
        _menuStrip.Items.Add(_autorotateSpeedLabel)
        _menuStrip.Items.Add(_autorotateSpeedHost)
        _menuStrip.Items.Add(_spotLimitLabel)
        _menuStrip.Items.Add(_spotLimitHost)
        Controls.Add(_menuStrip)
        ' Fills the Maps menu with the available map styles, presumably marking the one held in
        ' _currentMapStyleKey.
        PopulateMapMenu()
        ' These calls copy the flags loaded above onto the menu check marks and spin boxes. They
        ' depend on both the flag reads and the menu item creation having finished.
        UpdateAutorotateMenuVisual()
        UpdateUseEarthAxisMenuVisual()
        UpdateGreylineMenuVisual()
        UpdateHeatmapMenuVisual()
        UpdateLatLonGridMenuVisual()
        UpdateLocatorMenuVisual()
        UpdateWorldClocksMenuVisual()
        UpdateSunMoonMenuVisual()
        UpdateAntennaBeamMenuVisual()
        UpdateAuroraMenuVisual()
        UpdateWeatherMenuVisual()
        UpdateCountriesMenuVisual()
        UpdateTimezonesMenuVisual()
        UpdateCitiesMenuVisual()
        UpdateCqZonesMenuVisual()
        UpdateItuZonesMenuVisual()
        UpdateIssMenuVisual()
        UpdateHideSpotPathMenuVisual()
        UpdateHideSpotsMenuVisual()
        UpdateShowSpotterCallMenuVisual()
        UpdateAutorotateSpeedUi()
        UpdateSpotLimitUi()
        ' Registers the strip as the form's main menu only after it is fully populated.
        MainMenuStrip = _menuStrip

        ' A fresh CoreWebView2CreationProperties is assigned, so the environment settings come
        ' from that object and not from any values set elsewhere.
        _webView = New WebView2 With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Black,
            .CreationProperties = New CoreWebView2CreationProperties()
        }
        ' The WebView is added after the menu strip, and both the menu and the stats label are
        ' then brought to the front. This keeps them drawn above the browser surface that fills
        ' the window.
        Controls.Add(_webView)
        Controls.Add(_spotStatsLabel)
        _menuStrip.BringToFront()
        _spotStatsLabel.BringToFront()

        ' The interval comes from the DefaultRefreshInterval TimeSpan, and CInt rounds its
        ' milliseconds to a whole number. The timer is created disabled and is not started here.
        _refreshTimer = New Timer With {
            .Interval = CInt(DefaultRefreshInterval.TotalMilliseconds)
        }

        ' The lifecycle handlers are attached in the constructor, so they are in place before the
        ' form is first loaded or shown.
        AddHandler Load, AddressOf GlobeMapForm_Load
        AddHandler Shown, AddressOf GlobeMapForm_Shown
        AddHandler FormClosing, AddressOf GlobeMapForm_FormClosing
        AddHandler _refreshTimer.Tick, AddressOf RefreshTimer_Tick
        ' The ISS manager can be Nothing when the form is built; in that case, no ISS position
        ' updates reach this form.
        If Form1.ISSManager IsNot Nothing Then
            AddHandler Form1.ISSManager.ISSPositionUpdated, AddressOf OnIssPositionUpdated
        End If
    End Sub

#End Region

#Region "Constants and State"

    ''' <summary>
    ''' Holds the last HTML page generated for the WebView, starting empty until the first page is
    ''' built.
    ''' </summary>
    Private _currentHtmlDocument As String = String.Empty
    ''' <summary>
    ''' Signature of the last payload sent to the page; it starts empty so that it cannot match a
    ''' real signature before the first update.
    ''' </summary>
    Private _lastPayloadSignature As String = String.Empty
    ''' <summary>
    ''' DateTime.MinValue means no aurora refresh has happened yet, so any elapsed-time check
    ''' against it comes out very large.
    ''' </summary>
    Private _lastAuroraRefreshUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Aurora data is kept in one instance for the life of the form; the ReadOnly field cannot be
    ''' reassigned.
    ''' </summary>
    Private ReadOnly _auroraData As New AuroraData()
    ''' <summary>
    ''' Aurora payloads are tracked with their own signature, separate from the spot payload,
    ''' starting empty.
    ''' </summary>
    Private _lastAuroraPayloadSignature As String = String.Empty

#End Region

End Class
