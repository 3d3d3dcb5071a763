' Reads every control of the settings dialog and writes its value into the INI file named by
' Form1.inifile, section by section, and hands several lists to the class's own XML and settings
' save routines. Along the way it compares new values with the class's old* fields to set Form1's
' restart flags for Hamlib, TCI, telnet and telnet output, and copies a few options straight into
' Form1 fields. Checks are mixed in with the writes: on an invalid address, port, path or
' selection it shows a message and returns False at once, and it returns True only after the last
' write. Nothing is rolled back, so every value written before a failing check stays in the file.
Partial Public Class settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' With no declared return type the function returns Object, holding False after a validation
    ''' message or a failed telnet save and True at the end. A caller has to treat False as "not
    ''' fully saved", because part of the INI may already hold the new values by then.
    ''' </summary>
    Private Function saveMySettings()
        ' The elapsed time goes into the log in two places: the warning when the telnet save fails
        ' and the completion message at the end.
        Dim sw = Stopwatch.StartNew()
        Logger.WriteDebug("settings: saveMySettings() start", LogLevel.Info)

        ' save settings from GUI in file
        Dim tciip As String = tbTCIIP.Text
        ' NumericUpDown.Value is a Decimal, so its ToString always gives digits (for example
        ' "50001"), and the empty-port test further down never fires for this value.
        Dim tciPort As String = numTCIPort.Value.ToString
        Dim udpIP As String = tbUDPIP.Text
        Dim udpPort As String = numUDPPort.Value.ToString

        ' The TelnetUser field is assigned and written before any validation, so it keeps its new
        ' value even when the function later returns False.
        TelnetUser = tbTelnetUser.Text
        helper.INI_WriteValueToFile("Misc", "TelnetUser", TelnetUser, Form1.inifile)

        ' Radio settings

        Dim radioType As String = "TCI"

        ' If none of the three radio buttons is checked, radioType keeps its initial "TCI". That
        ' value then decides whether the TCI checks below run.
        If rbRadioTCI.Checked = True Then
            radioType = "TCI"
        ElseIf rbRadioHamlib.Checked = True Then
            radioType = "Hamlib"
        ElseIf rbRadioNone.Checked = True Then
            radioType = "None"
        End If

        helper.INI_WriteValueToFile("General", "RadioType", radioType, Form1.inifile)
        ' The null-conditional operator yields Nothing when no radio model is selected, so this
        ' call is reached with Nothing rather than throwing.
        helper.INI_WriteValueToFile("Hamlib", "Radio", cbHamlibRadio.SelectedValue?.ToString(), Form1.inifile)
        helper.INI_WriteValueToFile("Hamlib", "Port", GetHamlibEndpointText(), Form1.inifile)
        helper.INI_WriteValueToFile("Hamlib", "Baud", cbHamlibBaud.Text, Form1.inifile)

        ' The flag is raised only on a switch into Hamlib. Switching away from Hamlib leaves
        ' restartHamlib as it already was.
        If radioType <> oldRadioType And radioType = "Hamlib" Then
            Form1.restartHamlib = True
        End If

        ' In a VB string comparison Nothing counts as "", so with no model selected and an empty
        ' oldHamlibRadio this part is False. Any change of model, endpoint or baud forces a
        ' restart, even when Hamlib is not the chosen radio type.
        If cbHamlibRadio.SelectedValue?.ToString() <> oldHamlibRadio Or GetHamlibEndpointText() <> oldHamlibPort Or cbHamlibBaud.Text <> oldHamlibBaud Then
            Form1.restartHamlib = True
        End If

        If cbNoModeHamlib.Checked Then
            helper.INI_WriteValueToFile("Hamlib", "NoMode", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Hamlib", "NoMode", "0", Form1.inifile)
        End If


        ' The TCI address and port are checked only when TCI is the chosen radio type. They are
        ' still written below in every case, so an invalid TCI address can be saved while Hamlib
        ' or None is selected.
        If radioType = "TCI" Then
            If tciip = "" Or tciPort = "" Then
                MsgBox("Please enter IP address and port for TCI connection")
                Return False
            End If
            If IsIPAddressValid(tciip) = False Then
                MsgBox("IP for TCI " & tciip & " is not valid!")
                Return False
            End If
            If isValidPort(tciPort) = False Then
                MsgBox("Port TCI " & tciPort & " is not valid!")
                Return False
            End If
        End If
        ' save settings in ini
        helper.INI_WriteValueToFile("TCI", "IP", tciip, Form1.inifile)
        helper.INI_WriteValueToFile("TCI", "Port", tciPort, Form1.inifile)
        helper.INI_WriteValueToFile("TCI", "SpotColor", tbDefaultSpotColor.Text, Form1.inifile)
        helper.INI_WriteValueToFile("TCI", "SpotTextColor", tbDefaultSpotTextColor.Text, Form1.inifile)
        helper.INI_WriteValueToFile("TCI", "Send100OnConnect", If(cbTCISend100.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("TCI", "SpotClickToN1MM", If(cbSpotToN1MM.Checked, "1", "0"), Form1.inifile)

        ' The three N1MM window identifiers come from class fields, not from controls, so they are
        ' written exactly as they were last chosen in the dialog.
        helper.INI_WriteValueToFile("TCI", "N1MMWindowSignature", selectedN1MMWindowSignature, Form1.inifile)
        helper.INI_WriteValueToFile("TCI", "N1MMWindowClass", selectedN1MMWindowClass, Form1.inifile)
        helper.INI_WriteValueToFile("TCI", "N1MMEditClass", selectedN1MMEditClass, Form1.inifile)

        ' Besides the INI, these values and the two NoMode flags below are pushed into Form1's
        ' fields during the save.
        Form1.SpotClickToN1MM = cbSpotToN1MM.Checked
        Form1.SpotClickToN1MMWindowSignature = selectedN1MMWindowSignature
        Form1.SpotClickToN1MMWindowClass = selectedN1MMWindowClass
        Form1.SpotClickToN1MMEditClass = selectedN1MMEditClass

        If cbNoModeTCI.Checked Then
            helper.INI_WriteValueToFile("TCI", "NoMode", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("TCI", "NoMode", "0", Form1.inifile)
        End If

        Form1.TCINoMode = cbNoModeTCI.Checked

        If cbNoModeTCISpotInfo.Checked Then
            helper.INI_WriteValueToFile("TCI", "SpotNoMode", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("TCI", "SpotNoMode", "0", Form1.inifile)
        End If

        Form1.TCISpotNoMode = cbNoModeTCISpotInfo.Checked

        ' SendOnlyFiltered only goes to the INI; unlike the NoMode flags it is not copied into a
        ' Form1 field here.
        If cbSendOnlyFiltered1.Checked Then
            helper.INI_WriteValueToFile("TCI", "SendOnlyFiltered", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("TCI", "SendOnlyFiltered", "0", Form1.inifile)
        End If

        ' Save telnet settings

        DataGridViewTelnet.EndEdit()
        BindingContext(DataGridViewTelnet.DataSource).EndCurrentEdit()
        ' EndEdit commits the cell still being edited and EndCurrentEdit the row's edit to the
        ' table; without them the copy would miss the last keystrokes. The copy gives a snapshot
        ' that is separate from the grid's bound table.
        Dim newTelnetData As DataTable = CType(DataGridViewTelnet.DataSource, DataTable).Copy()

        ' use dynamic settings instead of restarting telnet on each modification for better handling of active rbn, dxc and pskr connections
        ' ==> Do not restart telnet connections if settings are the same, but just update the function variables
        If CompareDataTables(oldTelnetData, newTelnetData) = False Then

            Form1.telnetNeedsRestart = True
            Logger.WriteDebug("settings: saveMySettings() telnet table changed - saving dynamic telnet settings", LogLevel.Info)
            ' If the dynamic save fails, the function leaves here before any misc, UDP, webserver
            ' or import settings are written.
            If SaveTelnetSettingsDynamically() = False Then
                Logger.WriteDebug($"settings: saveMySettings() SaveTelnetSettingsDynamically() failed after {sw.ElapsedMilliseconds}ms", LogLevel.Warn)
                Return False
            End If
            ' Loading runs only after a successful save, so it reads back the table just written.
            LoadTelnetSettingsDynamically()
        Else
            Form1.telnetNeedsRestart = False
        End If

        ' save misc settings
        If cbDebug.Checked Then
            helper.INI_WriteValueToFile("Misc", "Debug", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "Debug", "0", Form1.inifile)
        End If
        ' The log level is stored as the combo box's display text, not as an index.
        helper.INI_WriteValueToFile("Misc", "LogLevel", cbLogLevel.Text, Form1.inifile)

        If cbDebugConsole.Checked Then
            helper.INI_WriteValueToFile("Misc", "DebugConsole", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "DebugConsole", "0", Form1.inifile)
        End If

        If cbHideTaskbar.Checked Then
            helper.INI_WriteValueToFile("Misc", "HideInTaskbar", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "HideInTaskbar", "0", Form1.inifile)
        End If

        If cbHideOnClose.Checked Then
            helper.INI_WriteValueToFile("Misc", "HideOnClose", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "HideOnClose", "0", Form1.inifile)
        End If

        If cbShowSpotterCountry.Checked Then
            helper.INI_WriteValueToFile("Misc", "ShowSpotterCountry", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "ShowSpotterCountry", "0", Form1.inifile)
        End If

        If cbShowQSLUser.Checked Then
            helper.INI_WriteValueToFile("Misc", "ShowQSLUser", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "ShowQSLUser", "0", Form1.inifile)
        End If

        If cbHideCountryFlag.Checked Then
            helper.INI_WriteValueToFile("Misc", "HideCountryFlag", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "HideCountryFlag", "0", Form1.inifile)
        End If

        If cbShowOnlyCurrentBand.Checked Then
            helper.INI_WriteValueToFile("Misc", "ShowOnlyCurrentBand", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "ShowOnlyCurrentBand", "0", Form1.inifile)
        End If

        If cbShowOnlyCurrentModegroup.Checked Then
            helper.INI_WriteValueToFile("Misc", "ShowOnlyCurrentModeGroup", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "ShowOnlyCurrentModeGroup", "0", Form1.inifile)
        End If
        helper.INI_WriteValueToFile("Misc", "ClearOnBandChange", If(cbClearOnBandChange.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Misc", "ClearOnModeGroupChange", If(cbClearOnModeGroupChange.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Misc", "EnableISS", If(cbEnableISS.Checked, "1", "0"), Form1.inifile)

        ' TCI is restarted when the address or port differs from the old values or when the
        ' previous radio type was not TCI. Example: oldRadioType "Hamlib" and the new type "None"
        ' still set restartTCI to True.
        If oldTCIIP <> tbTCIIP.Text Or oldTCIPort <> numTCIPort.Value.ToString Or oldRadioType <> "TCI" Then
            Form1.restartTCI = True
        Else
            Form1.restartTCI = False
        End If

        ' Decimal values from the NumericUpDown controls are passed to the writer as they are,
        ' here and in later calls.
        helper.INI_WriteValueToFile("Misc", "BeamWidth", numBeamWidth.Value, Form1.inifile)

        helper.INI_WriteValueToFile("Ticker", "Speed", numTickerSpeed.Value, Form1.inifile)

        ' This call and the six list saves below run before the UDP, webserver, rotator and import
        ' checks, so they are persisted even if one of those checks fails.
        SaveTextToSpeechSettings()


        If cbHideStartup.Checked Then
            helper.INI_WriteValueToFile("Misc", "HideOnStartup", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Misc", "HideOnStartup", "0", Form1.inifile)
        End If

        SaveDataGridViewBandModeColorToXml()
        SaveDataGridViewIgnoreSpotsToXML()
        SaveDisabledModesAndBands()
        SaveDataGridViewCallsignColorToXml()
        SaveDisabledSpotterContinents()
        SaveDisabledDXContinents()

        ' save UDP broadcast settings
        If cbEnableUDP.Checked Then
            If IsIPAddressValid(udpIP) = False Then
                MsgBox("IP for UDP " & udpIP & " is not valid!")
                Return False
            End If
            If isValidPort(udpPort) = False Then
                MsgBox("Port UDP " & udpPort & " is not valid!")
                Return False
            End If
            helper.INI_WriteValueToFile("UDP", "Enabled", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("UDP", "Enabled", "0", Form1.inifile)
        End If
        helper.INI_WriteValueToFile("UDP", "IP", udpIP, Form1.inifile)
        helper.INI_WriteValueToFile("UDP", "Port", udpPort, Form1.inifile)

        If cbUDPSendAll.Checked Then
            helper.INI_WriteValueToFile("UDP", "SendAll", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("UDP", "SendAll", "0", Form1.inifile)
        End If
        ' save webserver settings
        Dim webSrvIP = tbWebIP.Text
        Dim webSrvPort = numWebPort.Value.ToString()
        If cbWebEnabled.Checked Then
            ' Unlike the other endpoints, the webserver accepts a hostname as well as an IP
            ' address.
            If IsValidIpAddressOrHostname(webSrvIP) = False Then
                MsgBox("IP/hostname for Webserver " & webSrvIP & " is not valid!")
                Return False
            End If
            If isValidPort(webSrvPort) = False Then
                MsgBox("Port for Webserver " & webSrvPort & " is not valid!")
                Return False
            End If
            helper.INI_WriteValueToFile("Webserver", "Enabled", "1", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Webserver", "Enabled", "0", Form1.inifile)
        End If
        helper.INI_WriteValueToFile("Webserver", "IP", webSrvIP, Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Port", webSrvPort, Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "RenderSpots", If(cbWebSpots.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "RenderGreyline", If(cbWebGreyline.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "RenderTwilightLines", If(cbWebTwilightLines.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "GreylineLegend", If(cbWebGreylineLegend.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Hires", If(cbWebHires.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Blobs", If(cbWebBlobs.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "ISS", If(cbWebISS.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Beam", If(cbWebBeam.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Aurora", If(cbRenderAurora.Checked, "1", "0"), Form1.inifile)
        ' The map is stored by the combo box's SelectedValue, not by its display text.
        helper.INI_WriteValueToFile("Webserver", "Map", comboWebMap.SelectedValue.ToString(), Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Lat", nupWebLat.Value, Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Lon", nupWebLon.Value, Form1.inifile)
        helper.INI_WriteValueToFile("Webserver", "Zoom", nupWebZoom.Value, Form1.inifile)

        helper.INI_WriteValueToFile("Misc", "Locator", tbLocator.Text, Form1.inifile)

        helper.INI_WriteValueToFile("PSTRotator", "Enabled", If(cbEnablePST.Checked, "1", "0"), Form1.inifile)

        Dim pstIP = tbPSTIP.Text
        Dim pstport = numPSTPort.Value.ToString()

        ' This check runs whether or not PSTRotator is enabled, so an invalid address here stops
        ' the save even when the checkbox above is cleared.
        If IsIPAddressValid(pstIP) = False Then
            MsgBox("IP for PSTRotator is not valid!")
            Return False
        End If

        If isValidPort(pstport) = False Then
            MsgBox("Port for PSTRotator is not valid!")
            Return False
        End If


        helper.INI_WriteValueToFile("PSTRotator", "IP", tbPSTIP.Text, Form1.inifile)
        helper.INI_WriteValueToFile("PSTRotator", "Port", numPSTPort.Value.ToString(), Form1.inifile)
        helper.INI_WriteValueToFile("PSTRotator", "Autosend", If(cbAZAutosend.Checked, "1", "0"), Form1.inifile)

        helper.INI_WriteValueToFile("SWL", "Enabled", If(cbSWLEnabled.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("SWL", "SpotColor", tbSWLSpotcolor.Text, Form1.inifile)
        If cbSpecialHamBandsSWL.Checked Then
            helper.INI_WriteValueToFile("SWL", "SpecialHamBands", "1", Form1.inifile)
        Else
            ' When unchecked, an empty string is written rather than "0".
            helper.INI_WriteValueToFile("SWL", "SpecialHamBands", "", Form1.inifile)
        End If


        '---------------------------------------------
        'UDP-Receive:
        '---------------------------------------------
        Dim AktivierungUDPRX As Boolean = cbUDPRXEnabled.Checked
        Dim PSTR_UDP_RxIP As String = tbUDPRXIP.Text
        ' Assigning the Decimal Value to an Integer relies on implicit conversion. The port is not
        ' passed to isValidPort in this block or in the pass-through block.
        Dim PSTR_UDP_RxPort As Integer = numUDPRXPort.Value

        If AktivierungUDPRX Then
            ' Enabled is written before the address is checked, so a failed check leaves Enabled
            ' at "1" in the file while the IP and port keep their previous stored values.
            helper.INI_WriteValueToFile("UDPRX", "Enabled", "1", Form1.inifile)

            If Not helper.IsIPAddressValid(PSTR_UDP_RxIP) Then
                MsgBox("PST-Rotator UDP-Receive: Invalid IP adresse!")
                Return False
            End If
        Else
            helper.INI_WriteValueToFile("UDPRX", "Enabled", "0", Form1.inifile)
        End If
        helper.INI_WriteValueToFile("UDPRX", "IP", PSTR_UDP_RxIP, Form1.inifile)
        helper.INI_WriteValueToFile("UDPRX", "Port", PSTR_UDP_RxPort, Form1.inifile)


        '---------------------------------------------
        'UDP-Pass Through:
        '---------------------------------------------
        Dim AktivierungPSTR_UDP_PassThru As Boolean = cbUDPPassThru.Checked
        Dim PSTR_UDP_PassThruIP As String = tbUDPPassThruIP.Text
        Dim PSTR_UDP_PassThruPort As Integer = numUDPPassThruPort.Value

        If AktivierungPSTR_UDP_PassThru Then
            ' Same order as the UDP-receive block: Enabled goes to the file first, then the
            ' address is checked, and IP and port are written only if the check passes.
            helper.INI_WriteValueToFile("UDPPassThru", "Enabled", "1", Form1.inifile)

            If Not helper.IsIPAddressValid(PSTR_UDP_PassThruIP) Then
                MsgBox("PST-Rotator - Pass through: Invalid IP adresse!")
                Return False
            End If
        Else
            helper.INI_WriteValueToFile("UDPPassThru", "Enabled", "0", Form1.inifile)
        End If
        helper.INI_WriteValueToFile("UDPPassThru", "IP", PSTR_UDP_PassThruIP, Form1.inifile)
        helper.INI_WriteValueToFile("UDPPassThru", "Port", PSTR_UDP_PassThruPort, Form1.inifile)

        ' telnet output
        helper.INI_WriteValueToFile("Misc", "HideTCI", If(cbHideTCI.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Misc", "HideTelnet", If(cbHideTelnet.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Misc", "HideRaw", If(cbHideRaw.Checked, "1", "0"), Form1.inifile)

        Dim newTelnetOutputIP = tbTelnetOutputIP.Text
        ' The Decimal port becomes a string through implicit conversion (for example 7300 becomes
        ' "7300"). That string is compared with oldTelnetOutputPort below.
        Dim newTelnetOutputPort As String = nupTelnetOutputPort.Value
        ' SelectedItem is converted to String implicitly and is Nothing when no item is selected.
        Dim newTelnetOutputForwardTo As String = cbTelnetSpotForwardTo.SelectedItem

        If cbEnableTelnetOutput.Checked Then
            helper.INI_WriteValueToFile("TelnetOutput", "Enabled", "1", Form1.inifile)
            ' Only the address is checked, and only when output is enabled. Enabled has already
            ' been written as "1" when the check fails.
            If helper.IsIPAddressValid(newTelnetOutputIP) = False Then
                MsgBox("IP address for telnet output is not valid!")
                Return False
            End If
        Else
            helper.INI_WriteValueToFile("TelnetOutput", "Enabled", "0", Form1.inifile)
        End If


        helper.INI_WriteValueToFile("TelnetOutput", "Port", newTelnetOutputPort, Form1.inifile)
        helper.INI_WriteValueToFile("TelnetOutput", "IP", newTelnetOutputIP, Form1.inifile)
        helper.INI_WriteValueToFile("TelnetOutput", "ForwardTo", newTelnetOutputForwardTo, Form1.inifile)
        helper.INI_WriteValueToFile("TelnetOutput", "Raw", If(cbTelnetOutputRaw.Checked, "1", "0"), Form1.inifile)

        helper.INI_WriteValueToFile("TelnetOutput", "NoLogin", If(cbTelnetOutputNoLogin.Checked, "1", "0"), Form1.inifile)

        ' Only the address, port and enabled state decide the restart. Changes to ForwardTo, Raw
        ' or NoLogin leave TelnetOutputRestart False.
        If oldTelnetOutputIP <> newTelnetOutputIP Or oldTelnetOutputPort <> newTelnetOutputPort Or oldTelnetOutputEnabled <> cbEnableTelnetOutput.Checked Then
            Form1.TelnetOutputRestart = True
        Else
            Form1.TelnetOutputRestart = False
        End If

        ' Importtype
        Dim importtype As String = cbLogImportType.SelectedValue.ToString()

        ' Or evaluates both sides, which is harmless here. An empty selection and "none" both
        ' store "none", and neither matches a Case below, so no path is written.
        If String.IsNullOrEmpty(importtype) Or importtype = "none" Then
            helper.INI_WriteValueToFile("QSOImport", "Type", "none", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("QSOImport", "Type", importtype, Form1.inifile)
        End If

        ' import path per type
        Select Case importtype
            ' Only the ADIF path is stored without an empty check. Every other type needs its path
            ' (and LogHX also a table) before anything is written for it.
            Case "adif"
                helper.INI_WriteValueToFile("QSOImport", "AdifPath", tbAdifPath.Text, Form1.inifile)
            Case "log4om"
                If String.IsNullOrEmpty(tbLog4OMPath.Text) Then
                    MsgBox("Please select path and file for Log4OM import!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "Log4OMPath", tbLog4OMPath.Text, Form1.inifile)

            Case "loghx"
                If String.IsNullOrEmpty(tbLogHXPath.Text) Then
                    MsgBox("Please select path and file for LogHX import!")
                    Return False
                End If
                If String.IsNullOrEmpty(cbLogHXTable.Text) Then
                    MsgBox("Please select a log for LogHX!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "LogHXPath", tbLogHXPath.Text, Form1.inifile)
                helper.INI_WriteValueToFile("QSOImport", "LogHXTable", cbLogHXTable.Text, Form1.inifile)
            Case "n1mm"
                If String.IsNullOrEmpty(tbN1MMPath.Text) Then
                    MsgBox("Please select path and file for N1MM import!")
                    Return False
                End If

                ' Only selected rows count. The path is written only after both checks pass.
                If lbN1MMContests.SelectedItems.Count = 0 Then
                    MsgBox("Please select at least one contest!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "N1MMPath", tbN1MMPath.Text, Form1.inifile)

                Dim resultContestList = New List(Of String)
                For Each item As DataRowView In lbN1MMContests.SelectedItems
                    resultContestList.Add(item("ContestNr").ToString())
                Next
                ' The contest numbers are joined in SelectedItems order. For example, rows with
                ' ContestNr 3 and 7 give "3,7", and that string is compared with the stored value
                ' to detect a change.
                Dim n1mmContests = String.Join(",", resultContestList)
                ' Rows and counts cached for other contests would stay in the worked lists.
                If n1mmContests <> INI_ReadValueFromFile("QSOImport", "N1MMContests", "", Form1.inifile) Then NeedLogCacheClean = "n1mm"
                helper.INI_WriteValueToFile("QSOImport", "N1MMContests", n1mmContests, Form1.inifile)
            Case "swisslog"
                If String.IsNullOrEmpty(tbSwisslogPath.Text) Then
                    MsgBox("Please select path and file for swisslog import!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "SwisslogPath", tbSwisslogPath.Text, Form1.inifile)
            Case "rumlogng"
                If String.IsNullOrEmpty(tbRUMLogNGPath.Text) Then
                    MsgBox("Please select path and file for RUMLogNG import!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "RUMLogNGPath", tbRUMLogNGPath.Text, Form1.inifile)
            Case "dxlog"
                If String.IsNullOrEmpty(tbDXLogPath.Text) Then
                    MsgBox("Please select path and file for DXLog import")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "DXLogPath", tbDXLogPath.Text, Form1.inifile)
            Case "twigger"
                If String.IsNullOrEmpty(tbTwiggerPath.Text) Then
                    MsgBox("Please select path and file for Twigger import!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "TwiggerPath", tbTwiggerPath.Text, Form1.inifile)
            Case "qlog"
                If String.IsNullOrEmpty(tbQLogPath.Text) Then
                    MsgBox("Please select path and file for QLog import!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "QLogPath", tbQLogPath.Text, Form1.inifile)
            Case "dxlab"
                If String.IsNullOrEmpty(tbDXLabPath.Text) Then
                    MsgBox("Please select path and file for DXLab import!")
                    Return False
                End If
                helper.INI_WriteValueToFile("QSOImport", "DXLabPath", tbDXLabPath.Text, Form1.inifile)
        End Select

        ' Any state other than the DXCC button checked, including none checked, stores "call".
        If rbWorkedDXCC.Checked Then
            helper.INI_WriteValueToFile("QSOImport", "WorkedType", "dxcc", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("QSOImport", "WorkedType", "call", Form1.inifile)
        End If

        Dim colorWorked As Color = Me.lblColorWorked.BackColor
        Dim colorNew As Color = Me.lblColorNewOne.BackColor
        Dim colorNewBand As Color = Me.lblColorNewBand.BackColor
        Dim colorNewBandMode As Color = Me.lblColorNewBandMode.BackColor
        ' ToArgb packs alpha, red, green and blue into one signed Integer, so opaque red (255,0,0)
        ' is stored as -65536.
        helper.INI_WriteValueToFile("QSOImport", "ColorWorked", colorWorked.ToArgb(), Form1.inifile)
        helper.INI_WriteValueToFile("QSOImport", "ColorNewOne", colorNew.ToArgb(), Form1.inifile)
        helper.INI_WriteValueToFile("QSOImport", "ColorNewBand", colorNewBand.ToArgb(), Form1.inifile)
        helper.INI_WriteValueToFile("QSOImport", "ColorNewBandMode", colorNewBandMode.ToArgb(), Form1.inifile)

        If cbAutoReloadLog.Checked = True Then
            helper.INI_WriteValueToFile("QSOImport", "AutoLoadEnabled", "1", Form1.inifile)
            ' The minutes are written only while auto-reload is on. Otherwise the earlier stored
            ' minutes remain, and Enabled is written as an empty string.
            helper.INI_WriteValueToFile("QSOImport", "AutoLoadMinutes", numLogReloadMinutes.Value, Form1.inifile)
        Else
            helper.INI_WriteValueToFile("QSOImport", "AutoLoadEnabled", "", Form1.inifile)
        End If

        helper.INI_WriteValueToFile("Alarm", "DXCC", If(cbAlarmDXCC.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Alarm", "Band", If(cbAlarmBand.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Alarm", "BandMode", If(cbAlarmBandMode.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("Alarm", "Notify", If(cbAlarmNotify.Checked, "1", "0"), Form1.inifile)

        ' If no sound option is checked, the type falls back to "inbuilt", the same as the first
        ' branch.
        If rbAlarmInbuiltSound.Checked Then
            helper.INI_WriteValueToFile("Alarm", "Type", "inbuilt", Form1.inifile)
        ElseIf rbAlarmCustomSound.Checked Then
            helper.INI_WriteValueToFile("Alarm", "Type", "custom", Form1.inifile)
        ElseIf rbAlarmNoSound.Checked Then
            helper.INI_WriteValueToFile("Alarm", "Type", "no", Form1.inifile)
        Else
            helper.INI_WriteValueToFile("Alarm", "Type", "inbuilt", Form1.inifile)
        End If
        helper.INI_WriteValueToFile("Alarm", "Path", tbAlarmCustomSound.Text, Form1.inifile)
        helper.INI_WriteValueToFile("Alarm", "NotifyAutoClose", numNotifyAutoclose.Value, Form1.inifile)

        ' Loop through the radio buttons and get the position of the checked one
        Dim selectedPositionRadioButton = pnlNotifySettings.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        ' The Tag of the checked position button is saved as the position. With no button checked,
        ' NotifyPos is not written and keeps its stored value.
        If selectedPositionRadioButton IsNot Nothing Then
            helper.INI_WriteValueToFile("Alarm", "NotifyPos", selectedPositionRadioButton.Tag.ToString(), Form1.inifile)
        End If

        'cwSkimmerMode
        helper.INI_WriteValueToFile("Misc", "CWSkimmerMode", If(cbCWSkimmermode.Checked, "1", "0"), Form1.inifile)
        ' Value() on a NumericUpDown is just the Value property; the parentheses change nothing.
        helper.INI_WriteValueToFile("Misc", "CWSkimmerModeTime", numSkimmerTime.Value(), Form1.inifile)
        helper.INI_WriteValueToFile("Misc", "CWSkimmerModeFreq", numSkimmerFreq.Value(), Form1.inifile)
        helper.INI_WriteValueToFile("Misc", "CWSkimmerModeIgnoreSpotter", If(cbCWSkimmerIgnoreSpotter.Checked, "1", "0"), Form1.inifile)

        SaveMapStyles()
        helper.INI_WriteValueToFile("Map", "MaxSpots", numMaxSpots.Value, Form1.inifile)

        ' Only a change in panel visibility triggers the prompt. On "Yes", Form1 is flagged for
        ' restart and its position is saved, and the method then goes on writing the remaining
        ' keys and returns True.
        If cbHideTCI.Checked <> oldgbHideTCI Or cbHideTelnet.Checked <> oldgbHideTelnet Or cbHideRaw.Checked <> oldgbHideRaw Then
            If MessageBox.Show("Changing visibility of panels needs a restart. Restart now?", "Restart", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Form1.IsRestarting = True
                Form1.AppRestartRequested = True
                Form1.SavePosition(Form1, Application.ProductName)
            End If
        End If

        ' These map and age values come after the restart prompt, but they are still written
        ' whatever the answer to it.
        helper.INI_WriteValueToFile("Map", "PropagationDisabled", If(cbPropagationDisabled.Checked, "1", "0"), Form1.inifile)

        helper.INI_WriteValueToFile("Misc", "MaxSpotAge", numSpotsMaxAge.Value, Form1.inifile)
        helper.INI_WriteValueToFile("Map", "SpotFontScale", numMapSpotFontScale.Value, Form1.inifile)
        helper.INI_WriteValueToFile("Map", "SpotRectWidthScale", numMapSpotRectWidthScale.Value, Form1.inifile)
        helper.INI_WriteValueToFile("Map", "SpotRectHeightScale", numMapSpotRectHeightScale.Value, Form1.inifile)

        Logger.WriteDebug($"settings: saveMySettings() completed in {sw.ElapsedMilliseconds}ms", LogLevel.Info)
        Return True
    End Function


End Class
