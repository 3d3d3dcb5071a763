' Loads the application's settings file into the form's fields and turns each raw string into a
' typed value, falling back to a built-in default when a key is missing or cannot be parsed. Some
' defaults (TCI address and port, ticker speed and spot limit, migrated QSO import keys) are
' written back so later starts find them. Along the way it updates controls that mirror the
' settings: the radio group caption, the Telnet label colour, the on-top menu item, the ticker and
' globe menus and the log reload timer. Order matters in a few places. The webserver Lat/Lon must
' be read before the home locator is resolved, and the settings form's numeric controls supply the
' clamping ranges, so that form must already exist. The QSO import source is chosen by checking
' that the configured file really exists, and "none" is the fallback.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits Form

    Public Sub readIni()

        ' The stopwatch spans the whole method, and its elapsed time is logged as the final step,
        ' so any new reads added here are included in the reported duration.
        Dim sw As Stopwatch = New Stopwatch
        sw.Start()

        Logger.WriteDebug("Form1: readIni() Start", LogLevel.DebugLevel)

        ' A missing RadioType key counts as TCI. Any value other than TCI, Hamlib or None matches
        ' no branch and leaves RadioType at whatever it held before this call.
        Dim radioTypeStr As String = INI_ReadValueFromFile("General", "RadioType", "", inifile)

        If String.IsNullOrEmpty(radioTypeStr) OrElse radioTypeStr = "TCI" Then
            RadioType = "TCI"
        ElseIf radioTypeStr = "Hamlib" Then
            RadioType = "Hamlib"
            Dim HamlibRadioStr As String = INI_ReadValueFromFile("Hamlib", "Radio", "", inifile)
            If Not String.IsNullOrWhiteSpace(HamlibRadioStr) Then
                ' CInt runs only when the value is not blank, so HamlibRadio keeps its previous
                ' value when the key is empty.
                HamlibRadio = CInt(HamlibRadioStr)
            End If
            Dim hamlibPortStr As String = INI_ReadValueFromFile("Hamlib", "Port", "", inifile)
            ' An empty Port keeps the previous HamlibPort, while an empty Baud always becomes
            ' "19200" in the Else branch below.
            If Not String.IsNullOrEmpty(hamlibPortStr) Then HamlibPort = hamlibPortStr
            Dim hamlibBaudStr As String = INI_ReadValueFromFile("Hamlib", "Baud", "", inifile)
            If Not String.IsNullOrEmpty(hamlibBaudStr) Then
                HamlibBaud = hamlibBaudStr
            Else
                HamlibBaud = "19200"
            End If
        ElseIf radioTypeStr = "None" Then
            RadioType = "None"
        End If

        ' The caption is taken from RadioType after the branches above, so it also shows a value
        ' kept from an earlier call when the stored type was unrecognised.
        GroupBoxRadio.Text = RadioType

        'ini useIP is required!
        TCIIP = INI_ReadValueFromFile("TCI", "IP", "", inifile)
        ' Empty IP and Port are replaced by local defaults and persisted immediately, so the TCI
        ' section always holds values after the first run.
        TCIPort = INI_ReadValueFromFile("TCI", "Port", "", inifile)
        If String.IsNullOrEmpty(TCIIP) Then
            TCIIP = "127.0.0.1"
            INI_WriteValueToFile("TCI", "IP", "127.0.0.1", inifile)
        End If

        If String.IsNullOrEmpty(TCIPort) Then
            TCIPort = "50001"
            INI_WriteValueToFile("TCI", "Port", "50001", inifile)
        End If

        ' These flags use the same convention as most keys in this method: only the exact string
        ' "1" gives True, and "0", empty, "true" or anything else gives False.
        TCISend100OnConnect = (INI_ReadValueFromFile("TCI", "Send100OnConnect", "", inifile) = "1")
        TCINoMode = (INI_ReadValueFromFile("TCI", "NoMode", "", inifile) = "1")
        TCISpotNoMode = (INI_ReadValueFromFile("TCI", "SpotNoMode", "", inifile) = "1")
        SpotClickToN1MM = (INI_ReadValueFromFile("TCI", "SpotClickToN1MM", "", inifile) = "1")
        SpotClickToN1MMWindowSignature = INI_ReadValueFromFile("TCI", "N1MMWindowSignature", "", inifile)
        SpotClickToN1MMWindowClass = INI_ReadValueFromFile("TCI", "N1MMWindowClass", "", inifile)
        SpotClickToN1MMEditClass = INI_ReadValueFromFile("TCI", "N1MMEditClass", "", inifile)
        HamlibNoMode = (INI_ReadValueFromFile("Hamlib", "NoMode", "", inifile) = "1")

        ' These strings are read into locals here and turned into fields further down, after the
        ' UDP output settings.
        Dim TCISpotColorStr = INI_ReadValueFromFile("TCI", "SpotColor", "", inifile)
        Dim TCISpotTextColorStr = INI_ReadValueFromFile("TCI", "SpotTextColor", "", inifile)
        Dim SendOnlyFilteredStr = INI_ReadValueFromFile("TCI", "SendOnlyFiltered", "", inifile)
        Dim HideInTaskbarStr = INI_ReadValueFromFile("Misc", "HideInTaskbar", "", inifile)
        Dim disabledModesStr = INI_ReadValueFromFile("TCI", "DisabledModes", "", inifile)
        Dim disabledBandsStr = INI_ReadValueFromFile("TCI", "DisabledBands", "", inifile)
        Dim HideOnCloseStr = INI_ReadValueFromFile("Misc", "HideOnClose", "", inifile)
        Dim DisabledSpotterContinentsStr As String = INI_ReadValueFromFile("TCI", "DisabledSpotterContinents", "", inifile)
        Dim DisabledDXContinentsStr As String = INI_ReadValueFromFile("TCI", "DisabledDXContinents", "", inifile)

        ' The locator is kept in a local until the webserver coordinates are known, because it
        ' only overrides them under the conditions checked near the map section.
        Dim usrLocator As String = INI_ReadValueFromFile("Misc", "Locator", "", inifile)

        'Main form user data
        telnetUser = INI_ReadValueFromFile("Misc", "TelnetUser", "", inifile)
        ' Map menu
        requestedStartMap = INI_ReadValueFromFile("Map", "Style", "", inifile)

        'Read Ticker Speed from ini or set and write defaults
        Dim tickerSpeed As Integer
        ' Integer.TryParse fails on empty as well as non-numeric text, so both cases take the
        ' default branch.
        If Integer.TryParse(INI_ReadValueFromFile("Ticker", "Speed", "", inifile), tickerSpeed) Then
            SetTickerSpeed(tickerSpeed, False)
        Else
            ' On a missing or non-numeric speed, DefaultTickerSpeed is applied and written back so
            ' the next start reads it.
            SetTickerSpeed(DefaultTickerSpeed, False)
            INI_WriteValueToFile("Ticker", "Speed", DefaultTickerSpeed.ToString(), inifile)
        End If
        'Read Ticker Spotlimit from ini or set and write default
        Dim tickerSpotLimitValue As Integer
        ' Same pattern as the speed: a parse failure applies DefaultTickerSpotLimit and writes it
        ' back to the file.
        If Integer.TryParse(INI_ReadValueFromFile("Ticker", "SpotLimit", "", inifile), tickerSpotLimitValue) Then
            SetTickerSpotLimit(tickerSpotLimitValue, False)
        Else
            SetTickerSpotLimit(DefaultTickerSpotLimit, False)
            INI_WriteValueToFile("Ticker", "SpotLimit", DefaultTickerSpotLimit.ToString(), inifile)
        End If
        'Read whether the Ticker should be activated automatically by default
        TickerEnabled = (INI_ReadValueFromFile("Ticker", "TickerEnabled", "0", inifile) = "1")
        'Read whether the Globe map should be activated automatically by default
        GlobeMapEnabled = (INI_ReadValueFromFile("GlobeMap", "Enabled", "0", inifile) = "1")

        ' The menu visuals are refreshed only after TickerEnabled and GlobeMapEnabled are set, so
        ' they reflect the values just read.
        UpdateTickerMenuVisual()
        UpdateGlobeMapMenuVisual()

        mapAutostart = (INI_ReadValueFromFile("Map", "Autostart", "", inifile) = "1")
        showSpotterCountry = (INI_ReadValueFromFile("Misc", "ShowSpotterCountry", "", inifile) = "1")
        showQSLUser = (INI_ReadValueFromFile("Misc", "ShowQSLUser", "", inifile) = "1")
        hideCountryFlag = (INI_ReadValueFromFile("Misc", "HideCountryFlag", "", inifile) = "1")

        'WEBSERVER
        webserverEnabled = (INI_ReadValueFromFile("Webserver", "Enabled", "", inifile) = "1")
        ISSEnabled = (INI_ReadValueFromFile("Misc", "EnableISS", "", inifile) = "1")
        webip = INI_ReadValueFromFile("Webserver", "IP", "", inifile)
        webport = INI_ReadValueFromFile("Webserver", "Port", "", inifile)
        webrenderspots = (INI_ReadValueFromFile("Webserver", "RenderSpots", "", inifile) = "1")
        webrendergreyline = (INI_ReadValueFromFile("Webserver", "RenderGreyLine", "", inifile) = "1")
        webrendertwilightlines = (INI_ReadValueFromFile("Webserver", "RenderTwilightLines", "", inifile) = "1")
        webgreylinelegend = (INI_ReadValueFromFile("Webserver", "GreylineLegend", "", inifile) = "1")
        webmap = INI_ReadValueFromFile("Webserver", "Map", "", inifile)
        webhires = (INI_ReadValueFromFile("Webserver", "Hires", "", inifile) = "1")
        webblobs = (INI_ReadValueFromFile("Webserver", "Blobs", "", inifile) = "1")
        webiss = (INI_ReadValueFromFile("Webserver", "ISS", "", inifile) = "1")
        webbeam = (INI_ReadValueFromFile("Webserver", "Beam", "", inifile) = "1")
        webrenderaurora = (INI_ReadValueFromFile("Webserver", "Aurora", "", inifile) = "1")

        Dim lat As Double
        Dim lon As Double
        Dim zoom As Double

        ' A missing or unparsable Lat or Lon becomes 999. That value serves as an "unset" marker,
        ' which the home locator logic later tests for when deciding whether the locator should
        ' supply coordinates.
        If Double.TryParse(INI_ReadValueFromFile("Webserver", "Lat", "", inifile), lat) Then
            weblat = lat
        Else
            weblat = 999
        End If
        If Double.TryParse(INI_ReadValueFromFile("Webserver", "Lon", "", inifile), lon) Then
            weblon = lon
        Else
            weblon = 999
        End If
        If Double.TryParse(INI_ReadValueFromFile("Webserver", "Zoom", "", inifile), zoom) Then
            webzoom = zoom
        Else
            ' Zoom falls back to 1 rather than to the 999 marker, because only Lat and Lon take
            ' part in the locator check.
            webzoom = 1
        End If

        Dim beamWidth_ As Integer
        If Integer.TryParse(INI_ReadValueFromFile("Misc", "BeamWidth", "", inifile), beamWidth_) Then
            beamWidth = beamWidth_
        Else
            ' BeamWidth defaults to 30 when the key is empty or not an integer.
            beamWidth = 30
        End If

        'UDP Output
        udpoutip = INI_ReadValueFromFile("UDP", "IP", "", inifile)
        udpoutport = INI_ReadValueFromFile("UDP", "Port", "", inifile)
        Dim udpOutSendAllStr = INI_ReadValueFromFile("UDP", "SendAll", "", inifile)

        ' UDP output is enabled only by an exact "1". IP and Port are stored as strings without
        ' validation at this point.
        If INI_ReadValueFromFile("UDP", "Enabled", "", inifile) = "1" Then
            udpoutactivated = True
        Else
            udpoutactivated = False
        End If
        If udpOutSendAllStr = "1" Then
            UDPOutSendAll = True
        Else
            UDPOutSendAll = False
        End If

        'set array from config
        disabledModesArray = disabledModesStr.Split(",")
        disabledBandsArray = disabledBandsStr.Split(",")

        DisabledSpotterContinentsArray = DisabledSpotterContinentsStr.Split(",")
        DisabledDXContinentsArray = DisabledDXContinentsStr.Split(",")

        ' HideOnClose is set explicitly either way, so a value from an earlier call is always
        ' overwritten.
        If HideOnCloseStr = "1" Then
            HideOnClose = True
        Else
            HideOnClose = False
        End If

        ' The tray tooltip shows the product name followed by its version in parentheses.
        tray.Text = Application.ProductName + " (" + Application.ProductVersion + ")"

        ' Only a "1" changes HideInTaskbar. Any other value leaves the field as it was before this
        ' call.
        If HideInTaskbarStr = "1" Then HideInTaskbar = True

        'Sets the spot color from ini file
        If TCISpotColorStr = "" Then
            TCISpotColor = -16756835
        Else
            TCISpotColor = CInt(TCISpotColorStr)
        End If

        'Sets the spot text color from ini file
        If TCISpotTextColorStr = "" Then
            TCISpotTextColor = -1
        Else
            TCISpotTextColor = CInt(TCISpotTextColorStr)
        End If

        'set the send mode from ini file
        If SendOnlyFilteredStr = "1" Then
            SendOnlyFiltered = True
        Else
            SendOnlyFiltered = False
        End If


        TelnetOutputIP = INI_ReadValueFromFile("TelnetOutput", "IP", "", inifile)
        TelnetOutputPort = INI_ReadValueFromFile("TelnetOutput", "Port", "", inifile)

        ' The label colour signals the state at a glance: white when Telnet output is enabled, dim
        ' grey when it is off.
        If INI_ReadValueFromFile("TelnetOutput", "Enabled", "", inifile) = "1" Then
            TelnetOutputEnabled = True
            lblTelnetOutput.ForeColor = Color.White
        Else
            TelnetOutputEnabled = False
            lblTelnetOutput.ForeColor = Color.DimGray
        End If

        TelnetOutputForwardTo = INI_ReadValueFromFile("TelnetOutput", "ForwardTo", "", inifile)
        TelnetOutputRaw = (INI_ReadValueFromFile("TelnetOutput", "Raw", "", inifile) = "1")
        TelnetOutputNoLogin = (INI_ReadValueFromFile("TelnetOutput", "NoLogin", "", inifile) = "1")

        'Sets always on top from ini file
        If INI_ReadValueFromFile("Misc", "OnTop", "", inifile) = "1" Then
            TopMost = True
            BringToFront()
            TSMenuItemOnTop.BackColor = Color.CadetBlue
        Else
            TopMost = False
            TSMenuItemOnTop.BackColor = Color.FromArgb(50, 65, 75)
        End If

        'set the Log Level from ini file
        Logger.MinimumLogLevel = Logger.ParseOutputFilter(INI_ReadValueFromFile("Misc", "LogLevel", "", inifile))

        'set debug log level from ini file
        If INI_ReadValueFromFile("Misc", "Debug", "", inifile) = "1" Then
            ' The two startup lines are written only after DebugEnabled is set, so they reach the
            ' debug log when it is switched on.
            debugLog = True
            Logger.DebugEnabled = debugLog

            Logger.WriteDebug("Form1: Load() Start Debug Log", LogLevel.DebugLevel)
            Logger.WriteDebug("Form1: Load() Version: " + Application.ProductVersion, LogLevel.DebugLevel)

        Else
            debugLog = False
            Logger.DebugEnabled = debugLog
        End If

        'set debug console from ini file
        If INI_ReadValueFromFile("Misc", "DebugConsole", "", inifile) = "1" Then
            ' The console flag goes to the Logger before the startup lines are written. When it is
            ' off, ReleaseConsole is called so that turning the setting off takes effect on a
            ' re-read.
            debugConsole = True
            Logger.DebugConsole = debugConsole
            Logger.WriteDebug("Form1: Load() Start Debug Console", LogLevel.DebugLevel)
            Logger.WriteDebug("Form1: Load() Version: " + Application.ProductVersion, LogLevel.DebugLevel)
        Else
            debugConsole = False
            Logger.DebugConsole = debugConsole
            Logger.ReleaseConsole()
        End If


        'Get clusters from setup or ini
        If Not (fromSetup And Not telnetNeedsRestart) Then
            clusters = getClustersFromIni()
        End If

        useSpecialHamBandsInSWL = (INI_ReadValueFromFile("SWL", "SpecialHamBands", "", inifile) = "1")

        ' When this holds, iniLoaded is cleared and the settings form is raised above the main
        ' window so the user can enter the TCI connection.
        If (TCIIP = "" Or TCIPort = "") And RadioType = "TCI" Then
            iniLoaded = False
            TopMost = False
            settingsForm.TopMost = True
            settingsForm.Show()

        End If

        'Restore sorting on load
        Dim sortedByMemory As String = INI_ReadValueFromFile("Misc", "SortedColumn", "", inifile)
        If Not String.IsNullOrEmpty(sortedByMemory) Then
            Try
                ' The stored value has the form "Column~ASC" or "Column~DESC". For example,
                ' "Call~DESC" sorts the Call column descending. A value without "~" makes parts(1)
                ' fail, and the empty Catch then leaves the grid order unchanged.
                Dim parts() As String = sortedByMemory.Split("~"c)
                Dim columnName As String = parts(0)
                Dim sortOrder As String = parts(1)

                Dim column As DataGridViewColumn = DataGridViewSpots.Columns(columnName)
                ' Sorting happens only for a known column and an exact ASC or DESC. Any other
                ' order text leaves the grid unsorted.
                If column IsNot Nothing Then
                    If sortOrder = "ASC" Then
                        DataGridViewSpots.Sort(column, ListSortDirection.Ascending)
                    ElseIf sortOrder = "DESC" Then
                        DataGridViewSpots.Sort(column, ListSortDirection.Descending)
                    End If
                End If

            Catch ex As Exception

            End Try

        End If

        RxUDPEnabled = (INI_ReadValueFromFile("UDPRX", "Enabled", "", inifile) = "1")
        ' IP and Port for UDP receive are read only when the feature is enabled, so a disabled
        ' entry with an empty port never reaches CInt.
        If RxUDPEnabled Then
            Dim rxip As String = INI_ReadValueFromFile("UDPRX", "IP", "", inifile)
            Dim rxport As String = INI_ReadValueFromFile("UDPRX", "Port", "", inifile)

            RxUDPIPStr = rxip
            RxUDPPort = CInt(rxport)
        End If

        PassThruUDPEnabled = (INI_ReadValueFromFile("UDPPassThru", "Enabled", "", inifile) = "1")
        ' The pass-through port is converted only when pass-through is enabled, following the same
        ' pattern as the receive settings above.
        If PassThruUDPEnabled Then
            Dim passThruIP As String = INI_ReadValueFromFile("UDPPassThru", "IP", "", inifile)
            Dim passThruPort As String = INI_ReadValueFromFile("UDPPassThru", "Port", "", inifile)

            PassThruUDPIP = passThruIP
            PassThruUDPPort = CInt(passThruPort)
        End If


        Logger.WriteDebug("Form1: readIni() reading frequency color values from XML", LogLevel.DebugLevel)
        ' The XML-based settings (frequency colours, ignored band/mode pairs, callsign comment
        ' colours) are loaded after all the INI keys.
        readFrequencyColorXML()

        Logger.WriteDebug("Form1: readIni() reading ignoreSpotBandMode from XML", LogLevel.DebugLevel)
        readIgnoreSpotBandModeXML()
        Logger.WriteDebug("Form1: readIni() reading CallsignCommentColors from XML", LogLevel.DebugLevel)
        readCallsignColorsFromXml()

        'map
        homelocatorLat = weblat
        homelocatorLon = weblon

        'overwrite with locator is present
        If Not String.IsNullOrEmpty(usrLocator) Then
            homelocator = usrLocator
            ' The locator only supplies coordinates when the stored webserver Lat and Lon are both
            ' exactly 0, or both unset (999 after a missing or unparsable value).
            If (homelocatorLat = 0 And homelocatorLon = 0) Or (homelocatorLat = 999 And homelocatorLon = 999) Then
                Dim res As (Double, Double) = helper.LocatorToLatLonCenter(usrLocator)
                homelocatorLat = res.Item1
                homelocatorLon = res.Item2
            End If
        Else
            homelocator = ""
            ' Without a locator, a stored 0 is treated like an unset value and becomes 999. Each
            ' coordinate is checked on its own, so Lat 0 and Lon 12 give 999 and 12.
            If homelocatorLat = 0 Then
                homelocatorLat = 999
            End If
            If homelocatorLon = 0 Then
                homelocatorLon = 999
            End If
        End If

        ' The home icon is updated after the coordinates are final. The map is repainted only when
        ' it is visible, so the new home position shows at once.
        Map.SetHomeIcon()
        If Map.Visible Then Map.Invalidate()

        'PSTRotator
        PSTEnabled = (INI_ReadValueFromFile("PSTRotator", "Enabled", "", inifile) = "1")
        PSTIP = INI_ReadValueFromFile("PSTRotator", "IP", "", inifile)
        PSTPort = INI_ReadValueFromFile("PSTRotator", "Port", "", inifile)
        PSTAutosend = (INI_ReadValueFromFile("PSTRotator", "Autosend", "", inifile) = "1")

        ' These band and mode-group filter flags follow the usual exact "1" rule, so a missing key
        ' turns each one off.
        ShowOnlyCurrentBand = (INI_ReadValueFromFile("Misc", "ShowOnlyCurrentBand", "", inifile) = "1")
        ShowOnlyCurrentModeGroup = (INI_ReadValueFromFile("Misc", "ShowOnlyCurrentModeGroup", "", inifile) = "1")
        ClearOnBandChange = (INI_ReadValueFromFile("Misc", "ClearOnBandChange", "", inifile) = "1")
        ClearOnModeGroupChange = (INI_ReadValueFromFile("Misc", "ClearOnModeGroupChange", "", inifile) = "1")

        'SWL
        SWLEnabled = (INI_ReadValueFromFile("SWL", "Enabled", "", inifile) = "1")

        Dim swlSpotColorStr = INI_ReadValueFromFile("SWL", "SpotColor", "", inifile)

        ' Both branches pass through GetARGBFromValue, so the empty-string default and a
        ' configured value are converted the same way. A configured value must be numeric for
        ' CInt.
        If swlSpotColorStr = "" Then
            SWLSpotColor = CInt(GetARGBFromValue(-10329502))
        Else
            SWLSpotColor = CInt(GetARGBFromValue(CInt(swlSpotColorStr)))
        End If

        ' These three flags record whether the TCI, Telnet and raw groups are hidden.
        gbTCIHidden = (INI_ReadValueFromFile("Misc", "HideTCI", "", inifile) = "1")
        gbTelnetHidden = (INI_ReadValueFromFile("Misc", "HideTelnet", "", inifile) = "1")
        gbRawHidden = (INI_ReadValueFromFile("Misc", "HideRaw", "", inifile) = "1")

        'Autostart SWL Monitoring
        If INI_ReadValueFromFile("SWL", "Autostart", "", inifile) = "1" Then
            SWLAutostart = True
        Else
            SWLAutostart = False
        End If


        'ADIF handling
        Dim QSOImportTypeStr = INI_ReadValueFromFile("QSOImport", "Type", "", inifile)

        'Convert sqlite to log4om since there is only log4om in fact
        If QSOImportTypeStr = "sqlite" Then
            QSOImportTypeStr = "log4om"
            INI_WriteValueToFile("QSOImport", "Type", "log4om", inifile)
        End If

        ' An empty type or "adif" uses the configured ADIF path if that file exists. Otherwise it
        ' falls back to all.adi in the application folder, and only when neither exists does the
        ' import type become "none".
        If String.IsNullOrEmpty(QSOImportTypeStr) Or QSOImportTypeStr = "adif" Then

            'Adif Logfile
            Logger.WriteDebug("readIni() QSO Import Adif used (enabled in settings) or empty type", LogLevel.DebugLevel)
            Dim adifpathstr As String = INI_ReadValueFromFile("QSOImport", "AdifPath", "", inifile)
            Logger.WriteDebug("readIni() Adif filepath from settings: " + adifpathstr, LogLevel.DebugLevel)

            If (Not String.IsNullOrWhiteSpace(adifpathstr) AndAlso File.Exists(adifpathstr)) Then
                AdifPath = adifpathstr
                Logger.WriteDebug("readIni() Adif filepath " & adifpathstr & " found! Using for adif importer", LogLevel.Info)
                QSOImportType = "adif"
            Else
                ' The fallback path is built from StartupPath and is never blank, so the
                ' IsNullOrWhiteSpace test here passes and only File.Exists decides the outcome.
                adifpathstr = Path.Combine(Application.StartupPath, "all.adi")
                If (Not String.IsNullOrWhiteSpace(adifpathstr) AndAlso File.Exists(adifpathstr)) Then

                    Logger.WriteDebug("readIni() Adif file all.adi found in application directory!", LogLevel.Info)
                    AdifPath = adifpathstr
                    QSOImportType = "adif"

                Else
                    Logger.WriteDebug("readIni() No adif file found!", LogLevel.Warn)
                    QSOImportType = "none"
                End If
            End If

        ElseIf QSOImportTypeStr = "log4om" Then
            'Log4OM
            Logger.WriteDebug("readIni() QSO Import Log4OM enabled settings", LogLevel.DebugLevel)
            ' When Log4OMPath is empty, the value under the older SQLitePath key is copied into
            ' Log4OMPath and saved, so the migration happens once.
            Dim log4OMPathFromConfig As String = INI_ReadValueFromFile("QSOImport", "Log4OMPath", "", inifile)
            If String.IsNullOrEmpty(log4OMPathFromConfig) Then
                Dim oldPath = INI_ReadValueFromFile("QSOImport", "SQLitePath", "", inifile)
                If Not String.IsNullOrEmpty(oldPath) Then
                    log4OMPathFromConfig = oldPath
                    INI_WriteValueToFile("QSOImport", "Log4OMPath", log4OMPathFromConfig, inifile)
                End If
            End If

            ' Even after migration, the Log4OM type is accepted only if the file actually exists.
            If Not String.IsNullOrWhiteSpace(log4OMPathFromConfig) AndAlso File.Exists(log4OMPathFromConfig) Then
                QSOImportType = "log4om"
                Log4OMPath = log4OMPathFromConfig
            Else
                Logger.WriteDebug("readIni() Log4OM file not found: " + log4OMPathFromConfig, LogLevel.Warn)
                QSOImportType = "none"
            End If

        ElseIf QSOImportTypeStr = "loghx" Then
            Logger.WriteDebug("readIni() QSO Import LogHX enabled settings", LogLevel.DebugLevel)
            Dim loghxPathStr As String = INI_ReadValueFromFile("QSOImport", "LogHXPath", "", inifile)
            If (Not String.IsNullOrWhiteSpace(loghxPathStr) AndAlso File.Exists(loghxPathStr)) Then
                QSOImportType = "loghx"
                LogHXPath = loghxPathStr
            Else
                Logger.WriteDebug("readIni() LogHX file not found: " + loghxPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If

            ' The table check runs after the file check and can override it. For example, an
            ' existing file with an empty LogHXTable still ends as "none". A set table is stored
            ' even when the file is missing.
            Dim loghxTableStr As String = INI_ReadValueFromFile("QSOImport", "LogHXTable", "", inifile)
            If (Not String.IsNullOrWhiteSpace(loghxTableStr)) Then
                LogHXTable = loghxTableStr
            Else
                Logger.WriteDebug("readIni() LogHX table not configured for file: " + loghxPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "n1mm" Then
            Logger.WriteDebug("readIni() QSO Import N1MM enabled settings", LogLevel.DebugLevel)
            Dim n1mmPathStr As String = INI_ReadValueFromFile("QSOImport", "N1MMPath", "", inifile)
            If (Not String.IsNullOrWhiteSpace(n1mmPathStr) AndAlso File.Exists(n1mmPathStr)) Then
                QSOImportType = "n1mm"
                N1MMPath = n1mmPathStr
            Else
                Logger.WriteDebug("readIni() N1MM file not found: " + n1mmPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If
            ' N1MM needs both an existing file and at least one contest name. The comma-separated
            ' contests are split into N1MMContests, and an empty value forces "none".
            Dim n1mmContestStr As String = INI_ReadValueFromFile("QSOImport", "N1MMContests", "", inifile)
            If (Not String.IsNullOrWhiteSpace(n1mmContestStr)) Then
                N1MMContests = n1mmContestStr.Split(",")
            Else
                Logger.WriteDebug("readIni() N1MM no log selected", LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "swisslog" Then
            ' Swisslog and the single-file sources after it follow one pattern: the path must be
            ' non-blank and the file must exist, otherwise the import type is "none".
            Dim swisslogPathStr As String = INI_ReadValueFromFile("QSOImport", "SwisslogPath", "", inifile)
            If (Not String.IsNullOrWhiteSpace(swisslogPathStr) AndAlso File.Exists(swisslogPathStr)) Then
                QSOImportType = "swisslog"
                SwisslogPath = swisslogPathStr
            Else
                Logger.WriteDebug("readIni() Swisslog file not found: " + swisslogPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "rumlogng" Then
            Dim rumlogngPathStr As String = INI_ReadValueFromFile("QSOImport", "RUMLogNGPath", "", inifile)
            If (Not String.IsNullOrWhiteSpace(rumlogngPathStr) AndAlso File.Exists(rumlogngPathStr)) Then
                QSOImportType = "rumlogng"
                RUMLogNGPath = rumlogngPathStr
            Else
                Logger.WriteDebug("readIni() RUMLogNG file not found: " + rumlogngPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "dxlog" Then
            Dim dxLogPathStr As String = INI_ReadValueFromFile("QSOImport", "DXLogPath", "", inifile)
            If Not String.IsNullOrWhiteSpace(dxLogPathStr) Then
                ' DXLogPath may list several files separated by semicolons. Empty segments are
                ' dropped and missing files filtered out, and the survivors are joined again. For
                ' example, "a.db;;b.db" with only b.db present stores "b.db".
                Dim dxLogPaths As String() = dxLogPathStr.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim validDXLogPaths As List(Of String) = dxLogPaths.Where(Function(f) File.Exists(f)).ToList()
                If validDXLogPaths.Count > 0 Then
                    QSOImportType = "dxlog"
                    DXLogPath = String.Join(";", validDXLogPaths)
                Else
                    Logger.WriteDebug("readIni() DXLog no valid file found in: " + dxLogPathStr, LogLevel.Warn)
                    QSOImportType = "none"
                End If
            Else
                Logger.WriteDebug("readIni() DXLog path empty", LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "twigger" Then
            Dim twiggerPathStr As String = INI_ReadValueFromFile("QSOImport", "TwiggerPath", "", inifile)
            If (Not String.IsNullOrWhiteSpace(twiggerPathStr) AndAlso File.Exists(twiggerPathStr)) Then
                QSOImportType = "twigger"
                TwiggerPath = twiggerPathStr
            Else
                Logger.WriteDebug("readIni() Twigger file not found: " + twiggerPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "qlog" Then
            Dim qlogPathStr As String = INI_ReadValueFromFile("QSOImport", "QLogPath", "", inifile)
            If (Not String.IsNullOrWhiteSpace(qlogPathStr) AndAlso File.Exists(qlogPathStr)) Then
                QSOImportType = "qlog"
                QLogPath = qlogPathStr
            Else
                Logger.WriteDebug("readIni() QLog file not found: " + qlogPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "dxlab" Then
            Dim dxlabPathStr As String = INI_ReadValueFromFile("QSOImport", "DXLabPath", "", inifile)
            If (Not String.IsNullOrWhiteSpace(dxlabPathStr) AndAlso File.Exists(dxlabPathStr)) Then
                QSOImportType = "dxlab"
                DXLabPath = dxlabPathStr
            Else
                Logger.WriteDebug("readIni() DXLab file not found: " + dxlabPathStr, LogLevel.Warn)
                QSOImportType = "none"
            End If
        ElseIf QSOImportTypeStr = "none" Then
            Logger.WriteDebug("readIni() QSO Import disabled via settings", LogLevel.DebugLevel)
            QSOImportType = "none"
        End If
        Logger.WriteDebug("readIni() Finally QSOImportType=" + QSOImportType, LogLevel.Info)

        ' Get worked mode from config and set isCallsignWorked method
        Dim workedTypeStr As String = INI_ReadValueFromFile("QSOImport", "WorkedType", "", inifile)
        ' Empty or "call" selects per-callsign worked checks and "dxcc" selects per-DXCC checks.
        ' Any other value leaves QueryIsWorkedDXCC unchanged.
        If String.IsNullOrEmpty(workedTypeStr) Or workedTypeStr = "call" Then
            QueryIsWorkedDXCC = False
        Else
            If (workedTypeStr = "dxcc") Then
                QueryIsWorkedDXCC = True
            End If
        End If


        Dim colorWorkedStr As String = INI_ReadValueFromFile("QSOImport", "ColorWorked", "", inifile)
        Dim colorNewOneStr As String = INI_ReadValueFromFile("QSOImport", "ColorNewOne", "", inifile)
        Dim colorNewBandStr As String = INI_ReadValueFromFile("QSOImport", "ColorNewBand", "", inifile)
        Dim colorNewBandModeStr As String = INI_ReadValueFromFile("QSOImport", "ColorNewBandMode", "", inifile)

        'default colors
        Dim tmpIntColor As Integer
        ' Each stored colour is a packed ARGB integer passed to Color.FromArgb. An empty or
        ' non-numeric value gives the named default instead.
        If Integer.TryParse(colorWorkedStr, tmpIntColor) Then
            colorWorked = Color.FromArgb(tmpIntColor)
        Else
            colorWorked = Color.MediumSeaGreen
        End If

        If Integer.TryParse(colorNewOneStr, tmpIntColor) Then
            colorNewOne = Color.FromArgb(tmpIntColor)
        Else
            colorNewOne = Color.Red
        End If

        If Integer.TryParse(colorNewBandStr, tmpIntColor) Then
            colorNewBand = Color.FromArgb(tmpIntColor)
        Else
            colorNewBand = Color.IndianRed
        End If
        If Integer.TryParse(colorNewBandModeStr, tmpIntColor) Then
            colorNewBandMode = Color.FromArgb(tmpIntColor)
        Else
            colorNewBandMode = Color.Salmon
        End If

        ' The foreground colours are derived from the final background colours, so they are
        ' computed after all four fallbacks have been applied.
        colorWorkedFG = helper.GetContrastColorSpecial(colorWorked)
        colorNewOneFG = helper.GetContrastColorSpecial(colorNewOne)
        colorNewBandFG = helper.GetContrastColorSpecial(colorNewBand)
        colorNewBandModeFG = helper.GetContrastColorSpecial(colorNewBandMode)


        Dim autoloadstr = INI_ReadValueFromFile("QSOImport", "AutoLoadEnabled", "", inifile)
        If Not String.IsNullOrEmpty(autoloadstr) Then
            Dim parsedBool As Boolean
            ' AutoLoadEnabled accepts "True" or "False" in any letter case through
            ' Boolean.TryParse, and also "1". Every other non-empty value, including "0", turns
            ' reload off.
            If Boolean.TryParse(autoloadstr, parsedBool) Then
                LogAutoReload = parsedBool
            Else
                If autoloadstr = "1" Then
                    LogAutoReload = True
                Else
                    LogAutoReload = False
                End If
            End If
        Else
            LogAutoReload = False
        End If

        Dim autoloadminutes As Integer
        ' Minutes must be between 1 and 1000, otherwise 60 is used. The interval is in
        ' milliseconds: 60 gives 60*60*1000 = 3,600,000, and 1000 gives 60,000,000, which still
        ' fits in an Integer.
        If Integer.TryParse(INI_ReadValueFromFile("QSOImport", "AutoLoadMinutes", "", inifile), autoloadminutes) AndAlso autoloadminutes >= 1 AndAlso autoloadminutes <= 1000 Then
            LogAutoReloadMinutes = autoloadminutes
        Else
            LogAutoReloadMinutes = 60
        End If
        ' The interval is set before Enabled, so the timer starts with the new period when reload
        ' is on.
        logReloadTimer.Interval = LogAutoReloadMinutes * 60 * 1000

        If LogAutoReload Then
            logReloadTimer.Enabled = True
        Else
            logReloadTimer.Enabled = False
        End If


        Dim alarmSoundtypeStr = INI_ReadValueFromFile("Alarm", "Type", "", inifile)
        Dim alarmDXCCStr = INI_ReadValueFromFile("Alarm", "DXCC", "", inifile)
        Dim alarmBandStr = INI_ReadValueFromFile("Alarm", "Band", "", inifile)
        Dim alarmBandModeStr = INI_ReadValueFromFile("Alarm", "BandMode", "", inifile)
        Dim alarmPathStr = INI_ReadValueFromFile("Alarm", "Path", "", inifile)
        Dim alarmNotifyStr = INI_ReadValueFromFile("Alarm", "Notify", "", inifile)


        ' Sound types map to 0 for inbuilt or empty, 1 for custom and 2 for no sound. An
        ' unrecognised string leaves AlarmSoundType as it was.
        If String.IsNullOrEmpty(alarmSoundtypeStr) OrElse alarmSoundtypeStr = "inbuilt" Then
            AlarmSoundType = 0
        ElseIf alarmSoundtypeStr = "custom" Then
            AlarmSoundType = 1
        ElseIf alarmSoundtypeStr = "no" Then
            AlarmSoundType = 2
        End If

        AlarmDXCC = (alarmDXCCStr = "1")
        AlarmBand = (alarmBandStr = "1")
        AlarmBandMode = (alarmBandModeStr = "1")
        AlarmWindowsNotify = (alarmNotifyStr = "1")

        ' The custom sound path is stored as read, with no existence check here.
        AlarmSoundFile = alarmPathStr

        ' Speech is off unless Enabled is "1". The announcement categories default to "1", so each
        ' one is on unless the file sets it to something else.
        SpotSpeechAnnouncer.Enabled = (INI_ReadValueFromFile("TTS", "Enabled", "0", inifile) = "1")
        SpotSpeechAnnouncer.AnnounceNewDxcc = (INI_ReadValueFromFile("TTS", "NewDXCC", "1", inifile) = "1")
        SpotSpeechAnnouncer.AnnounceNewBand = (INI_ReadValueFromFile("TTS", "NewBand", "1", inifile) = "1")
        SpotSpeechAnnouncer.AnnounceNewBandMode = (INI_ReadValueFromFile("TTS", "NewBandMode", "1", inifile) = "1")
        SpotSpeechAnnouncer.AnnounceSpecialCallsignFilter = (INI_ReadValueFromFile("TTS", "SpecialCallsignFilter", "1", inifile) = "1")
        SpotSpeechAnnouncer.AudioOutputId = INI_ReadValueFromFile("TTS", "AudioOutputId", "", inifile)
        Dim ttsVolumeValue As Integer
        ' A missing or non-numeric volume becomes 100, and the value is then clamped to 0..100.
        ' For example, 150 becomes 100 and -5 becomes 0.
        If Not Integer.TryParse(INI_ReadValueFromFile("TTS", "Volume", "100", inifile), ttsVolumeValue) Then ttsVolumeValue = 100
        SpotSpeechAnnouncer.Volume = Math.Max(0, Math.Min(100, ttsVolumeValue))


        Dim alarmnotifyautostr = INI_ReadValueFromFile("Alarm", "NotifyAutoClose", "", inifile)
        Dim NotifyAutoClosevalue As Integer
        ' A missing or non-numeric auto-close value becomes 5.
        If Not Integer.TryParse(alarmnotifyautostr, NotifyAutoClosevalue) Then
            NotifyAutoClosevalue = 5
        End If
        NotifyAutoClose = NotifyAutoClosevalue
        Dim alarmNotifyPos = INI_ReadValueFromFile("Alarm", "NotifyPos", "", inifile)
        ' An empty position becomes "BottomRight". Any other text is stored unchecked.
        If String.IsNullOrEmpty(alarmNotifyPos) Then
            NotifyPos = "BottomRight"
        Else
            NotifyPos = alarmNotifyPos
        End If

        Dim spotlimitstr As String = INI_ReadValueFromFile("Map", "MaxSpots", "", inifile)
        Dim spotlimit As Integer
        ' Out-of-range values are replaced, not clamped. Both 500 and anything below
        ' 10 become 200.
        If Integer.TryParse(spotlimitstr, spotlimit) AndAlso spotlimit <= 200 AndAlso spotlimit >= 10 Then
            MapMaxSpotCount = spotlimit
        Else
            MapMaxSpotCount = 200
        End If

        SkimmerMode = (INI_ReadValueFromFile("Misc", "CWSkimmerMode", "", inifile) = "1")
        SkimmerIgnoreSpotter = (INI_ReadValueFromFile("Misc", "CWSkimmerModeIgnoreSpotter", "", inifile) = "1")

        Dim valueI As Integer
        ' A parsed skimmer time is clamped to the range of the settings form's numeric control, so
        ' the setting can never exceed what that control can show. An unparsable value becomes 0
        ' and is not clamped.
        If Integer.TryParse(INI_ReadValueFromFile("Misc", "CWSkimmerModeTime", "", inifile), valueI) Then
            If valueI < settings.numSkimmerTime.Minimum Then
                valueI = settings.numSkimmerTime.Minimum
            End If
            If valueI > settings.numSkimmerTime.Maximum Then
                valueI = settings.numSkimmerTime.Maximum
            End If
            SkimmerTime = valueI

        Else
            SkimmerTime = 0
        End If

        ' The skimmer frequency uses the same clamp-to-control pattern, with 0 when the value is
        ' missing.
        If Integer.TryParse(INI_ReadValueFromFile("Misc", "CWSkimmerModeFreq", "", inifile), valueI) Then
            If valueI < settings.numSkimmerFreq.Minimum Then
                valueI = settings.numSkimmerFreq.Minimum
            End If
            If valueI > settings.numSkimmerFreq.Maximum Then
                valueI = settings.numSkimmerFreq.Maximum
            End If
            SkimmerFreq = valueI
        Else
            SkimmerFreq = 0
        End If

        ' Maximum spot age is clamped to the settings control's range in the same way, and a
        ' missing value gives 0.
        If Integer.TryParse(INI_ReadValueFromFile("Misc", "MaxSpotAge", "", inifile), valueI) Then
            If valueI < settings.numSpotsMaxAge.Minimum Then
                valueI = settings.numSpotsMaxAge.Minimum
            End If
            If valueI > settings.numSpotsMaxAge.Maximum Then
                valueI = settings.numSpotsMaxAge.Maximum
            End If
            MaxSpotAge = valueI
        Else
            MaxSpotAge = 0
        End If

        PropagationDisabled = (INI_ReadValueFromFile("Map", "PropagationDisabled", "", inifile) = "1")

        Dim MapSpotFontRatioStr = INI_ReadValueFromFile("Map", "SpotFontScale", "", inifile)
        Dim MapSpotRectWidthRatioStr = INI_ReadValueFromFile("Map", "SpotRectWidthScale", "", inifile)
        Dim MapSpotRectHeightRatioStr = INI_ReadValueFromFile("Map", "SpotRectHeightScale", "", inifile)

        Dim valueD As Double
        ' Each map scale ratio is parsed as a Double and clamped to its settings control's Minimum
        ' and Maximum, converted from Decimal. Unparsable text gives 1.0.
        If Double.TryParse(MapSpotFontRatioStr, valueD) Then
            Dim minValue As Double = CDbl(settings.numMapSpotFontScale.Minimum)
            Dim maxValue As Double = CDbl(settings.numMapSpotFontScale.Maximum)
            If valueD < minValue Then valueD = minValue
            If valueD > maxValue Then valueD = maxValue
            MapSpotFontRatio = valueD
        Else
            MapSpotFontRatio = 1.0
        End If

        If Double.TryParse(MapSpotRectWidthRatioStr, valueD) Then
            Dim minValue As Double = CDbl(settings.numMapSpotRectWidthScale.Minimum)
            Dim maxValue As Double = CDbl(settings.numMapSpotRectWidthScale.Maximum)
            If valueD < minValue Then valueD = minValue
            If valueD > maxValue Then valueD = maxValue
            MapSpotRectWidthRatio = valueD
        Else
            MapSpotRectWidthRatio = 1.0
        End If

        If Double.TryParse(MapSpotRectHeightRatioStr, valueD) Then
            Dim minValue As Double = CDbl(settings.numMapSpotRectHeightScale.Minimum)
            Dim maxValue As Double = CDbl(settings.numMapSpotRectHeightScale.Maximum)
            If valueD < minValue Then valueD = minValue
            If valueD > maxValue Then valueD = maxValue
            MapSpotRectHeightRatio = valueD
        Else
            MapSpotRectHeightRatio = 1.0
        End If

        ' The map style configuration is loaded near the end, after the map-related INI values
        ' above have been set.
        LoadMapStyleConfigs()

        ' The donation key check runs last, just before the elapsed time is stopped and logged.
        helper.CheckDonationKey()

        sw.Stop()
        Logger.WriteDebug($"Form1: readIni() End. Took {sw.ElapsedMilliseconds}ms", LogLevel.DebugLevel)

    End Sub

End Class
