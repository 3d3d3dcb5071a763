' Brings the main window into its working state, both on first load and after the settings window
' is closed with save. It rereads the INI settings, adjusts the spot grid columns and picks one
' radio backend: TCI, Hamlib or none. It then imports the chosen QSO log once per log type and
' rebuilds and starts the Telnet clusters after that import finishes. Last it sets up UDP output,
' the web server, ISS updates, SWL sending, the UDP listener and the Telnet server. The flags
' fromSetup, AppRestartRequested, restartTCI, restartHamlib, telnetNeedsRestart and the per-log
' import flags decide which of these steps run again and which are skipped.
Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports GMap.NET
Imports GMap.NET.WindowsForms.Markers
Imports GMap.NET.WindowsForms
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core.CoreWebView2Environment
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Web.WebView2.Core
Imports System.Collections.Concurrent
Imports System.Management
Imports Newtonsoft.Json.Linq

Partial Public Class Form1
    Inherits Form

    ' initApp() is called once on load or from setup form being closed with save button
    Public Async Function initApp() As Task

        ' Times the whole run, including the awaited log import and the wait for it to finish, for
        ' the log line near the end.
        Dim sw As Stopwatch = New Stopwatch()
        sw.Start()
        ' The first Await hands control back to the caller, which gets an unfinished Task, and the
        ' rest continues as a continuation.
        Await Task.Delay(1)

        ' The tray icon starts as offline and is only made visible at the very end, so any early
        ' Exit Function leaves it hidden.
        tray.Icon = My.Resources.cluster_tci_bridge_offline
        If fromSetup = True Then
            'we are running from setup window being closed with save button. No need re-check databasefile, etc
            Logger.WriteDebug("Form1: initApp() called from setting save", LogLevel.DebugLevel)
            ' Logs the flags that decide which of the steps below run again after a settings save.
            Logger.WriteDebug($"Form1: initApp() RadioType = {RadioType}", LogLevel.DebugLevel)
            Logger.WriteDebug($"Form1: initApp() telnetNeedsRestart = {telnetNeedsRestart}", LogLevel.DebugLevel)
            Logger.WriteDebug($"Form1: initApp() AppRestartRequested = {AppRestartRequested}", LogLevel.DebugLevel)

            ' Every import flag is cleared here, so the chosen log re-imports after a settings save
            ' and never shows the counts that another log left in QsoData.
            AdifImportStarted = False
            Log4OMImportStarted = False
            LogHXImportStarted = False
            N1MMImportStarted = False
            SwisslogImportStarted = False
            RUMLogNGImportStarted = False
            DXLogImportStarted = False
            TwiggerImportStarted = False
            QLogImportStarted = False
            DXLabImportStarted = False
            ' The restart path skips readIni and every later step: connections are stopped,
            ' AppRestart is queued on a worker task and initApp returns.
            If AppRestartRequested Then
                ' Stop everything Telnet / TCI / Hamlib. and initiate restart after settings form has closed
                telnetNeedsRestart = True
                restartHamlib = False
                restartTCI = False
                stopAllConnections()
                Logger.WriteDebug("Form1: Delayed restart initiated...", LogLevel.DebugLevel)
                Await Task.Run(AddressOf AppRestart)
                Exit Function
            End If
        Else
            Logger.WriteDebug("Form1: initApp() called from load()", LogLevel.DebugLevel)
        End If

        ' (re)load all settings from INI
        Logger.WriteDebug("Form1: initApp() reading values from INI now", LogLevel.DebugLevel)
        ' Everything below reads the settings loaded here, so a settings save takes effect through
        ' this call.
        readIni()

        ' The resolver is built only once and is kept across later calls from the settings window.
        If countryFlagResolver Is Nothing Then
            countryFlagResolver = New CountryFlagResolver(Application.StartupPath)
        End If

        ' Only hides the donate picture box; nothing in this method makes it visible again.
        If helper.IsCallsignInDonationList(telnetUser) Then
            pbDonate.Visible = False
        End If

        ' Layout is suspended while several column visibilities change, so the grid lays out once
        ' at ResumeLayout.
        DataGridViewSpots.SuspendLayout()

        ' The flag column is looked up with Contains before use, while country and qsluser below
        ' are indexed directly.
        If DataGridViewSpots.Columns.Contains("dxfflag") Then
            DataGridViewSpots.Columns("dxfflag").Visible = Not hideCountryFlag
        End If

        If Not showSpotterCountry Then
            DataGridViewSpots.Columns("country").Visible = False
        Else
            DataGridViewSpots.Columns("country").Visible = True
        End If
        If Not showQSLUser Then
            DataGridViewSpots.Columns("qsluser").Visible = False
        Else
            DataGridViewSpots.Columns("qsluser").Visible = True
        End If

        DataGridViewSpots.ResumeLayout()

        ' Both windows are synced to their enabled setting on every call, while the map window is
        ' only shown when mapAutostart is set.
        SyncTickerWindowToEnabledState()
        SyncGlobeMapWindowToEnabledState()
        If mapAutostart Then
            Map.Show()
        End If

        'Initial state, cause TCI sets to True if Power=ON. If no TCI connection is possible TCIPowerOn remains False
        commStateTCI = False


        ' RadioType is compared as an exact string, so a value other than TCI, Hamlib or None
        ' matches no branch and only commStateTCI is changed.
        Logger.WriteDebug($"Form1: initApp() RadioType={RadioType}", LogLevel.DebugLevel)

        ' Choosing TCI shuts down and drops any Hamlib manager, so only one backend stays active.
        If RadioType = "TCI" Then
            commStateTCI = True
            commStateHamlib = False
            If _hamlib IsNot Nothing Then
                Logger.WriteDebug("Form1: initApp() TCI selected -> shutting down Hamlib", LogLevel.Info)
                _hamlib.Shutdown()
                _hamlib = Nothing
            End If
            ' On first load fromSetup is False, so TCI always connects; after a settings save it
            ' reconnects only when restartTCI is True.
            If fromSetup And restartTCI = False Then
                'nothing to restart, just go on
            Else
                GroupBoxRadio.ForeColor = Color.WhiteSmoke
                writeConnStatus("", "try connecting", "TCI")
                Logger.WriteDebug("Form1: initApp() TCI (re)starting TCI", LogLevel.DebugLevel)

                ' Ensure next state change (TCI true -> sends current frequency again
                TCIPowerOn = False
                Logger.WriteDebug("Form1: initApp() connect to TCI...", LogLevel.DebugLevel)
                connectToTCI()
            End If
        ElseIf RadioType = "Hamlib" Then
            ' Same rule as for TCI: after a settings save Hamlib reconnects only when
            ' restartHamlib is True.
            If fromSetup And restartHamlib = False Then
                'nothing to restart, just go on
            Else
                ' The TCI watchdog is stopped before disconnecting, so it does not start a new TCI
                ' connection while Hamlib takes over.
                ListenerWatchDog.Stop()
                disconnectTCI()
                TCIPowerOn = False
                commStateTCI = False

                ' Important: reset spectrum/demod variables before we connect to any other rig
                ResetRadioDisplayState()

                GroupBoxRadio.ForeColor = Color.WhiteSmoke
                writeConnStatus("", "try connecting", "Hamlib")
                Logger.WriteDebug("Form1: initApp() Hamlib (re)starting ", LogLevel.DebugLevel)
                Logger.WriteDebug("Form1: initApp() connect to Hamlib...", LogLevel.DebugLevel)

                ' With HamlibRadio equal to 0 no connect is tried, and the status stays at "try
                ' connecting".
                If HamlibRadio <> 0 Then
                    Try
                        ' An existing HamlibManager is reused; a new one is built only when none
                        ' is held.
                        If Not _hamlib Is Nothing Then
                            ' no action
                        Else
                            _hamlib = New HamlibManager()
                        End If
                        Logger.WriteDebug("Hamlib: attempting connect...", LogLevel.Info)
                        Logger.WriteDebug("Hamlib: attempting connect...", LogLevel.Info)
                        Dim model As String = HamlibRadio
                        Dim port As String = HamlibPort
                        ' CInt throws on a baud value that is not numeric, which lands in the
                        ' Catch below and shows "Please check settings!".
                        Dim baud As Integer = CInt(HamlibBaud)
                        ' The worker is started and not awaited, so initApp goes on at once and
                        ' the Catch only covers the steps before this line.
                        Task.Run(AddressOf HamlibConnectWorker)
                    Catch ex As Exception
                        Logger.WriteDebug($"Hamlib: connection failed. ex={ex.Message}", LogLevel.Error)
                        writeConnStatus("error", "Please check settings!", "Hamlib")
                    End Try
                End If
            End If
        ElseIf RadioType = "None" Then
            ' Mode None tears down both backends: Hamlib is shut down and dropped, and the TCI
            ' watchdog and connection are stopped.
            Logger.WriteDebug("Form1: initApp() RadioType None ... stopping all timers...setting comm-state",
                              LogLevel.DebugLevel)
            GroupBoxRadio.ForeColor = Color.Gray
            commStateHamlib = False
            If _hamlib IsNot Nothing Then
                Logger.WriteDebug("Form1: initApp() RadioType None -> shutting down Hamlib", LogLevel.Info)
                _hamlib.Shutdown()
                _hamlib = Nothing
            End If
            ListenerWatchDog.Stop()
            disconnectTCI()
            ' Important: when mode is None, zero out any cached spectrum metadata
            ResetRadioDisplayState()
            writeConnStatus("", "disabled", "TCI")
            ' The title shows that TCI is disabled, whatever backend was used before.
            Me.Text = $"{form1title} - TCI disabled"
        End If

        ' change visibility/formstate
        Me.Visible = True
        ' The form is shown before the log import, so the window is visible while a large log
        ' still loads.
        Me.Opacity = 1.0

        'import all logfiles that where found in setup window
        Logger.WriteDebug(
            $"initApp() Pre all qso imports. ctyReady={CTYManager IsNot Nothing}", LogLevel.DebugLevel)


        ' Each log type follows the same pattern: show the spots group box, import once, and
        ' otherwise only show the counts already held in QsoData.
        Select Case QSOImportType
            Case "none"
                'no qso import or no QSO-logfile found
                Logger.WriteDebug(
                        "InitApp(): QSO import disabled or no valid ADIF/Log4OM/LogHX/N1MM/Swisslog-file found (QSOImportType=none)",
                        LogLevel.DebugLevel)
                ' With no import the info label is hidden and the spots group box control is
                ' removed.
                lblADIFInfo.Visible = False
                RemoveControlGroupBoxSpots()

            Case "adif"
                AddControlGroupBoxSpots()
                If Not AdifImportStarted Then
                    ' The flag is set before the await, so a second initApp that runs during a
                    ' long load takes the Else branch instead of starting a parallel import.
                    AdifImportStarted = True
                    Await LoadAdifAsync(AdifPath)
                Else
                    Logger.WriteDebug("InitApp(): ADIF import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    ' The counts come from QsoData, which still holds the result of the earlier
                    ' import of this log type.
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from ADIF. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ' The tooltip and hand cursor mark the label as clickable for a reload of the same
                ' path.
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & AdifPath)
                lblADIFInfo.Cursor = Cursors.Hand

            ' Both "sqlite" and "log4om" load the Log4OM database from Log4OMPath.
            Case "sqlite", "log4om"
                AddControlGroupBoxSpots()
                If Not Log4OMImportStarted Then
                    Log4OMImportStarted = True
                    Await LoadLog4OMAsync(Log4OMPath)
                Else
                    Logger.WriteDebug("InitApp(): Log4OM import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from Log4OM. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & Log4OMPath)
                lblADIFInfo.Cursor = Cursors.Hand

            Case "loghx"
                AddControlGroupBoxSpots()
                If Not LogHXImportStarted Then
                    LogHXImportStarted = True
                    Await LoadLogHXAsync(LogHXPath, LogHXTable)
                Else
                    Logger.WriteDebug("InitApp(): LogHX import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from LogHX. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ' The tooltip joins path and table with "|", the two values passed to
                ' LoadLogHXAsync.
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & LogHXPath & "|" & LogHXTable)
                lblADIFInfo.Cursor = Cursors.Hand

            Case "n1mm"
                AddControlGroupBoxSpots()
                If Not N1MMImportStarted Then
                    N1MMImportStarted = True
                    Await LoadN1MMAsync(N1MMPath, N1MMContests)
                Else
                    Logger.WriteDebug("InitApp(): N1MM import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from N1MM. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ' Contest names are joined with commas after the path, so the tooltip shows both
                ' N1MM arguments.
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & N1MMPath & "|" & String.Join(",", N1MMContests))
                lblADIFInfo.Cursor = Cursors.Hand

            Case "swisslog"
                AddControlGroupBoxSpots()
                If Not SwisslogImportStarted Then
                    SwisslogImportStarted = True
                    Await LoadSwisslogAsync(SwisslogPath)
                Else
                    Logger.WriteDebug("InitApp(): Swisslog import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from Swisslog. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & SwisslogPath)
                lblADIFInfo.Cursor = Cursors.Hand

            Case "rumlogng"
                AddControlGroupBoxSpots()
                If Not RUMLogNGImportStarted Then
                    RUMLogNGImportStarted = True
                    Await LoadRUMLogNGAsync(RUMLogNGPath)
                Else
                    Logger.WriteDebug("InitApp(): RUMLogNG import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from RUMLogNG. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & RUMLogNGPath)
                lblADIFInfo.Cursor = Cursors.Hand

            Case "dxlog"
                AddControlGroupBoxSpots()
                If Not DXLogImportStarted Then
                    DXLogImportStarted = True
                    Await LoadDXLogAsync(DXLogPath)
                Else
                    Logger.WriteDebug("InitApp(): DXLog import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from DXLog. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & DXLogPath)
                lblADIFInfo.Cursor = Cursors.Hand

            Case "twigger"
                AddControlGroupBoxSpots()
                If Not TwiggerImportStarted Then
                    TwiggerImportStarted = True
                    Await LoadTwiggerAsync(TwiggerPath)
                Else
                    Logger.WriteDebug("InitApp(): Twigger import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from Twigger. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & TwiggerPath)
                lblADIFInfo.Cursor = Cursors.Hand

            Case "qlog"
                AddControlGroupBoxSpots()
                If Not QLogImportStarted Then
                    QLogImportStarted = True
                    Await LoadQLogAsync(QLogPath)
                Else
                    Logger.WriteDebug("InitApp(): QLog import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from QLog. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & QLogPath)
                lblADIFInfo.Cursor = Cursors.Hand

            Case "dxlab"
                AddControlGroupBoxSpots()
                If Not DXLabImportStarted Then
                    DXLabImportStarted = True
                    Await LoadDXLabAsync(DXLabPath)
                Else
                    Logger.WriteDebug("InitApp(): DXLab import skipped (already loaded)", LogLevel.Info)
                    lblADIFInfo.Visible = True
                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from DXLab. {QsoData.WorkedCountriesCount} countries worked."
                End If
                ToolTip1.SetToolTip(lblADIFInfo, "Click to reload " & DXLabPath)
                lblADIFInfo.Cursor = Cursors.Hand

        End Select

        ' (re)start Telnet-Cluster connection(s)
        If telnetNeedsRestart = True Then
            Logger.WriteDebug("Form1: initApp() re(start) Telnet", LogLevel.DebugLevel)
            ' Order matters: the mapping is applied, the status list is cleared and refilled from
            ' the clusters, and only then bound to the grid.
            DataGridViewClusterMapping()
            telnetStatusList.Clear()
            BuildClusterStatusList()
            Logger.WriteDebug($"Form1: initApp() Found {clusters.Count} clusters to start", LogLevel.DebugLevel)
            telnetBindingSource.DataSource = telnetStatusList
            DataGridViewCluster.DataSource = telnetBindingSource
            ' Handles are made sure on the UI thread right after the new binding, before the
            ' system event handlers are detached.
            EnsureDataGridViewHandlesOnUiThread("initApp:after-cluster-rebind")
            DetachDataGridViewSystemEventHandlers()

            ' Widths are set by column name, so these names must match the columns the binding
            ' creates.
            DataGridViewCluster.Columns("ID").Width = 35
            DataGridViewCluster.Columns("Host").Width = 100
            DataGridViewCluster.Columns("Port").Width = 38
            DataGridViewCluster.Columns("User").Width = 56
            DataGridViewCluster.Columns("SpotCount").Width = 40
            DataGridViewCluster.Columns("StatusTxt").Width = 98
            DataGridViewCluster.Columns("btnStop").Width = 24
            DataGridViewCluster.Columns("btnStart").Width = 24
            DataGridViewCluster.Columns("btnSHDX").Width = 60
            DataGridViewCluster.Columns("btnSend").Width = 50
            DataGridViewCluster.Columns("btnSendSpot").Width = 65


            ' -------------------- WICHTIG! --------------------
            Dim t0 As DateTime = DateTime.Now
            ' The type is lowercased for this check, and "sqlite" and "log4om" both count as a log
            ' that has to finish first.
            If {"adif", "sqlite", "loghx", "n1mm", "swisslog", "rumlogng", "log4om", "dxlog", "twigger", "qlog", "dxlab"}.Contains(QSOImportType.ToLowerInvariant) Then
                ' Clusters are held back until QsoData.LoadFinished, polled every 250 ms; after 5
                ' minutes, about 1200 polls, the wait gives up.
                While Not QsoData.LoadFinished
                    Await Task.Delay(250)
                    If (DateTime.Now - t0).TotalMinutes > 5 Then
                        Logger.WriteDebug($"initApp(): Timeout waiting for {QSOImportType} import. File too big or stuck?", LogLevel.Info)
                        Exit While
                    End If
                End While


                ' After a timeout LoadFinished is still False, so the label is hidden and the
                ' clusters start anyway.
                If QsoData.LoadFinished Then
                    Dim qsoImportSrc As String = ""
                    ' Maps the import type to the name shown in the label, e.g. "rumlogng" becomes
                    ' "RUMLogNG".
                    Select Case QSOImportType
                        Case "adif"
                            qsoImportSrc = "ADIF"
                        Case "sqlite", "log4om"
                            qsoImportSrc = "Log4OM"
                        Case "loghx"
                            qsoImportSrc = "LogHX"
                        Case "n1mm"
                            qsoImportSrc = "N1MM"
                        Case "swisslog"
                            qsoImportSrc = "Swisslog"
                        Case "rumlogng"
                            qsoImportSrc = "RUMLogNG"
                        Case "dxlog"
                            qsoImportSrc = "DXLog"
                        Case "twigger"
                            qsoImportSrc = "Twigger"
                        Case "qlog"
                            qsoImportSrc = "QLog"
                        Case "dxlab"
                            qsoImportSrc = "DXLab"
                    End Select

                    lblADIFInfo.Text =
                        $"{QsoData.QSOCount} QSOs loaded from {qsoImportSrc}. {QsoData.WorkedCountriesCount} countries worked."
                    lblADIFInfo.Visible = True
                Else
                    lblADIFInfo.Visible = False
                End If
            Else
                ' A type outside the list, such as "none", hides the label without waiting.
                lblADIFInfo.Visible = False
            End If
            ' -------------------- WICHTIG! --------------------

            For Each cluster As TelnetCluster In clusters
                ' Each cluster's spot count is reset before Start(True), so the grid counts from
                ' zero after a restart.
                cluster.SpotCount = 0
                cluster.Start(True)
            Next
            ' ResetBindings(False) redraws the grid with the new values without rereading the
            ' column schema.
            telnetBindingSource.ResetBindings(False)
            Logger.WriteDebug($"Form1: initApp() Sent start signal to all {clusters.Count} clusters", LogLevel.DebugLevel)
        End If

        'set UDP Port if activated by setup
        '-------------------------------------------
        If udpoutactivated Then
            Logger.WriteDebug("Form1: iniApp(): UDP output activated.", LogLevel.DebugLevel)
            ' The UDP state is set to off before the settings are checked, so it stays off if they
            ' are rejected.
            myUDPOut.UDPComm = False
            setUDPState(False)
            lblUDPinfo.Visible = True

            ' If either IP or port is empty, the settings window opens and initApp returns, so the
            ' web server, ISS, SWL, listener, Telnet server and tray icon steps below are skipped.
            If udpoutip = "" Or udpoutport = "" Then
                'none of both set, no UDP out!
                settingsForm.Show()
                settingsForm.BringToFront()
                Exit Function
            Else
                ' An invalid port takes the same early exit; only the port format is checked, not
                ' whether anything answers.
                If Not helper.isValidPort(udpoutport) Then
                    'no valid udpport, no UDP-out
                    settingsForm.Show()
                    settingsForm.BringToFront()
                    Exit Function
                Else
                    'port set and smethnig lookalike a port (no check if send answers!)
                    If Not udpoutip = "" And Not udpoutport = "" Then
                        lblUDPinfo.Text = "UDP out: " & udpoutip & ":" & udpoutport
                    End If
                    Logger.WriteDebug("Form1: initApp(): UDP-OUT Settings: IP=" & udpoutip & " Port=" & udpoutport, LogLevel.DebugLevel)
                    ' The connect uses the IP and port strings just shown in the label.
                    UDPSend.connect(udpoutip, udpoutport)
                End If
            End If
        Else
            lblUDPinfo.Visible = False
        End If

        '  fire up web server if enabled

        '-------------------------------------------
        If webserverEnabled Then
            ' The server is started or shut down on every call, so turning it off in settings
            ' stops a running server.
            StartWebServer()
            lblWebserverInfo.Visible = True
        Else
            ShutDownWebserver()
            lblWebserverInfo.Visible = False
        End If


        ' fire up background'ISS fetch if enabled (async worker)
        If ISSEnabled Then
            ' Initial: nichts anzeigen / nicht blinken lassen
            writeConnStatus("idle", "", "ISS")
            ' Background-Fetch starten (ruft updateISSStatus() im Hintergrund auf)
            StartISSUpdatesInBackground()
        Else
            ' A disabled ISS gets its status written as disabled, with the reason in the text.
            writeConnStatus("disabled", "ISS: disabled in setup", "ISS")
        End If

        Logger.WriteDebug("Form1: initApp() DONE! Ready for business.", LogLevel.Info)

        'start the SWL callsign senderTask
        '----------------------------------
        ' SWL UI at startup: heavy SWL.csv processing is deferred to a background timer
        If SWLEnabled = True Then
            ' Start

            Logger.WriteDebug("Form1: initApp() SWL Enabled. Scheduling deferred SWL CSV check", LogLevel.Info)
            lblSWL.Cursor = Cursors.Hand
            TSMenuItemSWL.Visible = True
            ToolTip1.SetToolTip(lblSWL, "SWL enabled. Checking SWL.csv...")
            ' The heavy SWL.csv work runs later on a timer, so initApp is not held up by it.
            StartDeferredSwlCsvCheck()
        Else
            ' Stop/disable
            Logger.WriteDebug("Form1: initApp() SWL Disabled. Stopping periodic SWL-task", LogLevel.Info)
            lblSWL.Cursor = Cursors.Hand
            TSMenuItemSWL.Visible = True
            ' The periodic SWL sending task is stopped even when the CSV check is scheduled again
            ' below.
            StopPeriodicSWLTask(False, 5000)

            ' With SWLAutostart the CSV check is still scheduled while sending is disabled;
            ' otherwise its timer is stopped.
            If SWLAutostart Then
                StartDeferredSwlCsvCheck()
            Else
                swlCsvCheckTimer.Stop()
            End If

            ' The dim label and hidden count mark SWL sending as off, while the label still opens
            ' the station list.
            lblSWL.ForeColor = Color.DimGray
            lblSWLCount.Visible = False
            ToolTip1.SetToolTip(lblSWL, "SWL spot sending disabled. Click to open the station list.")
        End If

        ' start RX-UDP Listener
        If RxUDPEnabled = True Then
            Logger.WriteDebug("Form1: initApp() PST-Rotator UDP receive enabled. Starting UDP Listener.", LogLevel.Info)
            ' The listener is started when enabled; no branch here stops it when the setting is
            ' off.
            startUDPListener()
        Else
            Logger.WriteDebug("Form1: initApp() PST-Rotator UDP receive disabled.", LogLevel.Info)
        End If

        ' start telnet Server if telnet and or UDP enabled
        'initialize Telnet Server that Forwards Spots from Telnet Servers to Telnet Clients
        '---------------------------------------------------------------------------------
        If TelnetOutputEnabled And TelnetOutputRestart Then
            Logger.WriteDebug("Form1: initApp() Telnet-Output (cluster forwarding) enabled.", LogLevel.Info)
            TelnetSrv = New TelnetServer
            TelnetSrv.StartServer()
        End If

        sw.Stop()
        ' The time logged includes the awaited log import and the wait for it in the cluster
        ' block.
        Logger.WriteDebug($"Form1: initApp() COMPLETED. Took {sw.ElapsedMilliseconds}ms", LogLevel.Info)

        ' Reached only when no early exit happened, so a visible tray icon means the whole init
        ' ran.
        tray.Visible = True

    End Function

    ''' <summary>
    ''' Runs off the UI thread once a settings save asked for a restart and the connections are
    ''' stopped: Application.Restart on the UI thread closes every window (IsRestarting keeps
    ''' FormClosing from the full shutdown) and starts the program again.
    ''' </summary>
    Private Sub AppRestart()
        ' Runs on a worker task started from initApp, so UI work has to be marshalled back.
        Logger.WriteDebug("Form1: AppRestart() restarting application", LogLevel.Info)
        ' Invoke blocks this worker thread until the UI thread has run the delegate.
        Invoke(Sub()
                   ' The tray icon is hidden first, so it does not stay in the notification area
                   ' while the process restarts.
                   tray.Visible = False
                   Application.Restart()
               End Sub)
    End Sub

End Class
