' Loads the application's saved settings from the INI file named by Form1.inifile and puts them
' onto this settings form's controls. restoreSavedValues reads each key with an empty default and
' turns "1" into a checked box. It uses fixed fallbacks for empty or unparsable entries and clamps
' numbers to each control's Minimum and Maximum. It fills the combo boxes before selecting saved
' items in them, and it refreshes dependent controls after the values they depend on are set. It
' stores snapshots in the oldTelnetData and oldgbHide* fields, and two helpers open a LogHX Access
' file and an N1MM SQLite database to fill the table and contest lists.
Partial Class settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills every settings control from the INI file, in a fixed order. Helper calls such as
    ''' UpdateHamlibPortEditors, UpdateN1MMTargetUi and UpdateWebGreylineOptionState come after the
    ''' checkboxes and fields they follow. It has one side effect on the file: it migrates the old
    ''' QSOImport SQLitePath entry.
    ''' </summary>
    Private Sub restoreSavedValues()


        'load values from ini file
        ReadDisabledModes()
        ReadDisabledBands()
        ' Each key is read with an empty-string default, so a missing key and an empty entry are
        ' treated the same by every check below.
        Dim tciIP As String = INI_ReadValueFromFile("TCI", "IP", "", Form1.inifile)
        Dim tciPort As String = INI_ReadValueFromFile("TCI", "Port", "", Form1.inifile)
        Dim tciModes As String = INI_ReadValueFromFile("TCI", "Disabled", "", Form1.inifile)
        Dim hidedisabled As String = INI_ReadValueFromFile("Misc", "hidedisabledspots", "", Form1.inifile)
        Dim hideInTaskbar As String = INI_ReadValueFromFile("Misc", "HideInTaskbar", "", Form1.inifile)
        Dim hideonclose As String = INI_ReadValueFromFile("Misc", "HideOnClose", "", Form1.inifile)
        Dim debug As String = INI_ReadValueFromFile("Misc", "Debug", "", Form1.inifile)
        Dim loglevel As String = INI_ReadValueFromFile("Misc", "LogLevel", "", Form1.inifile)
        Dim debugconsole As String = INI_ReadValueFromFile("Misc", "DebugConsole", "", Form1.inifile)
        Dim tcispotcolor As String = INI_ReadValueFromFile("TCI", "SpotColor", "", Form1.inifile)
        Dim tcispottextcolor As String = INI_ReadValueFromFile("TCI", "SpotTextColor", "", Form1.inifile)
        Dim telnetuser As String = INI_ReadValueFromFile("Misc", "TelnetUser", "", Form1.inifile)
        Dim udpIP As String = INI_ReadValueFromFile("UDP", "IP", "", Form1.inifile)
        Dim udpPort As String = INI_ReadValueFromFile("UDP", "Port", "", Form1.inifile)
        Dim udpEnabled As String = INI_ReadValueFromFile("UDP", "Enabled", "", Form1.inifile)
        Dim udpSendAll As String = INI_ReadValueFromFile("UDP", "SendAll", "", Form1.inifile)
        Dim onlyfiltered As String = INI_ReadValueFromFile("TCI", "SendOnlyFiltered", "", Form1.inifile)
        Dim nomodeTCI As String = INI_ReadValueFromFile("TCI", "NoMode", "", Form1.inifile)
        Dim nomodeTCISpotInfo As String = INI_ReadValueFromFile("TCI", "SpotNoMode", "", Form1.inifile)
        Dim nomodeHamlib As String = INI_ReadValueFromFile("Hamlib", "NoMode", "", Form1.inifile)


        Dim webserverIP As String = INI_ReadValueFromFile("Webserver", "IP", "", Form1.inifile)
        Dim webserverPort As String = INI_ReadValueFromFile("Webserver", "Port", "", Form1.inifile)
        Dim webserverEnabled As String = INI_ReadValueFromFile("Webserver", "Enabled", "", Form1.inifile)
        Dim webserverRenderSpots As String = INI_ReadValueFromFile("Webserver", "RenderSpots", "", Form1.inifile)
        Dim webserverRenderGreyline As String = INI_ReadValueFromFile("Webserver", "RenderGreyLine", "", Form1.inifile)
        Dim webserverRenderTwilightLines As String = INI_ReadValueFromFile("Webserver", "RenderTwilightLines", "", Form1.inifile)
        Dim webserverGreylineLegend As String = INI_ReadValueFromFile("Webserver", "GreylineLegend", "", Form1.inifile)
        Dim webserverMap As String = INI_ReadValueFromFile("Webserver", "Map", "", Form1.inifile)
        Dim webserverShowSpotterCountry As String = INI_ReadValueFromFile("Misc", "ShowSpotterCountry", "", Form1.inifile)
        Dim webserverShowQSLUser As String = INI_ReadValueFromFile("Misc", "ShowQSLUser", "", Form1.inifile)
        Dim webserverHideCountryFlag As String = INI_ReadValueFromFile("Misc", "HideCountryFlag", "", Form1.inifile)

        Dim webserverHideOnstartup As String = INI_ReadValueFromFile("Misc", "HideOnStartup", "", Form1.inifile)

        Dim pstRotatorEnabled As String = INI_ReadValueFromFile("PSTRotator", "Enabled", "", Form1.inifile)
        Dim pstRotatorIP As String = INI_ReadValueFromFile("PSTRotator", "IP", "", Form1.inifile)
        Dim pstRotatorPort As String = INI_ReadValueFromFile("PSTRotator", "Port", "", Form1.inifile)
        Dim pstRotatorAutosend As String = INI_ReadValueFromFile("PSTRotator", "Autosend", "", Form1.inifile)

        Dim telnetoutputEnabled As String = INI_ReadValueFromFile("TelnetOutput", "Enabled", "", Form1.inifile)
        Dim telnetoutputPort As String = INI_ReadValueFromFile("TelnetOutput", "Port", "", Form1.inifile)
        Dim telnetoutputIP As String = INI_ReadValueFromFile("TelnetOutput", "IP", "", Form1.inifile)
        Dim forwardto As String = INI_ReadValueFromFile("TelnetOutput", "ForwardTo", "", Form1.inifile)

        ' fill form with saved or default values
        tbTCIIP.Text = tciIP
        ' The TCI port is only applied when isValidPort accepts the text; otherwise numTCIPort
        ' keeps whatever value it already had, and there is no fixed fallback as there is for the
        ' UDP, web and rotator ports.
        If isValidPort(tciPort) Then
            numTCIPort.Value = CInt(tciPort)
        End If

        tbTelnetUser.Text = telnetuser

        ' The grid must be filled before the next line, because that line casts the grid's
        ' DataSource to a DataTable.
        LoadTelnetSettingsDynamically()
        ' DataTable.Copy duplicates both structure and rows, so this snapshot of the telnet
        ' entries as loaded does not change when the user edits the grid.
        oldTelnetData = CType(DataGridViewTelnet.DataSource, DataTable).Copy()

        cbLogLevel.Items.Clear()
        cbLogLevel.Items.AddRange({"All", "Extended", "Info", "Warn", "Error"})
        ' The stored text goes through Logger's parse and name functions, so the selected item is
        ' the name Logger gives the parsed filter rather than the raw INI text.
        cbLogLevel.SelectedItem = Logger.GetOutputFilterName(Logger.ParseOutputFilter(loglevel))

        If debug = "1" Then
            cbDebug.Checked = True
        Else
            cbDebug.Checked = False
        End If

        If debugconsole = "1" Then
            cbDebugConsole.Checked = True
        Else
            cbDebugConsole.Checked = False
        End If

        Dim radioType As String = INI_ReadValueFromFile("General", "RadioType", "", Form1.inifile)
        ' An empty RadioType counts as TCI. Any value other than "TCI", "Hamlib" or "None" leaves
        ' the radio buttons and the two group boxes as they were.
        If String.IsNullOrEmpty(radioType) OrElse radioType = "TCI" Then
            rbRadioTCI.Checked = True
            gbHamlib.Visible = False
            gbTCISettings.Visible = True
        ElseIf radioType = "Hamlib" Then
            rbRadioHamlib.Checked = True
            gbHamlib.Visible = True
            gbTCISettings.Visible = False
        ElseIf radioType = "None" Then
            rbRadioNone.Checked = True
            gbHamlib.Visible = False
            gbTCISettings.Visible = False
        End If


        ' The Hamlib radio, port and baud selections below pick among the combos' items, so this
        ' initialisation is called before them.
        InitializeHamlibValues()

        Dim selectedRadio As String = INI_ReadValueFromFile("Hamlib", "Radio", "", Form1.inifile)
        If Not String.IsNullOrWhiteSpace(selectedRadio) Then
            ' SelectedValue is matched against the combo's value member, so the stored entry is
            ' converted to an Integer first.
            cbHamlibRadio.SelectedValue = CInt(selectedRadio)
        End If

        ' A port that is among the combo's items is selected. Any other text, such as an endpoint
        ' typed by the user, is handed to SetHamlibEndpointText instead of being lost.
        Dim portValue As String = INI_ReadValueFromFile("Hamlib", "Port", "", Form1.inifile)
        If Not String.IsNullOrEmpty(portValue) Then
            If cbHamlibPort.Items.Contains(portValue) Then
                cbHamlibPort.SelectedItem = portValue
            Else
                SetHamlibEndpointText(portValue)
            End If
        End If

        ' A baud rate that is not in the list is still kept as free text; only an empty entry
        ' falls back to 19200.
        Dim baudValue As String = INI_ReadValueFromFile("Hamlib", "Baud", "", Form1.inifile)
        If Not String.IsNullOrEmpty(baudValue) Then
            If cbHamlibBaud.Items.Contains(baudValue) Then
                cbHamlibBaud.SelectedItem = baudValue
            Else
                cbHamlibBaud.Text = baudValue
            End If
        Else
            cbHamlibBaud.Text = "19200"
        End If

        ' Called after both port and baud are set, so the port editors reflect the restored port
        ' value.
        UpdateHamlibPortEditors()


        If nomodeTCI = "1" Then
            cbNoModeTCI.Checked = True
        Else
            cbNoModeTCI.Checked = False
        End If

        If nomodeTCISpotInfo = "1" Then
            cbNoModeTCISpotInfo.Checked = True
        Else
            cbNoModeTCISpotInfo.Checked = False
        End If

        ' The N1MM window signature and classes go into fields rather than controls, and
        ' UpdateN1MMTargetUi runs only after all three are assigned.
        Dim spotToN1mmEnabled As String = INI_ReadValueFromFile("TCI", "SpotClickToN1MM", "", Form1.inifile)
        cbSpotToN1MM.Checked = spotToN1mmEnabled = "1"
        selectedN1MMWindowSignature = INI_ReadValueFromFile("TCI", "N1MMWindowSignature", "", Form1.inifile)
        selectedN1MMWindowClass = INI_ReadValueFromFile("TCI", "N1MMWindowClass", "", Form1.inifile)
        selectedN1MMEditClass = INI_ReadValueFromFile("TCI", "N1MMEditClass", "", Form1.inifile)
        UpdateN1MMTargetUi()


        If nomodeHamlib = "1" Then
            cbNoModeHamlib.Checked = True
        Else
            cbNoModeHamlib.Checked = False
        End If

        Dim tciSend100OnConnect As String = INI_ReadValueFromFile("TCI", "Send100OnConnect", "", Form1.inifile)
        cbTCISend100.Checked = tciSend100OnConnect = "1"


        If hideInTaskbar = "1" Then
            cbHideTaskbar.Checked = True
        Else
            cbHideTaskbar.Checked = False
        End If

        If hideonclose = "1" Then
            cbHideOnClose.Checked = True
        Else
            cbHideOnClose.Checked = False
        End If

        If webserverHideOnstartup = "1" Then
            cbHideStartup.Checked = True
        Else
            cbHideStartup.Checked = False
        End If

        If webserverShowSpotterCountry = "1" Then
            cbShowSpotterCountry.Checked = True
        Else
            cbShowSpotterCountry.Checked = False
        End If

        If webserverShowQSLUser = "1" Then
            cbShowQSLUser.Checked = True
        Else
            cbShowQSLUser.Checked = False
        End If

        If webserverHideCountryFlag = "1" Then
            cbHideCountryFlag.Checked = True
        Else
            cbHideCountryFlag.Checked = False
        End If

        ' The spot colours are held as the decimal text of an ARGB Integer. Assigning the Integer
        ' literal to the String variable stores that decimal text, in the same format a saved
        ' value has.
        If tcispotcolor = "" Then
            tcispotcolor = &HFF004F9D ' = Color.FromArgb(0, 79, 157).ToArgb()
        End If
        tbDefaultSpotColor.Text = tcispotcolor

        ' The text colour default uses Color.White.ToArgb(), which gives the same signed decimal
        ' ARGB text format as the spot colour above.
        If tcispottextcolor = "" Then
            ' white
            tcispottextcolor = Color.White.ToArgb()
        End If
        tbDefaultSpotTextColor.Text = tcispottextcolor


        LoadDataGridViewBandModeColorFromXml()
        LoadIgnoreSpotsBandModeFromXml()
        LoadDisabledSpotterContinents()
        LoadDisabledDXContinents()


        ' The UDP sender falls back to the loopback address and a fixed port. The port fallback
        ' also replaces text that isValidPort rejects, so the CInt below only ever sees the
        ' fallback or validated text.
        If udpIP = "" Then
            udpIP = "127.0.0.1"
        End If

        If udpPort = "" Or isValidPort(udpPort) = False Then
            udpPort = "12060"
        End If

        tbUDPIP.Text = udpIP
        numUDPPort.Value = CInt(udpPort)


        If udpEnabled = "1" Then
            cbEnableUDP.Checked = True
        Else
            cbEnableUDP.Checked = False
        End If

        If udpSendAll = "1" Then
            cbUDPSendAll.Checked = True
        Else
            cbUDPSendAll.Checked = False
        End If

        If onlyfiltered = "1" Then
            cbSendOnlyFiltered1.Checked = True
        Else
            cbSendOnlyFiltered1.Checked = False
        End If


        If webserverEnabled = "1" Then
            cbWebEnabled.Checked = True
        Else
            cbWebEnabled.Checked = False
        End If

        ' An empty web server address falls back to "localhost", while an empty or invalid port
        ' falls back to 8123.
        If webserverIP = "" Then
            tbWebIP.Text = "localhost"
        Else
            tbWebIP.Text = webserverIP
        End If

        If webserverPort = "" Or isValidPort(webserverPort) = False Then
            numWebPort.Value = 8123
        Else
            numWebPort.Value = CInt(webserverPort)
        End If

        If webserverRenderGreyline = "1" Then
            cbWebGreyline.Checked = True
        Else
            cbWebGreyline.Checked = False
        End If

        ' Twilight lines and legend are set before UpdateWebGreylineOptionState, so that call sees
        ' the restored greyline and option states together.
        cbWebTwilightLines.Checked = (webserverRenderTwilightLines = "1")
        cbWebGreylineLegend.Checked = (webserverGreylineLegend = "1")
        UpdateWebGreylineOptionState()

        If webserverRenderSpots = "1" Then
            cbWebSpots.Checked = True
        Else
            cbWebSpots.Checked = False
        End If

        ' SelectedValue is matched against the map combo's value member; "map_marble" is used when
        ' no map is stored.
        If String.IsNullOrEmpty(webserverMap) Then
            comboWebMap.SelectedValue = "map_marble"
        Else
            comboWebMap.SelectedValue = webserverMap
        End If

        Dim webHiresValue As String = INI_ReadValueFromFile("Webserver", "Hires", "", Form1.inifile)
        cbWebHires.Checked = (webHiresValue = "1")

        Dim webEnableISSValue As String = INI_ReadValueFromFile("Webserver", "ISS", "", Form1.inifile)
        cbWebISS.Checked = (webEnableISSValue = "1")

        Dim webEnableBeamValue As String = INI_ReadValueFromFile("Webserver", "Beam", "", Form1.inifile)
        cbWebBeam.Checked = (webEnableBeamValue = "1")

        Dim webEnableAuroraValue As String = INI_ReadValueFromFile("Webserver", "Aurora", "", Form1.inifile)
        cbRenderAurora.Checked = (webEnableAuroraValue = "1")

        ' The zoom control is enabled only with the hires map. The ISS box additionally needs
        ' Misc/EnableISS = "1", and only in that branch is its BackColor changed between black and
        ' gray.
        If cbWebHires.Checked Then
            nupWebZoom.Enabled = True
            If INI_ReadValueFromFile("Misc", "EnableISS", "", Form1.inifile) = "1" Then
                cbWebISS.Enabled = True
                cbWebISS.BackColor = Color.Black
            Else
                cbWebISS.Enabled = False
                cbWebISS.BackColor = Color.Gray
            End If
        Else
            nupWebZoom.Enabled = False
            cbWebISS.Enabled = False
        End If

        Dim webEnableBlobsValue As String = INI_ReadValueFromFile("Webserver", "Blobs", "", Form1.inifile)
        cbWebBlobs.Checked = (webEnableBlobsValue = "1")


        ' Latitude, longitude and zoom are parsed as Double and fall back to 0, 0 and 1 when
        ' parsing fails.
        Dim latStr As String = INI_ReadValueFromFile("Webserver", "Lat", "", Form1.inifile)
        Dim lonStr As String = INI_ReadValueFromFile("Webserver", "Lon", "", Form1.inifile)
        Dim zoomStr As String = INI_ReadValueFromFile("Webserver", "Zoom", "", Form1.inifile)

        Dim parsedLat As Double
        Dim parsedLon As Double
        Dim parsedZoom As Double

        If Double.TryParse(latStr, parsedLat) Then
            nupWebLat.Value = parsedLat
        Else
            nupWebLat.Value = 0.0
        End If

        If Double.TryParse(lonStr, parsedLon) Then
            nupWebLon.Value = parsedLon
        Else
            nupWebLon.Value = 0.0
        End If
        ' After a failed TryParse the out variable stays 0, so a pair where only one side parsed
        ' is checked with 0 for the other side. Any pair IsValidLatLon rejects is reset to 0, 0.
        If Not IsValidLatLon(parsedLat, parsedLon) Then
            nupWebLat.Value = 0.0
            nupWebLon.Value = 0.0
        End If

        If Double.TryParse(zoomStr, parsedZoom) Then
            nupWebZoom.Value = parsedZoom
        Else
            nupWebZoom.Value = 1
        End If

        Dim locatorValue As String = INI_ReadValueFromFile("Misc", "Locator", "", Form1.inifile)
        tbLocator.Text = locatorValue

        ' If Lat/Lon are still 0 but locator is valid, calculate from locator
        If Not String.IsNullOrEmpty(locatorValue) AndAlso (nupWebLat.Value = 0 And nupWebLon.Value = 0) Then
            Dim latLonFromLocator = helper.LocatorToLatLonCenter(locatorValue)
            If helper.IsValidLatLon(latLonFromLocator.Item1, latLonFromLocator.Item2) Then
                nupWebLat.Value = latLonFromLocator.Item1
                nupWebLon.Value = latLonFromLocator.Item2
            Else
                nupWebLat.Value = 0.0
                nupWebLon.Value = 0.0
            End If
        End If


        If pstRotatorEnabled = "1" Then
            cbEnablePST.Checked = True
        Else
            cbEnablePST.Checked = False
        End If

        If pstRotatorIP = "" Then
            tbPSTIP.Text = "127.0.0.1"
        Else
            tbPSTIP.Text = pstRotatorIP
        End If

        ' The rotator address and port follow the same pattern as UDP: loopback for an empty
        ' address, and 12000 for an empty or invalid port.
        If pstRotatorPort = "" Or isValidPort(pstRotatorPort) = False Then
            numPSTPort.Value = 12000
        Else
            numPSTPort.Value = CInt(pstRotatorPort)
        End If

        If pstRotatorAutosend = "1" Then
            cbAZAutosend.Checked = True
        Else
            cbAZAutosend.Checked = False
        End If

        Dim showOnlyCurrentBand As String = INI_ReadValueFromFile("Misc", "ShowOnlyCurrentBand", "", Form1.inifile)
        cbShowOnlyCurrentBand.Checked = (showOnlyCurrentBand = "1")

        Dim showOnlyCurrentModegroup As String = INI_ReadValueFromFile("Misc", "ShowOnlyCurrentModeGroup", "", Form1.inifile)
        cbShowOnlyCurrentModegroup.Checked = (showOnlyCurrentModegroup = "1")

        Dim clearOnBandChange As String = INI_ReadValueFromFile("Misc", "ClearOnBandChange", "", Form1.inifile)
        cbClearOnBandChange.Checked = (clearOnBandChange = "1")

        Dim clearOnModeGroupChange As String = INI_ReadValueFromFile("Misc", "ClearOnModeGroupChange", "", Form1.inifile)
        cbClearOnModeGroupChange.Checked = (clearOnModeGroupChange = "1")

        Dim enableISS As String = INI_ReadValueFromFile("Misc", "EnableISS", "", Form1.inifile)
        cbEnableISS.Checked = (enableISS = "1")

        Dim bSWLenabled As String = INI_ReadValueFromFile("SWL", "Enabled", "", Form1.inifile)
        cbSWLEnabled.Checked = (bSWLenabled = "1")

        ' Like the TCI colours, the default SWL spot colour is stored as the decimal text of an
        ' ARGB Integer.
        Dim swlspotcolor As String = INI_ReadValueFromFile("SWL", "SpotColor", "", Form1.inifile)
        If swlspotcolor = "" Then
            swlspotcolor = &HFF626262
        End If
        tbSWLSpotcolor.Text = swlspotcolor

        Dim swlUseHamBands As String = INI_ReadValueFromFile("SWL", "SpecialHamBands", "", Form1.inifile)
        cbSpecialHamBandsSWL.Checked = (swlUseHamBands = "1")

        ' An empty beam width falls back to 30. Any other text is converted with CInt directly,
        ' without a range check.
        Dim beamWidthValue As String = INI_ReadValueFromFile("Misc", "BeamWidth", "", Form1.inifile)
        If String.IsNullOrEmpty(beamWidthValue) Then
            numBeamWidth.Value = 30
        Else
            numBeamWidth.Value = CInt(beamWidthValue)
        End If

        Dim tickerSpeedValue As String = INI_ReadValueFromFile("Ticker", "Speed", "", Form1.inifile)

        Dim tickerSpeed As Integer
        ' A parsed ticker speed is clamped into the control's range. For example, with Minimum 1
        ' and Maximum 10, a stored 25 is shown as 10.
        If Integer.TryParse(tickerSpeedValue, tickerSpeed) Then
            If tickerSpeed < numTickerSpeed.Minimum Then
                tickerSpeed = numTickerSpeed.Minimum
            End If
            If tickerSpeed > numTickerSpeed.Maximum Then
                tickerSpeed = numTickerSpeed.Maximum
            End If
            numTickerSpeed.Value = tickerSpeed
        Else
            ' When the entry does not parse, Form1.DefaultTickerSpeed is also clamped into the
            ' range. With the same range, a default of 20 would become 10.
            numTickerSpeed.Value = Math.Max(CInt(numTickerSpeed.Minimum), Math.Min(CInt(numTickerSpeed.Maximum), Form1.DefaultTickerSpeed))
        End If
        ' UDP receive and pass-through each have their own loopback and port fallbacks, used only
        ' when the entry is empty.
        Dim udpRXEnabled As String = INI_ReadValueFromFile("UDPRX", "Enabled", "", Form1.inifile)
        cbUDPRXEnabled.Checked = (udpRXEnabled = "1")

        Dim udpRXIP As String = INI_ReadValueFromFile("UDPRX", "IP", "", Form1.inifile)
        If String.IsNullOrEmpty(udpRXIP) Then
            tbUDPRXIP.Text = "127.0.0.1"
        Else
            tbUDPRXIP.Text = udpRXIP
        End If

        Dim udpRXPort As String = INI_ReadValueFromFile("UDPRX", "Port", "", Form1.inifile)
        If String.IsNullOrEmpty(udpRXPort) Then
            numUDPRXPort.Value = 12001
        Else
            numUDPRXPort.Value = CInt(udpRXPort)
        End If

        Dim udppassThrough As String = INI_ReadValueFromFile("UDPPassThru", "Enabled", "", Form1.inifile)
        cbUDPPassThru.Checked = (udppassThrough = "1")

        Dim udpPassThruIP As String = INI_ReadValueFromFile("UDPPassThru", "IP", "", Form1.inifile)
        If String.IsNullOrEmpty(udpPassThruIP) Then
            tbUDPPassThruIP.Text = "127.0.0.1"
        Else
            tbUDPPassThruIP.Text = udpPassThruIP
        End If

        Dim udpPassThruPort As String = INI_ReadValueFromFile("UDPPassThru", "Port", "", Form1.inifile)
        If String.IsNullOrEmpty(udpPassThruPort) Then
            numUDPPassThruPort.Value = 12101
        Else
            numUDPPassThruPort.Value = CInt(udpPassThruPort)
        End If


        ' These three checkboxes are read into the oldgbHide* fields right after being set, so the
        ' fields hold the values as loaded.
        Dim hidetci As String = INI_ReadValueFromFile("Misc", "HideTCI", "", Form1.inifile)
        cbHideTCI.Checked = (hidetci = "1")

        Dim hidetelnet As String = INI_ReadValueFromFile("Misc", "HideTelnet", "", Form1.inifile)
        cbHideTelnet.Checked = (hidetelnet = "1")

        Dim hideraw As String = INI_ReadValueFromFile("Misc", "HideRaw", "", Form1.inifile)
        cbHideRaw.Checked = (hideraw = "1")

        oldgbHideTCI = cbHideTCI.Checked
        oldgbHideTelnet = cbHideTelnet.Checked
        oldgbHideRaw = cbHideRaw.Checked


        If telnetoutputEnabled = "1" Then
            cbEnableTelnetOutput.Checked = True
        Else
            cbEnableTelnetOutput.Checked = False
        End If

        If telnetoutputIP = "" Then
            tbTelnetOutputIP.Text = "127.0.0.1"
        Else
            tbTelnetOutputIP.Text = telnetoutputIP
        End If

        ' For the telnet output port, both a non-numeric entry (CInt throws) and a number outside
        ' the control's range (NumericUpDown.Value throws) end in the catch and fall back to 7300.
        If telnetoutputPort = "" Then
            nupTelnetOutputPort.Value = 7300
        Else
            Try
                nupTelnetOutputPort.Value = CInt(telnetoutputPort)
            Catch ex As Exception
                nupTelnetOutputPort.Value = 7300
            End Try
        End If

        ' An empty or "none" import type selects "none"; any other stored type is applied as the
        ' combo's SelectedValue.
        Dim importType As String = INI_ReadValueFromFile("QSOImport", "Type", "", Form1.inifile)
        If String.IsNullOrEmpty(importType) Or importType = "none" Then
            cbLogImportType.SelectedValue = "none"
        Else
            cbLogImportType.SelectedValue = importType
        End If
        Dim importPath As String = INI_ReadValueFromFile("QSOImport", "AdifPath", "", Form1.inifile)
        tbAdifPath.Text = importPath
        Dim sqlitePath As String = INI_ReadValueFromFile("QSOImport", "SQLitePath", "", Form1.inifile)
        Dim log4OMPath As String = INI_ReadValueFromFile("QSOImport", "Log4OMPath", "", Form1.inifile)
        ' When only the older SQLitePath key is set, its value is copied into Log4OMPath and
        ' written back to the INI file, so merely opening the form changes the file.
        If String.IsNullOrEmpty(log4OMPath) And Not String.IsNullOrEmpty(sqlitePath) Then
            INI_WriteValueToFile("QSOImport", "Log4OMPath", sqlitePath, Form1.inifile)
            log4OMPath = sqlitePath
        End If
        tbLog4OMPath.Text = log4OMPath
        Dim importLogHXPath As String = INI_ReadValueFromFile("QSOImport", "LogHXPath", "", Form1.inifile)
        tbLogHXPath.Text = importLogHXPath
        Dim importLogHXTable As String = INI_ReadValueFromFile("QSOImport", "LogHXTable", "", Form1.inifile)
        cbLogHXTable.Items.Clear()
        ' The table list depends on the LogHX path just read, so the combo is cleared and refilled
        ' on every load.
        Dim liTablenames = GetLogHXTables(importLogHXPath)
        For Each table In liTablenames
            cbLogHXTable.Items.Add(table)
        Next
        ' The stored table is selected only if the database still contains it; otherwise the first
        ' table is chosen, and with no tables nothing is selected.
        If String.IsNullOrEmpty(importLogHXTable) = False AndAlso cbLogHXTable.Items.Contains(importLogHXTable) Then
            cbLogHXTable.SelectedItem = importLogHXTable
        ElseIf cbLogHXTable.Items.Count > 0 Then
            cbLogHXTable.SelectedIndex = 0
        End If
        Dim importN1MMPath As String = INI_ReadValueFromFile("QSOImport", "N1MMPath", "", Form1.inifile)
        tbN1MMPath.Text = importN1MMPath
        ' The contest list is filled only when the N1MM path points to an existing file; otherwise
        ' lbN1MMContests is left as it was.
        If Not String.IsNullOrEmpty(importN1MMPath) AndAlso System.IO.File.Exists(importN1MMPath) Then
            Dim contestsTable As DataTable = LoadN1MMContests(importN1MMPath)
            lbN1MMContests.DataSource = contestsTable
            lbN1MMContests.DisplayMember = "DisplayText"
            lbN1MMContests.ValueMember = "ContestNr"
            ' Binding a DataSource can leave a row selected, so the selection is cleared and only
            ' the stored contests end up selected.
            lbN1MMContests.ClearSelected()
            Dim selectedContestsString = INI_ReadValueFromFile("QSOImport", "N1MMContests", "", Form1.inifile)
            If Not String.IsNullOrEmpty(selectedContestsString) Then
                ' The stored contests are a comma-separated list of ContestNr values, for example
                ' "3,7". Entries are compared as exact strings, so "3, 7" would not select contest
                ' 7.
                Dim selectedContests() As String = selectedContestsString.Split(","c)
                For i As Integer = 0 To lbN1MMContests.Items.Count - 1
                    ' Each item is a DataRowView, not a string
                    Dim itemView = CType(lbN1MMContests.Items(i), DataRowView)
                    Dim contestNr = itemView("ContestNr").ToString()
                    ' Contains on the String array comes from LINQ and uses ordinal string
                    ' equality against each row's ContestNr text.
                    If selectedContests.Contains(contestNr) Then
                        lbN1MMContests.SetSelected(i, True)
                    End If
                Next
            End If
        End If
        Dim importSwisslogPath As String = INI_ReadValueFromFile("QSOImport", "SwisslogPath", "", Form1.inifile)
        tbSwisslogPath.Text = importSwisslogPath
        Dim importRumlogngPath As String = INI_ReadValueFromFile("QSOImport", "RUMLogNGPath", "", Form1.inifile)
        tbRUMLogNGPath.Text = importRumlogngPath
        Dim importDXLogPath As String = INI_ReadValueFromFile("QSOImport", "DXLogPath", "", Form1.inifile)
        tbDXLogPath.Text = importDXLogPath
        Dim importTwiggerPath As String = INI_ReadValueFromFile("QSOImport", "TwiggerPath", "", Form1.inifile)
        tbTwiggerPath.Text = importTwiggerPath

        Dim importQLogPath As String = INI_ReadValueFromFile("QSOImport", "QLogPath", "", Form1.inifile)
        tbQLogPath.Text = importQLogPath

        Dim importDXLabPath As String = INI_ReadValueFromFile("QSOImport", "DXLabPath", "", Form1.inifile)
        tbDXLabPath.Text = importDXLabPath


        ' An empty value or "call" selects worked-by-call, and "dxcc" selects worked-by-DXCC; any
        ' other value changes neither radio button.
        Dim workedType As String = INI_ReadValueFromFile("QSOImport", "WorkedType", "", Form1.inifile)
        If String.IsNullOrEmpty(workedType) Or workedType = "call" Then
            rbWorkedCall.Checked = True
        ElseIf workedType = "dxcc" Then
            rbWorkedDXCC.Checked = True
        End If

        Dim colorWorkedStr As String = INI_ReadValueFromFile("QSOImport", "ColorWorked", "", Form1.inifile)
        Dim colorNewOneStr As String = INI_ReadValueFromFile("QSOImport", "ColorNewOne", "", Form1.inifile)
        Dim colorNewBandStr As String = INI_ReadValueFromFile("QSOImport", "ColorNewBand", "", Form1.inifile)
        Dim colorNewBandModeStr As String = INI_ReadValueFromFile("QSOImport", "ColorNewBandMode", "", Form1.inifile)

        ' Each colour is stored as an ARGB Integer. If the entry parses, it is converted again
        ' with CInt; if not, the named colour after it is used.
        Dim colorWorked As Color = If(Integer.TryParse(colorWorkedStr, Nothing), Color.FromArgb(CInt(colorWorkedStr)), Color.MediumSeaGreen)
        Dim colorNewOne As Color = If(Integer.TryParse(colorNewOneStr, Nothing), Color.FromArgb(CInt(colorNewOneStr)), Color.Red)
        Dim colorNewBand As Color = If(Integer.TryParse(colorNewBandStr, Nothing), Color.FromArgb(CInt(colorNewBandStr)), Color.IndianRed)
        Dim colorNewBandMode As Color = If(Integer.TryParse(colorNewBandModeStr, Nothing), Color.FromArgb(CInt(colorNewBandModeStr)), Color.Salmon)

        lblColorWorked.BackColor = colorWorked
        lblColorNewOne.BackColor = colorNewOne
        lblColorNewBand.BackColor = colorNewBand
        lblColorNewBandMode.BackColor = colorNewBandMode

        Dim autoLoadEnabled As String = INI_ReadValueFromFile("QSOImport", "AutoLoadEnabled", "", Form1.inifile)
        If Not String.IsNullOrEmpty(autoLoadEnabled) Then
            Dim parsedBool As Boolean
            ' The flag accepts "True"/"False" in any case through Boolean.TryParse, as well as
            ' "1". Any other non-empty text unchecks the box.
            If Boolean.TryParse(autoLoadEnabled, parsedBool) Then
                cbAutoReloadLog.Checked = parsedBool
            ElseIf autoLoadEnabled = "1" Then
                cbAutoReloadLog.Checked = True
            Else
                cbAutoReloadLog.Checked = False
            End If
        Else
            cbAutoReloadLog.Checked = False ' Standardwert
        End If

        Dim autoLoadMinutesStr As String = INI_ReadValueFromFile("QSOImport", "AutoLoadMinutes", "", Form1.inifile)
        Dim autoLoadMinutes As Integer
        ' A parsed reload interval is clamped into numLogReloadMinutes' range; anything
        ' unparsable, empty included, gives 60.
        If Integer.TryParse(autoLoadMinutesStr, autoLoadMinutes) Then
            If autoLoadMinutes < numLogReloadMinutes.Minimum Then
                autoLoadMinutes = numLogReloadMinutes.Minimum
            End If
            If autoLoadMinutes > numLogReloadMinutes.Maximum Then
                autoLoadMinutes = numLogReloadMinutes.Maximum
            End If
            numLogReloadMinutes.Value = autoLoadMinutes
        Else
            numLogReloadMinutes.Value = 60 ' Standardwert
        End If

        Dim alarmType As String = INI_ReadValueFromFile("Alarm", "Type", "", Form1.inifile)
        Dim alarmDXCCEnabled As String = INI_ReadValueFromFile("Alarm", "DXCC", "", Form1.inifile)
        Dim alarmBandEnabled As String = INI_ReadValueFromFile("Alarm", "Band", "", Form1.inifile)
        Dim alarmBandModeEnabled As String = INI_ReadValueFromFile("Alarm", "BandMode", "", Form1.inifile)
        Dim alarmCustomSoundPath As String = INI_ReadValueFromFile("Alarm", "Path", "", Form1.inifile)
        Dim alarmNotifyEnabled As String = INI_ReadValueFromFile("Alarm", "Notify", "", Form1.inifile)
        ' An empty value or "inbuilt" selects the built-in sound; any value other than "custom" or
        ' "no" leaves the three radio buttons untouched.
        If String.IsNullOrEmpty(alarmType) OrElse alarmType = "inbuilt" Then
            rbAlarmInbuiltSound.Checked = True
        ElseIf alarmType = "custom" Then
            rbAlarmCustomSound.Checked = True
        ElseIf alarmType = "no" Then
            rbAlarmNoSound.Checked = True
        End If
        cbAlarmDXCC.Checked = (alarmDXCCEnabled = "1")
        cbAlarmBand.Checked = (alarmBandEnabled = "1")
        cbAlarmBandMode.Checked = (alarmBandModeEnabled = "1")

        ' ToggleOverlay gets False only when all three alarm triggers are off. One checked trigger
        ' is enough to pass True for pnlAlarmSettings.
        If cbAlarmDXCC.Checked = False And cbAlarmBand.Checked = False And cbAlarmBandMode.Checked = False Then
            ToggleOverlay(False, pnlAlarmSettings, overlayDisableAlarmSettings)
        Else
            ToggleOverlay(True, pnlAlarmSettings, overlayDisableAlarmSettings)
        End If
        cbAlarmNotify.Checked = (alarmNotifyEnabled = "1")
        tbAlarmCustomSound.Text = alarmCustomSoundPath

        ' The notify position is matched against each radio button's Tag, ignoring case, with
        ' "BottomRight" when nothing is stored.
        Dim selectedPos = INI_ReadValueFromFile("Alarm", "NotifyPos", "", Form1.inifile)
        If String.IsNullOrEmpty(selectedPos) Then
            selectedPos = "BottomRight"
        End If

        ' The first button whose Tag matches is checked and the loop stops. If no Tag matches,
        ' this loop checks none of them.
        For Each rb As RadioButton In pnlNotifySettings.Controls.OfType(Of RadioButton)()
            If rb.Tag IsNot Nothing AndAlso String.Equals(rb.Tag.ToString(), selectedPos, StringComparison.OrdinalIgnoreCase) Then
                rb.Checked = True
                Exit For
            End If
        Next

        Dim selectedAutoClose As Integer
        If Not Integer.TryParse(INI_ReadValueFromFile("Alarm", "NotifyAutoClose", "", Form1.inifile), selectedAutoClose) Then
            ' fallback, falls noch alter Eintrag oder Leerwert
            selectedAutoClose = 5
        End If

        ' Sicherstellen, daß Wert im erlaubten Bereich liegt
        numNotifyAutoclose.Value = Math.Max(numNotifyAutoclose.Minimum, Math.Min(numNotifyAutoclose.Maximum, selectedAutoClose))

        ' The overlays for the custom sound and notify panels follow the radio button and checkbox
        ' just restored, so they must come after those lines.
        If rbAlarmCustomSound.Checked Then
            ToggleOverlay(True, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        Else
            ToggleOverlay(False, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        End If

        If cbAlarmNotify.Checked Then
            ToggleOverlay(True, pnlNotifySettings, overlayDisableNotifySettings)
        Else
            ToggleOverlay(False, pnlNotifySettings, overlayDisableNotifySettings)
        End If

        LoadMapStyles()

        cbTelnetSpotForwardTo.SelectedItem = forwardto

        cbTelnetOutputRaw.Checked = (INI_ReadValueFromFile("TelnetOutput", "Raw", "", Form1.inifile) = "1")
        Dim telnetOutputNoLogin As String = INI_ReadValueFromFile("TelnetOutput", "NoLogin", "", Form1.inifile)
        cbTelnetOutputNoLogin.Checked = (telnetOutputNoLogin = "1")

        Dim maxspots As Integer
        If Integer.TryParse(INI_ReadValueFromFile("Map", "MaxSpots", "", Form1.inifile), maxspots) Then
            ' Unlike the clamped values, an out-of-range count is not pulled to the nearest bound:
            ' a stored 5 or 500 both become 200, and only 10 to 200 is taken as is.
            If maxspots <= 200 AndAlso maxspots >= 10 Then
                numMaxSpots.Value = maxspots
            Else
                numMaxSpots.Value = 200
            End If

        Else
            numMaxSpots.Value = 200
        End If


        Dim cwSkimmerMode = INI_ReadValueFromFile("Misc", "CWSkimmerMode", "", Form1.inifile) = "1"

        cbCWSkimmermode.Checked = cwSkimmerMode
        cbCWSkimmerIgnoreSpotter.Checked = (INI_ReadValueFromFile("Misc", "CWSkimmerModeIgnoreSpotter", "", Form1.inifile) = "1")

        Dim cwSkimmerTime As Integer

        ' Skimmer time and frequency are clamped into their controls' ranges when they parse and
        ' set to 0 otherwise.
        If Integer.TryParse(INI_ReadValueFromFile("Misc", "CWSkimmerModeTime", "", Form1.inifile), cwSkimmerTime) Then
            If cwSkimmerTime < numSkimmerTime.Minimum Then cwSkimmerTime = numSkimmerTime.Minimum
            If cwSkimmerTime > numSkimmerTime.Maximum Then cwSkimmerTime = numSkimmerTime.Maximum
            numSkimmerTime.Value = cwSkimmerTime
        Else
            numSkimmerTime.Value = 0
        End If

        Dim cwSkimmerFreq As Integer

        If Integer.TryParse(INI_ReadValueFromFile("Misc", "CWSkimmerModeFreq", "", Form1.inifile), cwSkimmerFreq) Then
            If cwSkimmerFreq < numSkimmerFreq.Minimum Then cwSkimmerFreq = numSkimmerFreq.Minimum
            If cwSkimmerFreq > numSkimmerFreq.Maximum Then cwSkimmerFreq = numSkimmerFreq.Maximum
            numSkimmerFreq.Value = cwSkimmerFreq
        Else
            numSkimmerFreq.Value = 0
        End If

        ' The maximum spot age follows the same clamp-or-zero pattern.
        Dim maxSpotAge As Integer
        If Integer.TryParse(INI_ReadValueFromFile("Misc", "MaxSpotAge", "", Form1.inifile), maxSpotAge) Then
            If maxSpotAge < numSpotsMaxAge.Minimum Then maxSpotAge = numSpotsMaxAge.Minimum
            If maxSpotAge > numSpotsMaxAge.Maximum Then maxSpotAge = numSpotsMaxAge.Maximum
            numSpotsMaxAge.Value = maxSpotAge
        Else
            numSpotsMaxAge.Value = 0
        End If

        Dim propDisabledStr As String = INI_ReadValueFromFile("Map", "PropagationDisabled", "", Form1.inifile)
        cbPropagationDisabled.Checked = (propDisabledStr = "1")

        Dim spotFontScaleStr As String = INI_ReadValueFromFile("Map", "SpotFontScale", "", Form1.inifile)
        Dim spotRectWidthScaleStr As String = INI_ReadValueFromFile("Map", "SpotRectWidthScale", "", Form1.inifile)
        Dim spotRectHeightScaleStr As String = INI_ReadValueFromFile("Map", "SpotRectHeightScale", "", Form1.inifile)

        Dim spotFontScale As Double, spotRectWidthScale As Double, spotRectHeightScale As Double

        ' The three map scale factors are parsed as Double, compared with the Decimal bounds
        ' converted to Double, clamped, and default to 1 when they do not parse.
        If Double.TryParse(spotFontScaleStr, spotFontScale) Then
            If spotFontScale < CDbl(numMapSpotFontScale.Minimum) Then spotFontScale = CDbl(numMapSpotFontScale.Minimum)
            If spotFontScale > CDbl(numMapSpotFontScale.Maximum) Then spotFontScale = CDbl(numMapSpotFontScale.Maximum)
            numMapSpotFontScale.Value = spotFontScale
        Else
            numMapSpotFontScale.Value = 1
        End If
        If Double.TryParse(spotRectWidthScaleStr, spotRectWidthScale) Then
            If spotRectWidthScale < CDbl(numMapSpotRectWidthScale.Minimum) Then spotRectWidthScale = CDbl(numMapSpotRectWidthScale.Minimum)
            If spotRectWidthScale > CDbl(numMapSpotRectWidthScale.Maximum) Then spotRectWidthScale = CDbl(numMapSpotRectWidthScale.Maximum)
            numMapSpotRectWidthScale.Value = spotRectWidthScale
        Else
            numMapSpotRectWidthScale.Value = 1
        End If
        If Double.TryParse(spotRectHeightScaleStr, spotRectHeightScale) Then
            If spotRectHeightScale < CDbl(numMapSpotRectHeightScale.Minimum) Then spotRectHeightScale = CDbl(numMapSpotRectHeightScale.Minimum)
            If spotRectHeightScale > CDbl(numMapSpotRectHeightScale.Maximum) Then spotRectHeightScale = CDbl(numMapSpotRectHeightScale.Maximum)
            numMapSpotRectHeightScale.Value = spotRectHeightScale
        Else
            numMapSpotRectHeightScale.Value = 1
        End If
    End Sub

    ''' <summary>
    ''' Log tables of a LogHX database (Access file, one table per log); empty when the file is
    ''' missing or cannot be opened.
    ''' </summary>
    Private Function GetLogHXTables(mdbFilePath As String) As List(Of String)
        Dim names As New List(Of String)
        ' An empty path returns the empty list before any connection is attempted.
        If String.IsNullOrEmpty(mdbFilePath) OrElse Not System.IO.File.Exists(mdbFilePath) Then Return names
        Try
            ' Opens the file through the Jet 4.0 OLE DB provider, which must be available to the
            ' running process; the Using block closes the connection on every path.
            Using conn As New System.Data.OleDb.OleDbConnection($"Provider=Microsoft.Jet.OLEDB.4.0;Data Source={mdbFilePath};Persist Security Info=False;")
                conn.Open()
                ' The four restrictions are catalog, schema, table name and table type. Only the
                ' type is set, to "TABLE", which leaves out system tables and views.
                For Each row As DataRow In conn.GetSchema("Tables", {Nothing, Nothing, Nothing, "TABLE"}).Rows
                    names.Add(row("TABLE_NAME").ToString())
                Next
            End Using
        Catch ex As Exception
            ' On failure the exception is logged at Warn rather than raised. Any names added
            ' before the failure are still returned.
            Logger.WriteDebug("settings: GetLogHXTables() failed. ex=" & ex.Message, LogLevel.Warn)
        End Try
        Return names
    End Function

    ''' <summary>
    ''' Contests of an N1MM Logger+ database: each ContestNR of its DXLOG table with its QSO count,
    ''' as rows ContestNr / DisplayText for the contest list.
    ''' </summary>
    Private Function LoadN1MMContests(sqliteFilePath As String) As DataTable
        ' The two columns are created before the Try, so the caller can always bind DisplayMember
        ' and ValueMember to them, even when the database cannot be read.
        Dim table As New DataTable()
        table.Columns.Add("ContestNr", GetType(Integer))
        table.Columns.Add("DisplayText", GetType(String))
        Try
            ' The database is opened read-only with SQLite version 3 through System.Data.SQLite.
            Using conn As New System.Data.SQLite.SQLiteConnection($"Data Source={sqliteFilePath};Version=3;Read Only=True;")
                conn.Open()
                ' One row per contest number with its number of log rows, in ascending contest
                ' order.
                Using cmd As New System.Data.SQLite.SQLiteCommand("SELECT ContestNR, COUNT(*) FROM DXLOG GROUP BY ContestNR ORDER BY ContestNR", conn)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            ' For example, ContestNR 3 with 120 log rows gives the row (3,
                            ' "Contest 3 (120 QSOs)"). COUNT(*) is read as Int64.
                            table.Rows.Add(reader.GetInt32(0), $"Contest {reader.GetInt32(0)} ({reader.GetInt64(1)} QSOs)")
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Errors are logged at Warn, and the table is returned with whatever rows were read up
            ' to that point.
            Logger.WriteDebug("settings: LoadN1MMContests() failed. ex=" & ex.Message, LogLevel.Warn)
        End Try
        Return table
    End Function

End Class
