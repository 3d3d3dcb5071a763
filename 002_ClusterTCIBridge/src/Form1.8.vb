' Shows connection state for the rig link (TCI or Hamlib) and the ISS feed on the main form's
' labels, picture box and tray icon, and watches the UI thread for freezes. Status calls can come
' from any thread and are moved onto the UI thread before controls are touched. SetUiPhase,
' RecordUiLoopActivity and RecordUiSubsystemActivity leave time-stamped marks in shared fields. A
' background loop reads those marks once a second, logs a warning when the heartbeat is two
' seconds old, and writes a memory dump at five seconds. Closing the window either minimizes it or
' runs the shutdown path, and window geometry is kept in the INI file.
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ProgressBar
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports One_Sgp4
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Routes a status report by conntype, which is "TCI", "Hamlib", "Telnet" or "ISS". A conntype
    ''' not in that list changes nothing on screen. Callers may be on any thread.
    ''' </summary>
    Public Sub writeConnStatus(state As String, txt As String, conntype As String)


        ' BeginInvoke needs a live window handle, so reports that arrive before the handle exists
        ' or after disposal are dropped.
        If Me.IsDisposed Then Exit Sub
        If Not Me.IsHandleCreated Then Exit Sub

        ' BeginInvoke queues the same call and does not wait, so a worker thread never blocks on a
        ' busy UI thread. A failure to queue, such as the handle being destroyed after the check,
        ' is swallowed and the report is lost.
        If Me.InvokeRequired Then
            Try
                Logger.WriteDebug($"Form1: writeConnStatus() BeginInvoke queued conntype={conntype} state={state} txt={txt}", LogLevel.DebugLevel)
                Me.BeginInvoke(Sub() writeConnStatus(state, txt, conntype))
            Catch
            End Try
            Return
        End If

        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' The phase is updated before each step so that, if the UI thread hangs, the watchdog log
        ' names the last step reached.
        SetUiPhase($"writeConnStatus:{conntype}:{state}:{txt}")
        Logger.WriteDebug($"Form1: writeConnStatus() ENTER conntype={conntype} state={state} txt={txt}", LogLevel.DebugLevel)

        Dim displayText As String

        Select Case conntype
            Case "TCI"
                SetUiPhase($"writeConnStatus:TCI:buildText:{state}")
                ' With a device name of "X" and txt "connected", the label reads "X: connected".
                ' An empty device name shows txt alone.
                If TCIinterface.tcidevice = "" Then
                    displayText = txt
                Else
                    displayText = TCIinterface.tcidevice & ": " & txt

                End If

                SetUiPhase($"writeConnStatus:TCI:setLabelText:{state}")
                SetControlTextIfChanged(LblTCIStatus, displayText)

                Select Case state
                    Case "running"
                        SetUiPhase("writeConnStatus:TCI:running:visuals")
                        ' The RX label colours and the SWL VFO format are redone only when the
                        ' state differs from the previous TCI call. The status colour and tray
                        ' icon are still applied on every call.
                        If lastTciVisualState <> state Then
                            SetUiPhase("writeConnStatus:TCI:running:setRxColors")
                            SetControlForeColorIfChanged(LblRX0, Color.Lime)
                            SetControlForeColorIfChanged(LblRX1, Color.Lime)
                            SetControlForeColorIfChanged(LblRX0small, Color.LimeGreen)
                            SetControlForeColorIfChanged(LblRX1small, Color.LimeGreen)

                            ' SWL is another form, so it is checked for Nothing and disposal
                            ' before a call is sent to it.
                            If SWL IsNot Nothing AndAlso Not SWL.IsDisposed Then
                                SetUiPhase("writeConnStatus:TCI:running:SWL.FormatVFO(True)")
                                helper.InvokeIfRequired(SWL, Sub() SWL.FormatVFO(True))
                            End If
                        End If
                        SetUiPhase("writeConnStatus:TCI:running:setStatusColor")
                        SetControlForeColorIfChanged(LblTCIStatus, Color.LimeGreen)
                        SetUiPhase("writeConnStatus:TCI:running:setTrayIcon")
                        SetTciTrayIconIfChanged("running")
                    Case "error"
                        SetUiPhase("writeConnStatus:TCI:error:visuals")
                        If lastTciVisualState <> state Then
                            SetUiPhase("writeConnStatus:TCI:error:setRxColors")
                            SetControlForeColorIfChanged(LblRX0, Color.Gray)
                            SetControlForeColorIfChanged(LblRX1, Color.Gray)
                            SetControlForeColorIfChanged(LblRX0small, Color.DarkGray)
                            SetControlForeColorIfChanged(LblRX1small, Color.DarkGray)

                            If SWL IsNot Nothing AndAlso Not SWL.IsDisposed Then
                                SetUiPhase("writeConnStatus:TCI:error:SWL.FormatVFO(False)")
                                helper.InvokeIfRequired(SWL, Sub() SWL.FormatVFO(False))
                            End If
                        End If
                        SetUiPhase("writeConnStatus:TCI:error:setStatusColor")
                        SetControlForeColorIfChanged(LblTCIStatus, Color.OrangeRed)
                        SetUiPhase("writeConnStatus:TCI:error:setTrayIcon")
                        SetTciTrayIconIfChanged("error")
                    ' Any other state, such as a connecting phase, greys the labels but leaves the
                    ' tray icon as it was.
                    Case Else
                        SetUiPhase($"writeConnStatus:TCI:other:visuals:{state}")
                        If lastTciVisualState <> state Then
                            SetUiPhase("writeConnStatus:TCI:other:setRxColors")
                            SetControlForeColorIfChanged(LblRX0, Color.Gray)
                            SetControlForeColorIfChanged(LblRX1, Color.Gray)
                            SetControlForeColorIfChanged(LblRX0small, Color.DarkGray)
                            SetControlForeColorIfChanged(LblRX1small, Color.DarkGray)

                            If SWL IsNot Nothing AndAlso Not SWL.IsDisposed Then
                                SetUiPhase("writeConnStatus:TCI:other:SWL.FormatVFO(False)")
                                helper.InvokeIfRequired(SWL, Sub() SWL.FormatVFO(False))
                            End If
                        End If
                        SetUiPhase("writeConnStatus:TCI:other:setStatusColor")
                        SetControlForeColorIfChanged(LblTCIStatus, Color.Gray)

                End Select
                SetUiPhase($"writeConnStatus:TCI:setLastVisualState:{state}")
                ' The state is stored after every TCI branch so the next call compares against it.
                ' Hamlib reports never update this value.
                lastTciVisualState = state

            ' The Hamlib branch sets colours, text and the icon directly on every call, with no
            ' comparison against a previous state. It shares LblTCIStatus with the TCI branch.
            Case "Hamlib"
                Select Case state
                    Case "running", "ok"
                        LblRX0.ForeColor = Color.Lime
                        LblRX1.ForeColor = Color.Lime
                        LblRX0small.ForeColor = Color.LimeGreen
                        LblRX1small.ForeColor = Color.LimeGreen

                        If SWL IsNot Nothing Then
                            If Not SWL.IsDisposed Then
                                helper.InvokeIfRequired(SWL, Sub() SWL.FormatVFO(True))
                            End If
                        End If

                        Dim displayBrand As String

                        Try
                            ' If the catalog has no entry, model 1234 on port COM3 shows as "Model
                            ' 1234 (COM3)". A lookup exception puts the exception message into the
                            ' label instead.
                            Dim brand = HamlibRigCatalog.GetByModel(HamlibRadio)
                            displayBrand = If(brand IsNot Nothing, brand.DisplayName, $"Model {HamlibRadio}")
                            LblTCIStatus.Text = $"{displayBrand} ({HamlibPort})"

                        Catch ex As Exception

                            LblTCIStatus.Text = "hamlibrig nothing.ex=" & ex.Message
                        End Try

                        LblTCIStatus.ForeColor = Color.LimeGreen
                        tray.Icon = My.Resources.cluster_tci_bridge_online

                    Case "error"
                        LblRX0.ForeColor = Color.Gray
                        LblRX1.ForeColor = Color.Gray
                        LblRX0small.ForeColor = Color.DarkGray
                        LblRX1small.ForeColor = Color.DarkGray

                        LblTCIStatus.Text = "error:" & txt

                        If SWL IsNot Nothing Then
                            If Not SWL.IsDisposed Then
                                helper.InvokeIfRequired(SWL, Sub() SWL.FormatVFO(False))
                            End If
                        End If


                        LblTCIStatus.ForeColor = Color.OrangeRed
                        tray.Icon = My.Resources.cluster_tci_bridge_offline

                    ' Unknown Hamlib states grey the labels but keep the label text and the tray
                    ' icon unchanged.
                    Case Else
                        LblRX0.ForeColor = Color.Gray
                        LblRX1.ForeColor = Color.Gray
                        LblRX0small.ForeColor = Color.DarkGray
                        LblRX1small.ForeColor = Color.DarkGray
                        If SWL IsNot Nothing Then
                            If Not SWL.IsDisposed Then
                                helper.InvokeIfRequired(SWL, Sub() SWL.FormatVFO(False))
                            End If
                        End If

                        LblTCIStatus.ForeColor = Color.Gray
                End Select


            ' Telnet reports are accepted here but alter nothing.
            Case "Telnet"
            Case "ISS"
                ' Only the four listed states change the ISS image and tooltip. Any other state
                ' leaves both as they were.
                Select Case state
                    Case "disabled"
                        pbISSState.Image = My.Resources.iss_off
                        ToolTip1.SetToolTip(pbISSState, txt)
                    Case "running"
                        pbISSState.Image = My.Resources.iss_on
                        ToolTip1.SetToolTip(pbISSState, "ISS data up & running")
                    Case "idle"
                        pbISSState.Image = My.Resources.iss_idle
                        ' An idle report with blank text falls back to a fixed waiting message.
                        If String.IsNullOrWhiteSpace(txt) Then
                            ToolTip1.SetToolTip(pbISSState, "ISS waiting for data")
                        Else
                            ToolTip1.SetToolTip(pbISSState, txt)
                        End If
                    Case "error"
                        pbISSState.Image = My.Resources.iss_error

                        ToolTip1.SetToolTip(pbISSState, txt)
                End Select

            Case Else
                displayText = txt

        End Select
        ' The exit line is logged only on the UI-thread path, with the time spent since entry.
        Logger.WriteDebug($"Form1: writeConnStatus() EXIT conntype={conntype} state={state} durationMs={sw.ElapsedMilliseconds}", LogLevel.DebugLevel)

    End Sub




    ' =========================
    '  lblBGColor_Click
    ' =========================
    Private Sub lblBGColor_Click(sender As Object, e As EventArgs) Handles lblBGColor.Click

        ' The dialog always opens on red, not on the colour currently held in the text box.
        Dim ocolor As Color = Color.Red

        Dim cd As ColorDialog = New ColorDialog()

        cd.Color = ocolor

        If (cd.ShowDialog() = DialogResult.OK) Then
            ocolor = cd.Color
            ' ToArgb yields a signed Int32, so opaque red is stored as "-65536" (0xFFFF0000).
            ' Cancel keeps the colour the box holds.
            tbBGColor.Text = CStr(ocolor.ToArgb)
        End If

    End Sub


    ' =========================
    '  tbBGColor_TextChanged
    ' =========================
    Private Sub tbBGColor_TextChanged(sender As Object, e As EventArgs) Handles tbBGColor.TextChanged

        ' The text must be a signed integer ARGB value. Empty or partly typed text (a lone "-")
        ' is no colour yet, so the swatch keeps its colour.
        Dim argb As Integer
        If Not Integer.TryParse(tbBGColor.Text, argb) Then Return
        ' FromArgb keeps the alpha byte from the text. Setting both colours to the same value
        ' makes the label a solid swatch, so any text on it is invisible.
        Dim mcolor As Color = Color.FromArgb(argb)
        lblBGColor.BackColor = mcolor
        lblBGColor.ForeColor = mcolor

    End Sub

    ' =========================
    '  ListenerWatchDog_Tick
    ' =========================
    Private Sub ListenerWatchDog_Tick(sender As Object, e As EventArgs) Handles ListenerWatchDog.Tick

        ' Legacy listener recovery is bypassed by design.
        ' Let TciHelper own the reconnect / staged-recovery path.
        watchDogTicks += 1
        ' The tick count still rises so the timer can be seen running, but no recovery action is
        ' taken here.
        Logger.WriteDebug("Form1: ListenerWatchDog() ignored - TCI listener recovery handled inside TciHelper",
                          LogLevel.DebugLevel)

    End Sub

    ''' <summary>
    ''' Stores the current step and its UTC time. The watchdog thread reads both to report where the
    ''' UI thread was and for how long. These are plain field writes, not interlocked ones.
    ''' </summary>
    Private Sub SetUiPhase(phase As String)

        lastUiPhase = phase
        lastUiPhaseUtc = Date.UtcNow

    End Sub

    ''' <summary>
    ''' Lets other classes mark UI phases with the same fields.
    ''' </summary>
    Public Sub SetUiPhaseExternal(phase As String)
        SetUiPhase(phase)
    End Sub

    ''' <summary>
    ''' The key is trimmed and upper-cased, so " map " matches MAP, and Nothing counts as empty.
    ''' Unknown keys are ignored.
    ''' </summary>
    Public Sub RecordUiSubsystemActivity(subsystem As String, Optional detail As String = "")

        Dim nowTicks = Date.UtcNow.Ticks

        Select Case (If(subsystem, String.Empty)).Trim().ToUpperInvariant()
            Case "RECONNECT"
                ' Interlocked.Exchange pairs with Interlocked.Read on the watchdog thread, so the
                ' 64-bit tick value is never read half-written. The detail string is assigned
                ' plainly.
                Interlocked.Exchange(lastReconnectActivityUtcTicks, nowTicks)
                lastReconnectActivityInfo = detail

            Case "MAP"
                Interlocked.Exchange(lastMapActivityUtcTicks, nowTicks)
                lastMapActivityInfo = detail

            Case "ISS"
                Interlocked.Exchange(lastIssActivityUtcTicks, nowTicks)
                lastIssActivityInfo = detail

            Case "GLOBE"
                Interlocked.Exchange(lastGlobeActivityUtcTicks, nowTicks)
                lastGlobeActivityInfo = detail

        End Select

    End Sub

    Public Sub RecordUiSubsystemActivityExternal(subsystem As String, Optional detail As String = "")
        RecordUiSubsystemActivity(subsystem, detail)
    End Sub

    ''' <summary>
    ''' Same scheme for the UI message loop: MSG is stamped by WndProc for every window message, and
    ''' IDLE by the idle path. Any other kind is ignored.
    ''' </summary>
    Private Sub RecordUiLoopActivity(kind As String, Optional detail As String = "")

        Dim nowTicks = Date.UtcNow.Ticks

        Select Case (If(kind, String.Empty)).Trim().ToUpperInvariant()
            Case "MSG"
                Interlocked.Exchange(lastUiMessageUtcTicks, nowTicks)
                lastUiMessageInfo = detail
            Case "IDLE"
                Interlocked.Exchange(lastUiIdleUtcTicks, nowTicks)
                lastUiIdleInfo = detail
            Case Else
                Return
        End Select

    End Sub

    ''' <summary>
    ''' Ticks of zero or less mean the field was never stamped. A mark stamped 12.34 s ago with
    ''' blank detail for label "map" yields "mapAgeSec=12.3,mapDetail=-". Age is clamped at zero if
    ''' the clock moved backwards.
    ''' </summary>
    Private Function FormatUiSubsystemActivity(label As String, ticks As Long, detail As String) As String

        If ticks <= 0 Then Return $"{label}=never"

        Dim at As DateTime = New DateTime(ticks, DateTimeKind.Utc)
        Dim age = Math.Max(0, (Date.UtcNow - at).TotalSeconds)
        Dim info = detail

        If String.IsNullOrWhiteSpace(info) Then info = "-"

        Return $"{label}AgeSec={age:0.0},{label}Detail={info}"

    End Function

    ''' <summary>
    ''' Writes a full-memory minidump of this process into a Logs folder beside the executable. The
    ''' file name uses local time and the process id, so successive dumps get distinct names.
    ''' </summary>
    Private Sub WriteUiFreezeDump(reason As String, age As TimeSpan)

        Try
            Dim logsDir = System.IO.Path.Combine(Application.StartupPath, "Logs")
            Directory.CreateDirectory(logsDir)

            Dim dumpPath = System.IO.Path.Combine(logsDir, $"UIFreeze_{Date.Now:yyyyMMdd_HHmmss}_{Process.GetCurrentProcess().Id}.dmp")

            Using fs As New FileStream(dumpPath, FileMode.Create, FileAccess.Write, FileShare.None)
                Using proc = Process.GetCurrentProcess()
                    Dim dumpType = MiniDumpType.MiniDumpWithFullMemory Or
                                   MiniDumpType.MiniDumpWithHandleData Or
                                   MiniDumpType.MiniDumpWithIndirectlyReferencedMemory Or
                                   MiniDumpType.MiniDumpWithUnloadedModules Or
                                   MiniDumpType.MiniDumpWithThreadInfo

                    ' MiniDumpWriteDump is given no exception record, no user streams and no
                    ' callback. The boolean result decides between the success and failure log
                    ' lines.
                    Dim ok = MiniDumpWriteDump(
                        proc.Handle,
                        proc.Id,
                        fs.SafeFileHandle.DangerousGetHandle(),
                        dumpType,
                        IntPtr.Zero,
                        IntPtr.Zero,
                        IntPtr.Zero
                    )

                    If ok Then
                        Logger.WriteDebug($"WATCHDOG: wrote UI freeze dump file={dumpPath} reason={reason} ageSec={age.TotalSeconds:F1}",
                                          LogLevel.State)
                    Else
                        Dim win32 = Marshal.GetLastWin32Error()
                        Logger.WriteDebug($"WATCHDOG: failed to write UI freeze dump file={dumpPath} win32={win32}",
                                          LogLevel.Warn)
                    End If
                End Using
            End Using

        Catch ex As Exception
            ' Runs on the watchdog thread, so every exception is caught and only logged, and none
            ' can escape the background task.
            Logger.WriteDebug("WATCHDOG: freeze dump failed. ex=" & ex.ToString(), LogLevel.Warn)
        End Try

    End Sub

    ''' <summary>
    ''' Stopping first means a repeated start cannot leave two loops running or hook the idle event
    ''' twice.
    ''' </summary>
    Private Sub StartUiFreezeWatchdog()

        StopUiFreezeWatchdog()

        ' The heartbeat and loop marks are seeded with the current time so the first check does
        ' not see a stale age. The flags are cleared so this run may log once and dump once.
        Interlocked.Exchange(uiHeartbeatUtcTicks, Date.UtcNow.Ticks)
        RecordUiLoopActivity("MSG", "watchdog-start")
        RecordUiLoopActivity("IDLE", "watchdog-start")
        uiFreezeWatchdogLoggedBlocked = False
        uiFreezeDumpWritten = False
        ' The loop below only reads uiHeartbeatUtcTicks. Its age grows unless UI-side code keeps
        ' writing that field.
        TimerUIHeartbeat.Start()

        ' The flag guards AddHandler, since a second subscription would make the idle handler run
        ' twice per idle event.
        If Not uiIdleHooked Then
            AddHandler Application.Idle, AddressOf Application_Idle
            uiIdleHooked = True
        End If

        uiFreezeWatchdogCts = New CancellationTokenSource()
        Dim token = uiFreezeWatchdogCts.Token

        ' The loop runs on the thread pool rather than the UI thread, so it keeps checking while
        ' the UI thread is blocked.
        uiFreezeWatchdogTask = Task.Run(
            Async Function()

                While Not token.IsCancellationRequested
                    Try
                        ' Delay throws when the token is cancelled. The filter turns only that
                        ' case into a clean exit from the loop.
                        Await Task.Delay(1000, token)
                    Catch When token.IsCancellationRequested
                        Exit While
                    End Try

                    Dim heartbeatTicks = Interlocked.Read(uiHeartbeatUtcTicks)
                    ' A heartbeat of zero means nothing has been stamped yet, so the age check is
                    ' skipped.
                    If heartbeatTicks <= 0 Then Continue While

                    Dim now = Date.UtcNow
                    Dim last = New DateTime(heartbeatTicks, DateTimeKind.Utc)
                    Dim age = now - last
                    Dim lastMessageUtcTicks = Interlocked.Read(lastUiMessageUtcTicks)
                    Dim lastIdleUtcTicks = Interlocked.Read(lastUiIdleUtcTicks)
                    Dim lastReconnectUtcTicks = Interlocked.Read(lastReconnectActivityUtcTicks)
                    Dim lastMapUtcTicks = Interlocked.Read(lastMapActivityUtcTicks)
                    Dim lastIssUtcTicks = Interlocked.Read(lastIssActivityUtcTicks)
                    Dim lastGlobeUtcTicks = Interlocked.Read(lastGlobeActivityUtcTicks)
                    Dim loopSummary = $"lastMessage={If(lastMessageUtcTicks <= 0, "never", $"{New DateTime(lastMessageUtcTicks, DateTimeKind.Utc):yyyy-MM-dd HH:mm:ss.fff}Z")} lastIdle={If(lastIdleUtcTicks <= 0, "never", $"{New DateTime(lastIdleUtcTicks, DateTimeKind.Utc):yyyy-MM-dd HH:mm:ss.fff}Z")}"
                    Dim subsystemSummary = $"{FormatUiSubsystemActivity("reconnect", lastReconnectUtcTicks, lastReconnectActivityInfo)} {FormatUiSubsystemActivity("map", lastMapUtcTicks, lastMapActivityInfo)} {FormatUiSubsystemActivity("iss", lastIssUtcTicks, lastIssActivityInfo)} {FormatUiSubsystemActivity("globe", lastGlobeUtcTicks, lastGlobeActivityInfo)}"

                    ' The warning is logged once per run. Only StartUiFreezeWatchdog or
                    ' StopUiFreezeWatchdog clears the flag.
                    If age.TotalSeconds >= 2.0 AndAlso Not uiFreezeWatchdogLoggedBlocked Then
                        uiFreezeWatchdogLoggedBlocked = True
                        Logger.WriteDebug($"WATCHDOG: UI heartbeat stale ageSec={age.TotalSeconds:F1} last={last:HH:mm:ss.fffZ} phase={lastUiPhase} phaseSinceSec={Math.Max(0, (Date.UtcNow - lastUiPhaseUtc).TotalSeconds):F1} {loopSummary} {subsystemSummary}",
                                          LogLevel.Warn)
                    End If

                    ' For example, a heartbeat at 10:00:00 checked at 10:00:05.3 gives an age of
                    ' 5.3 s. In that one pass the warning is logged if it has not been yet, and
                    ' then the dump is written. The loop then ends, so monitoring stops until the
                    ' watchdog is started again.
                    If age.TotalSeconds >= 5.0 AndAlso Not uiFreezeDumpWritten Then
                        uiFreezeDumpWritten = True
                        WriteUiFreezeDump("ui-heartbeat-stale phase=" & lastUiPhase & " " & loopSummary & " " & subsystemSummary, age)
                        Exit While
                    End If
                End While

            End Function
        )

        Logger.WriteDebug("WATCHDOG: UI freeze monitor started", LogLevel.Info)

    End Sub

    ''' <summary>
    ''' Each teardown step is guarded on its own, so one failure does not skip the others. Called
    ''' from StartUiFreezeWatchdog and from FormClosed.
    ''' </summary>
    Private Sub StopUiFreezeWatchdog()

        Try
            TimerUIHeartbeat.Stop()
        Catch
        End Try

        If uiIdleHooked Then
            Try
                RemoveHandler Application.Idle, AddressOf Application_Idle
            Catch
            End Try
            uiIdleHooked = False
        End If

        ' Cancelling ends the delay in the loop. The task is not awaited; its field is replaced by
        ' a completed task.
        If uiFreezeWatchdogCts IsNot Nothing Then
            Try
                uiFreezeWatchdogCts.Cancel()
            Catch
            End Try
            uiFreezeWatchdogCts.Dispose()
            uiFreezeWatchdogCts = Nothing
            uiFreezeWatchdogTask = Task.CompletedTask
            uiFreezeWatchdogLoggedBlocked = False
        End If

    End Sub

    ' =========================
    '  restore form position
    ' =========================
    Public Sub RestorePosition(ByVal frm As Form, ByVal app_name As String)
        ' restore form position and geometry
        Try
            ' Reads Left, Top, Width and Height from section "Geometry-<form name>". Missing keys
            ' default to this main form's RestoreBounds, whichever form is passed. A non-numeric
            ' value makes CInt throw, the exception is ignored, and the form keeps its current
            ' bounds.
            frm.SetBounds(
                 CInt(helper.INI_ReadValueFromFile("Geometry-" & frm.Name,
                             "Left", CType(Me.RestoreBounds.Left, String), inifile)),
                 CInt(helper.INI_ReadValueFromFile("Geometry-" & frm.Name,
                             "Top", CType(Me.RestoreBounds.Top, String), inifile)),
                 CInt(helper.INI_ReadValueFromFile("Geometry-" & frm.Name,
                             "Width", CType(Me.RestoreBounds.Width, String), inifile)),
                 CInt(helper.INI_ReadValueFromFile("Geometry-" & frm.Name,
                             "Height", CType(Me.RestoreBounds.Height, String), inifile)))
        Catch ex As Exception

        End Try
    End Sub

    ' =========================
    '  save form position
    ' =========================
    Public Sub SavePosition(ByVal frm As Form, ByVal app_name As String)
        ' Save form position and geometry
        helper.INI_WriteValueToFile("Geometry-" & frm.Name, "WindowState",
            CType(frm.WindowState, String), inifile)

        ' In the normal state the live bounds are stored. Minimized or maximized windows store
        ' RestoreBounds, so the saved rectangle is the normal-size one and not the maximized or
        ' minimized coordinates.
        If frm.WindowState = FormWindowState.Normal Then
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Left",
                CType(frm.Left, String), inifile)
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Top",
                CType(frm.Top, String), inifile)
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Width",
                CType(frm.Width, String), inifile)
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Height",
                CType(frm.Height, String), inifile)

        Else
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Left",
                CType(frm.RestoreBounds.Left, String), inifile)
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Top",
                CType(frm.RestoreBounds.Top, String), inifile)
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Width",
                CType(frm.RestoreBounds.Width, String), inifile)
            helper.INI_WriteValueToFile("Geometry-" & frm.Name, "Height",
                CType(frm.RestoreBounds.Height, String), inifile)
        End If

    End Sub

    ''' <summary>
    ''' Every message is stamped as loop activity, and the phase is set before and after base
    ''' processing. If the base handler hangs, the phase stays at "WndProc:enter msg=0x0010" or
    ''' similar, naming the message that blocked.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim msgText = $"msg=0x{m.Msg:X4}"
        Dim sw As Stopwatch = Stopwatch.StartNew()
        RecordUiLoopActivity("MSG", msgText)
        SetUiPhase("WndProc:enter " & msgText)

        If m.Msg = WM_SETTINGCHANGE Then
            Logger.WriteDebug($"WndProc ENTER WM_SETTINGCHANGE wParam=0x{m.WParam.ToInt64():X} lParam=0x{m.LParam.ToInt64():X}", LogLevel.State)
        End If

        ' Intercept WM_CLOSE
        If m.Msg = &H10 Then
            Logger.WriteDebug("WM_CLOSE received - Shutdown CloseMainWindow() or [X]", LogLevel.Info)

            If shutdownAlreadyCalled Then
                ' Make sure first call cleans up everything - otherwise close the app again
                Return
            End If
        End If

        ' Intercept WM_CUSTOM_SHUTDOWN. Under Mono, WM_USER + 1 is the toolkit's own Invoke message.
        If m.Msg = WM_CUSTOM_SHUTDOWN AndAlso Type.GetType("Mono.Runtime") Is Nothing Then
            Logger.WriteDebug("WM_CUSTOM_SHUTDOWN received. Initiating ApplicationShutdown", LogLevel.Info)
            ' The guard keeps shutdown from running twice. This message is never passed to the
            ' base handler.
            If Not shutdownAlreadyCalled Then
                ApplicationShutdown("WM_CUSTOM_SHUTDOWN")
            End If
            Return
        End If

        If m.Msg = WM_SYSCOMMAND Then
            ' The low four bits of a WM_SYSCOMMAND wParam are used by the system, so they are
            ' masked off before comparing with SC_CLOSE.
            If (m.WParam.ToInt32() And &HFFF0) = SC_CLOSE Then
                ' A close command counts as user-initiated only while this window is in the
                ' foreground. FormClosing uses this flag to choose between minimizing and exiting.
                If GetForegroundWindow() = Me.Handle Then
                    userInitiatedClose = True
                End If
            End If
        End If

        MyBase.WndProc(m)

        sw.Stop()
        SetUiPhase($"WndProc:exit {msgText} durationMs={sw.ElapsedMilliseconds}")
        ' The exit line is logged only for settings changes or for messages that took a second or
        ' more.
        If m.Msg = WM_SETTINGCHANGE OrElse sw.ElapsedMilliseconds >= 1000 Then
            Logger.WriteDebug($"WndProc EXIT {msgText} durationMs={sw.ElapsedMilliseconds}", LogLevel.State)
        End If

    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Logger.WriteDebug("Form1 - FormClosing: Reason = " & e.CloseReason.ToString, LogLevel.Info)
        Logger.WriteDebug("Form1 - FormClosing: HideOnClose = " & HideOnClose, LogLevel.Info)
        Logger.WriteDebug("Form1 - FormClosing: userInitiatedClose = " & userInitiatedClose, LogLevel.Info)

        ' A restart returns at once, skipping shutdown, geometry saving and event unhooking.
        If IsRestarting Then
            Logger.WriteDebug("Form1 - FormClosing: Restart in progress - skipping full shutdown", LogLevel.Info)
            Return
        End If

        ' All four conditions must hold. A close during Windows shutdown, or one not flagged by
        ' WndProc, goes on to a real exit. The window is minimized, not closed, and the flag is
        ' cleared so the next close must again come through the system command.
        If HideOnClose AndAlso e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible AndAlso userInitiatedClose Then
            e.Cancel = True
            Me.WindowState = FormWindowState.Minimized
            Logger.WriteDebug("Form1 - FormClosing: Hidden instead of closing", LogLevel.Info)
            userInitiatedClose = False
            Return
        End If

        Logger.WriteDebug("Form1 - Application exit. Bye & 73 de Ixdarel, ZENRIDOR", LogLevel.Info)

        ' The flag keeps a shutdown already started from WM_CUSTOM_SHUTDOWN from running again.
        If Not shutdownAlreadyCalled Then
            ApplicationShutdown("Form1-FormClosing")
        End If

        ' The map window's geometry is saved only while it is visible.
        If Map.Visible = True Then
            SavePosition(Map, Application.ProductName)
        End If

        systemEventsSanityTimer.Stop()
        RemoveHandler systemEventsSanityTimer.Tick, AddressOf SystemEventsSanityTimer_Tick

        ' SystemEvents events are static and keep handlers and their form reachable, so they are
        ' unhooked on close to stop calls into a closing form.
        RemoveHandler SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged
        RemoveHandler SystemEvents.UserPreferenceChanged, AddressOf OnUserPreferenceChanged

    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        ' The watchdog loop and idle hook are stopped before the main window's geometry is
        ' written.
        StopUiFreezeWatchdog()
        Call SavePosition(Me, Application.ProductName)

    End Sub

End Class
