' Keeps the main window's status, diagnostics and connection state in step with the radio, cluster
' and system events. TCI status notifications are passed on to writeConnStatus only when they
' change, and the tray icon changes only on the "running" and "error" states. When the user
' changes a system preference, a UI-environment dump is posted to the UI thread and written to the
' log under the "UIENV:" prefix. Thread and unhandled exceptions are also logged. The spot filter
' checkboxes are built and torn down in matching pairs, and their state is saved to the INI file.
' stopAllConnections shuts down each subsystem that its restart flags select, and
' HamlibConnectWorker connects the rig and feeds frequency events into the RX labels.
Imports System.Globalization
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Only "TCI" notifications are handled. A repeated identical state/text pair is swallowed by
    ''' comparing ordinally against the last pair passed on. Both fields are updated before
    ''' writeConnStatus runs, so a re-entrant duplicate notification is already filtered.
    ''' </summary>
    Private Sub OnTciConnectionStatusChanged(state As String, txt As String, conntype As String)
        If conntype <> "TCI" Then Return
        If Not String.Equals(lastTciStatusState, state, StringComparison.Ordinal) OrElse
           Not String.Equals(lastTciStatusText, txt, StringComparison.Ordinal) Then
            lastTciStatusState = state
            lastTciStatusText = txt
            writeConnStatus(state, txt, conntype)
        End If
    End Sub

    Private Sub SetControlTextIfChanged(ctrl As Control, value As String)
        If ctrl.Text <> value Then ctrl.Text = value
    End Sub

    Private Sub SetControlForeColorIfChanged(ctrl As Control, value As Color)
        If ctrl.ForeColor <> value Then ctrl.ForeColor = value
    End Sub

    ''' <summary>
    ''' Only "running" and "error" change the icon. Any other state returns before lastTciTrayState
    ''' is recorded. So after "running", then "connecting", then "running", the second "running" is
    ''' skipped because the recorded state is still "running".
    ''' </summary>
    Private Sub SetTciTrayIconIfChanged(state As String)
        If lastTciTrayState = state Then Return
        Select Case state
            Case "running"
                tray.Icon = My.Resources.cluster_tci_bridge_online
            Case "error"
                tray.Icon = My.Resources.cluster_tci_bridge_offline
            Case Else
                Return
        End Select
        lastTciTrayState = state
    End Sub

    ''' <summary>
    ''' Writes a block of DebugLevel lines bracketed by begin and end markers. Any exception aborts
    ''' the rest of the dump and produces a single Warn line instead. Per-control and per-font
    ''' failures are caught inside their own helpers, so they don't stop the dump.
    ''' </summary>
    Private Sub LogUiEnvironmentDiagnostics()
        Try
            Logger.WriteDebug("UIENV: ===== begin =====", LogLevel.DebugLevel)
            Logger.WriteDebug($"UIENV: OS={Environment.OSVersion.VersionString} CLR={Environment.Version} Is64BitOS={Environment.Is64BitOperatingSystem} Is64BitProcess={Environment.Is64BitProcess}", LogLevel.DebugLevel)
            Logger.WriteDebug($"UIENV: Culture={CultureInfo.CurrentCulture.Name} UICulture={CultureInfo.CurrentUICulture.Name}", LogLevel.DebugLevel)
            Logger.WriteDebug($"UIENV: VisualStyles={Application.RenderWithVisualStyles} HighContrast={SystemInformation.HighContrast} TerminalServerSession={SystemInformation.TerminalServerSession} BootMode={SystemInformation.BootMode}", LogLevel.DebugLevel)
            Logger.WriteDebug($"UIENV: Form AutoScaleMode={AutoScaleMode} AutoScaleDimensions={FormatSizeF(AutoScaleDimensions)} CurrentAutoScaleDimensions={FormatSizeF(CurrentAutoScaleDimensions)} Font={DescribeFont(Font)}", LogLevel.DebugLevel)

            ' CreateGraphics needs the window handle, and the Using block disposes the Graphics.
            ' DPI values use the invariant culture, so they read like "96.00" whatever the user's
            ' decimal separator is.
            Using gfx = Me.CreateGraphics()
                Logger.WriteDebug($"UIENV: Form GraphicsDpi={gfx.DpiX.ToString("F2", CultureInfo.InvariantCulture)}x{gfx.DpiY.ToString("F2", CultureInfo.InvariantCulture)} DeviceDpi={SafeGetDeviceDpi(Me)} Bounds={Bounds.Width}x{Bounds.Height} Client={ClientSize.Width}x{ClientSize.Height}", LogLevel.DebugLevel)
            End Using

            ' One line per monitor, with geometry as WxH+X+Y. A monitor placed left of the primary
            ' shows a negative X, e.g. 1920x1080+-1920+0.
            For Each scr As Screen In Screen.AllScreens
                Logger.WriteDebug($"UIENV: Screen Device={scr.DeviceName} Primary={scr.Primary} Bounds={scr.Bounds.Width}x{scr.Bounds.Height}+{scr.Bounds.X}+{scr.Bounds.Y} WorkingArea={scr.WorkingArea.Width}x{scr.WorkingArea.Height}+{scr.WorkingArea.X}+{scr.WorkingArea.Y} BitsPerPixel={scr.BitsPerPixel}", LogLevel.DebugLevel)
            Next

            ' A missing key or value is logged as "<null>" rather than failing.
            LogRegistryUiValue("HKEY_CURRENT_USER\Control Panel\Desktop", "LogPixels")
            LogRegistryUiValue("HKEY_CURRENT_USER\Control Panel\Desktop", "Win8DpiScaling")
            LogRegistryUiValue("HKEY_CURRENT_USER\Control Panel\Desktop", "DesktopDPIOverride")
            LogRegistryUiValue("HKEY_CURRENT_USER\Control Panel\Desktop\WindowMetrics", "AppliedDPI")
            LogRegistryUiValue("HKEY_CURRENT_USER\Software\Microsoft\Accessibility", "TextScaleFactor")

            Logger.WriteDebug($"UIENV: SystemFonts MessageBox={DescribeFont(SystemFonts.MessageBoxFont)} Menu={DescribeFont(SystemFonts.MenuFont)} Caption={DescribeFont(SystemFonts.CaptionFont)} Status={DescribeFont(SystemFonts.StatusFont)}", LogLevel.DebugLevel)
            ' Measures fixed sample strings so font substitution and scaling differences show up
            ' as pixel sizes. The last call measures with the form's own font for comparison.
            LogMeasuredFont("Segoe UI", 9.0F, FontStyle.Regular, "Cluster")
            LogMeasuredFont("Microsoft Sans Serif", 8.25F, FontStyle.Regular, "Cluster")
            LogMeasuredFont("Microsoft Sans Serif", 9.75F, FontStyle.Regular, "Telnet")
            LogMeasuredFont(Font.Name, Font.SizeInPoints, Font.Style, "Telnet")

            LogControlMetrics(Me)
            LogControlMetrics(MenuStrip1)
            LogControlMetrics(GroupBoxRadio)
            LogControlMetrics(GroupBoxTelnet)
            LogControlMetrics(GroupBoxSpots)
            LogControlMetrics(GroupBoxRaw)
            LogControlMetrics(DataGridViewSpots)
            LogControlMetrics(DataGridViewCluster)
            LogControlMetrics(LblRX0)
            LogControlMetrics(LblRX1)
            LogControlMetrics(LblRX0small)
            LogControlMetrics(LblRX1small)
            LogControlMetrics(lblTelnetOutput)

            ' settingsForm may not exist yet, in which case its tab pages are not logged.
            If settingsForm IsNot Nothing Then
                Logger.WriteDebug($"UIENV: settingsForm AutoScaleMode={settingsForm.AutoScaleMode} AutoScaleDimensions={FormatSizeF(settingsForm.AutoScaleDimensions)} CurrentAutoScaleDimensions={FormatSizeF(settingsForm.CurrentAutoScaleDimensions)} Font={DescribeFont(settingsForm.Font)}", LogLevel.DebugLevel)
                LogControlMetrics(settingsForm)
                LogControlMetrics(settingsForm.TabControl1)
                LogControlMetrics(settingsForm.tabGeneral)
                LogControlMetrics(settingsForm.tabTCI)
                LogControlMetrics(settingsForm.tabTelnetServers)
                LogControlMetrics(settingsForm.tabSpotFilter)
                LogControlMetrics(settingsForm.tabMap)
                LogControlMetrics(settingsForm.tabSWL)
                LogControlMetrics(settingsForm.tabADIF)
                LogControlMetrics(settingsForm.tabPST)
                LogControlMetrics(settingsForm.tabTelnetOutput)
                LogControlMetrics(settingsForm.tabUDOutput)
                LogControlMetrics(settingsForm.tabWebserver)
            End If

            Logger.WriteDebug("UIENV: ===== end =====", LogLevel.DebugLevel)
        Catch ex As Exception
            ' ex.ToString() is used here so the stack trace is kept, unlike the helpers, which log
            ' only the message.
            Logger.WriteDebug("UIENV: diagnostics failed: " & ex.ToString(), LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' The Font constructor may substitute another family when the requested one is missing. That
    ''' is why the requested and actual names are both logged. TextRenderer.MeasureText returns the
    ''' pixel size the sample would occupy.
    ''' </summary>
    Private Sub LogMeasuredFont(fontName As String, fontSize As Single, style As FontStyle, sampleText As String)
        Try
            Using fnt As New Font(fontName, fontSize, style, GraphicsUnit.Point)
                Dim measuredSize = TextRenderer.MeasureText(sampleText, fnt)
                Logger.WriteDebug($"UIENV: Measure fontRequest='{fontName}' size={fontSize.ToString("F2", CultureInfo.InvariantCulture)} style={style} actual='{fnt.FontFamily.Name}' em={fnt.SizeInPoints.ToString("F2", CultureInfo.InvariantCulture)} sample='{sampleText}' result={measuredSize.Width}x{measuredSize.Height}", LogLevel.DebugLevel)
            End Using
        Catch ex As Exception
            Logger.WriteDebug($"UIENV: Measure fontRequest='{fontName}' failed: {ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is silently ignored. The per-control Try means one failing control does not abort
    ''' LogUiEnvironmentDiagnostics. Control text is shortened by TrimForLog to keep each entry on
    ''' one line.
    ''' </summary>
    Private Sub LogControlMetrics(ctl As Control)
        If ctl Is Nothing Then Return
        Try
            Logger.WriteDebug($"UIENV: Control name={ctl.Name} type={ctl.GetType().FullName} text='{TrimForLog(ctl.Text)}' font={DescribeFont(ctl.Font)} bounds={ctl.Left},{ctl.Top},{ctl.Width},{ctl.Height} client={ctl.ClientSize.Width}x{ctl.ClientSize.Height} margin={ctl.Margin.Left},{ctl.Margin.Top},{ctl.Margin.Right},{ctl.Margin.Bottom} padding={ctl.Padding.Left},{ctl.Padding.Top},{ctl.Padding.Right},{ctl.Padding.Bottom} autosize={ctl.AutoSize} visible={ctl.Visible} deviceDpi={SafeGetDeviceDpi(ctl)}", LogLevel.DebugLevel)
        Catch ex As Exception
            Logger.WriteDebug($"UIENV: Control metrics failed for {ctl.Name}: {ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Example: a 9-point regular Segoe UI font gives "Segoe UI,9.00pt,Regular,Point", and a
    ''' Nothing font gives "&lt;null&gt;".
    ''' </summary>
    Private Shared Function DescribeFont(fnt As Font) As String
        If fnt Is Nothing Then Return "<null>"
        Return $"{fnt.FontFamily.Name},{fnt.SizeInPoints.ToString("F2", CultureInfo.InvariantCulture)}pt,{fnt.Style},{fnt.Unit}"
    End Function

    ''' <summary>
    ''' Example: SizeF(6, 13) becomes "6.00x13.00", using the invariant culture.
    ''' </summary>
    Private Shared Function FormatSizeF(value As SizeF) As String
        Return $"{value.Width.ToString("F2", CultureInfo.InvariantCulture)}x{value.Height.ToString("F2", CultureInfo.InvariantCulture)}"
    End Function

    ''' <summary>
    ''' Reads DeviceDpi through reflection, so the call still works on a type without that property.
    ''' It returns -1 for Nothing input, a missing property, a Nothing value or any exception, so -1
    ''' in the log means "unavailable".
    ''' </summary>
    Private Shared Function SafeGetDeviceDpi(ctl As Object) As Integer
        Try
            If ctl Is Nothing Then Return -1

            Dim prop = ctl.GetType().GetProperty("DeviceDpi", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)
            If prop Is Nothing Then Return -1

            Dim value = prop.GetValue(ctl, Nothing)
            If value Is Nothing Then Return -1

            Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' With a full key path, Registry.GetValue returns Nothing when the key is absent. It returns
    ''' the Nothing default when the value name is absent, so both cases log as "&lt;null&gt;". An
    ''' invalid root or denied access lands in the Catch.
    ''' </summary>
    Private Sub LogRegistryUiValue(keyPath As String, valueName As String)
        Try
            Dim value = Registry.GetValue(keyPath, valueName, Nothing)
            Logger.WriteDebug($"UIENV: Registry {keyPath} {valueName}={If(value Is Nothing, "<null>", value.ToString())}", LogLevel.DebugLevel)
        Catch ex As Exception
            Logger.WriteDebug($"UIENV: Registry read failed {keyPath} {valueName}: {ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing or empty is returned unchanged. CR and LF each become a space, so "A" &amp; vbCrLf
    ''' &amp; "B" becomes "A  B". A result over 80 characters is cut to 80 and given "...", for 83
    ''' in total.
    ''' </summary>
    Private Shared Function TrimForLog(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim normalized = value.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If normalized.Length > 80 Then
            Return normalized.Substring(0, 80) & "..."
        End If
        Return normalized
    End Function

    ''' <summary>
    ''' The active-control lookup has its own empty Catch so the exception still gets logged if that
    ''' lookup fails. Memory is shown in whole MiB by integer division, e.g. 157286400 bytes gives
    ''' 150. GetTotalMemory(False) reads the managed heap without forcing a collection.
    ''' </summary>
    Private Sub OnThreadException(sender As Object, e As ThreadExceptionEventArgs)
        Dim activeCtrl As String = "none"
        Try
            Dim af = Form.ActiveForm
            If af IsNot Nothing AndAlso af.ActiveControl IsNot Nothing Then
                activeCtrl = af.ActiveControl.Name & " (" & af.ActiveControl.GetType().Name & ")"
            End If
        Catch
        End Try
        Dim memMB = Process.GetCurrentProcess().PrivateMemorySize64 \ 1048576
        Dim gcMB = GC.GetTotalMemory(False) \ 1048576
        Logger.WriteDebug($"THREAD EXCEPTION: {e.Exception}" &
                          $" | ActiveControl={activeCtrl}" &
                          $" | ProcessMemMB={memMB}" &
                          $" | GCMemMB={gcMB}", LogLevel.State)
    End Sub

    ''' <summary>
    ''' ExceptionObject is typed Object, so ToString() is used to get its details.
    ''' </summary>
    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        Logger.WriteDebug("UNHANDLED EXCEPTION: " & e.ExceptionObject.ToString(), LogLevel.State)
    End Sub

    ''' <summary>
    ''' SystemEvents may raise this off the UI thread. BeginInvoke posts the diagnostics to the UI
    ''' thread without blocking the sender. BeginInvoke needs a live handle, so a disposed or
    ''' handle-less form returns after logging only the ENTER line.
    ''' </summary>
    Private Sub OnUserPreferenceChanged(sender As Object, e As UserPreferenceChangedEventArgs)
        Try
            Logger.WriteDebug($"SystemEvents.UserPreferenceChanged ENTER category={e.Category}", LogLevel.State)
            If Me Is Nothing OrElse Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            Me.BeginInvoke(Sub()
                                Logger.WriteDebug("SystemEvents.UserPreferenceChanged INVOKE ui thread", LogLevel.State)
                                LogUiEnvironmentDiagnostics()
                                Logger.WriteDebug("SystemEvents.UserPreferenceChanged openForms=" & GetOpenFormsSummary(), LogLevel.State)
                                Logger.WriteDebug("SystemEvents.UserPreferenceChanged EXIT", LogLevel.State)
                            End Sub)
        Catch ex As Exception
            Logger.WriteDebug("SystemEvents.UserPreferenceChanged log failed: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    Private Function GetOpenFormsSummary() As String
        Try
            Dim entries As New List(Of String)()
            For Each f As Form In Application.OpenForms
                entries.Add($"{f.Name}:{f.GetType().Name}:visible={f.Visible}:handle={f.IsHandleCreated}:disposed={f.IsDisposed}")
            Next
            If entries.Count = 0 Then Return "<none>"
            Return String.Join("|", entries)
        Catch ex As Exception
            Return "n/a:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Calling this again while the controls are shown does nothing. The grid's original Top and
    ''' Height are captured only the first time (-1 marks "not yet captured"), so add/remove cycles
    ''' don't compound the shrink. Example: a height of 400 becomes 370 with Top at 50.
    ''' </summary>
    Private Sub AddControlGroupBoxSpots()
        If spotsControlsVisible Then Return
        If originalDataGridViewSpotsTop = -1 Then
            originalDataGridViewSpotsTop = DataGridViewSpots.Top
            originalDataGridViewSpotsHeight = DataGridViewSpots.Height
        End If
        DataGridViewSpots.Top = 50
        DataGridViewSpots.Height = originalDataGridViewSpotsHeight - 30
        ' All four checkboxes share this one Font instance, and RemoveControlGroupBoxSpots
        ' disposes it through chkWorked.Font.
        Dim stdfnt As Font = New Font("Arial", 9, FontStyle.Regular)
        chkWorked = New CheckBox() With {.Text = "worked", .Left = 10, .Top = 30, .AutoSize = True, .Font = stdfnt}
        ' Each box is placed 20 px after the Right edge of the box before it, on the same row as
        ' chkWorked.
        chkNewOne = New CheckBox() With {.Text = "new one", .Left = chkWorked.Right + 20, .Top = chkWorked.Top, .AutoSize = True, .Font = stdfnt}
        chkNewBand = New CheckBox() With {.Text = "new band", .Left = chkNewOne.Right + 20, .Top = chkWorked.Top, .AutoSize = True, .Font = stdfnt}
        chkNewBandMode = New CheckBox() With {.Text = "new band/mode", .Left = chkNewBand.Right + 20, .Top = chkWorked.Top, .AutoSize = True, .Font = stdfnt}
        ' lblADIFInfo is moved into the group box across its top row and anchored left and right
        ' so it stretches when the group box resizes.
        GroupBoxSpots.Controls.Add(lblADIFInfo)
        lblADIFInfo.AutoSize = False
        lblADIFInfo.Location = New Point(10, 10)
        lblADIFInfo.Width = GroupBoxSpots.Width - 14
        lblADIFInfo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblADIFInfo.TextAlign = ContentAlignment.MiddleRight
        GroupBoxSpots.Controls.AddRange({chkWorked, chkNewOne, chkNewBand, chkNewBandMode})
        AddHandler chkWorked.CheckedChanged, AddressOf FilterSpotTable
        AddHandler chkNewOne.CheckedChanged, AddressOf FilterSpotTable
        AddHandler chkNewBand.CheckedChanged, AddressOf FilterSpotTable
        AddHandler chkNewBandMode.CheckedChanged, AddressOf FilterSpotTable
        ' The INI value holds one character per box in the order worked, new one, new band, new
        ' band/mode, e.g. "0101" checks new one and new band/mode. A value shorter than 4
        ' characters leaves all four unchecked. The handlers are already attached, so each
        ' restored check runs FilterSpotTable, which applies the filter and writes the state back.
        Dim FilterState = helper.INI_ReadValueFromFile("QSOImport", "FilterState", "0000", inifile)
        Try
            If FilterState.Length >= 4 Then
                chkWorked.Checked = FilterState(0) = "1"c
                chkNewOne.Checked = FilterState(1) = "1"c
                chkNewBand.Checked = FilterState(2) = "1"c
                chkNewBandMode.Checked = FilterState(3) = "1"c
            End If
        Catch ex As Exception
        End Try
        ' The flag is set last, so an early exception leaves the next call free to try again.
        spotsControlsVisible = True
    End Sub

    ''' <summary>
    ''' Does nothing unless the controls are shown. The grid geometry is restored only if it was
    ''' captured. The shared font is read from chkWorked before the boxes are disposed, then
    ''' disposed once. lblADIFInfo is left in the group box.
    ''' </summary>
    Private Sub RemoveControlGroupBoxSpots()
        If Not spotsControlsVisible Then Return
        If originalDataGridViewSpotsTop <> -1 Then
            DataGridViewSpots.Top = originalDataGridViewSpotsTop
            DataGridViewSpots.Height = originalDataGridViewSpotsHeight
        End If
        Dim spotFnt As Font = If(chkWorked IsNot Nothing, chkWorked.Font, Nothing)
        For Each chk In {chkWorked, chkNewOne, chkNewBand, chkNewBandMode}
            If chk IsNot Nothing Then
                GroupBoxSpots.Controls.Remove(chk)
                chk.Dispose()
            End If
        Next
        spotFnt?.Dispose()
        chkWorked = Nothing
        chkNewOne = Nothing
        chkNewBand = Nothing
        chkNewBandMode = Nothing
        spotsControlsVisible = False
    End Sub

    ''' <summary>
    ''' Runs as the CheckedChanged handler of the four boxes, which exist only while shown. Checked
    ''' boxes are OR-ed into a DataView RowFilter, e.g. worked and new band give "adifstate =
    ''' 'worked' OR adifstate = 'new band'". No box checked clears the filter so every row shows.
    ''' The new band/mode box matches the value 'new mode on band'.
    ''' </summary>
    Private Sub FilterSpotTable(sender As Object, e As EventArgs)
        Dim filterExpressions As New List(Of String)()
        If chkWorked.Checked Then filterExpressions.Add("adifstate = 'worked'")
        If chkNewOne.Checked Then filterExpressions.Add("adifstate = 'new one'")
        If chkNewBand.Checked Then filterExpressions.Add("adifstate = 'new band'")
        If chkNewBandMode.Checked Then filterExpressions.Add("adifstate = 'new mode on band'")
        ' Same character order that AddControlGroupBoxSpots reads back, e.g. only new band checked
        ' gives "0010".
        Dim filterState = If(chkWorked.Checked, "1", "0") & If(chkNewOne.Checked, "1", "0") & If(chkNewBand.Checked, "1", "0") & If(chkNewBandMode.Checked, "1", "0")
        helper.INI_WriteValueToFile("QSOImport", "FilterState", filterState, inifile)
        Dim filterString As String = String.Join(" OR ", filterExpressions)
        If filterExpressions.Count > 0 Then
            spotTable.DefaultView.RowFilter = filterString
        Else
            spotTable.DefaultView.RowFilter = ""
        End If
        UpdateSpotTableCountLabel()
        DataGridViewSpots.ClearSelection()
    End Sub

    ''' <summary>
    ''' Each restart flag gates its own subsystem. The webserver, ISS updates and UDP listener are
    ''' stopped on every call. The telnet output server is stopped only when flagged and present.
    ''' Elapsed times are logged per cluster and overall.
    ''' </summary>
    Public Sub stopAllConnections()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Logger.WriteDebug($"Form1: stopAllConnections() restartTCI={restartTCI}", LogLevel.DebugLevel)
        Logger.WriteDebug($"Form1: stopAllConnections() restartHamlib={restartHamlib}", LogLevel.DebugLevel)
        Logger.WriteDebug($"Form1: stopAllConnections() telnetNeedsRestart={telnetNeedsRestart}", LogLevel.DebugLevel)
        Logger.WriteDebug($"Form1: stopAllConnections() TelnetOutputRestart={TelnetOutputRestart}", LogLevel.DebugLevel)

        If restartHamlib Then
            Thread.Sleep(150)
            commStateHamlib = False
            ' _hamlib is cleared here, and HamlibConnectWorker calls _hamlib.Connect directly, so
            ' a new instance must be assigned before that worker runs.
            If _hamlib IsNot Nothing Then
                Logger.WriteDebug("Hamlib: stopping existing connection...", LogLevel.Info)
                _hamlib.Disconnect()
                _hamlib = Nothing
            End If
        End If

        ' The watchdog is stopped before disconnectTCI. The frequency labels are reset, and the
        ' sent-spots counter shows "0" because the integer is converted to Text.
        If restartTCI Then
            TCIPowerOn = False
            commStateTCI = False
            ListenerWatchDog.Stop()
            disconnectTCI()
            ResetRadioDisplayState()
            LblSpotsSentTCI.Text = 0
            Logger.WriteDebug("Form1: stopAllConnections() TCI disconnected.", LogLevel.DebugLevel)
        End If

        If telnetNeedsRestart Then
            Dim telnetStopSw As Stopwatch = Stopwatch.StartNew()
            ' Each client is flagged as manually stopped and silent before StopTelnet, and its
            ' spot count is zeroed.
            For Each client In clusters
                Dim clusterSw As Stopwatch = Stopwatch.StartNew()
                Logger.WriteDebug($"Form1: stopAllConnections() stopping telnet cluster {client.TelnetHost}:{client.TelnetPort}", LogLevel.Info)
                client.TelnetManuallyStopped = True
                client.SilentStop = True
                client.SpotCount = 0
                client.StopTelnet()
                Logger.WriteDebug($"Form1: stopAllConnections() telnet cluster {client.TelnetHost}:{client.TelnetPort} stopped in {clusterSw.ElapsedMilliseconds}ms", LogLevel.Info)
            Next
            LblSpotsReceivedTelnet.Text = 0
            Logger.WriteDebug("Form1: stopAllConnections() Telnet disconnected.", LogLevel.DebugLevel)
            Logger.WriteDebug($"Form1: stopAllConnections() all telnet clusters stopped in {telnetStopSw.ElapsedMilliseconds}ms", LogLevel.Info)

            ' The list is cleared only after the loop that enumerates it. The binding reset and
            ' refresh then make the cluster grid show the emptied status list.
            clusters.Clear()
            telnetStatusList.Clear()
            telnetBindingSource.ResetBindings(False)
            DataGridViewCluster.Refresh()
        End If

        Webserver.ShutDownWebserver()
        ISSManager.StopISSUpdates()
        ' The ISS status row is reported as disabled on every call, whatever its previous state.
        writeConnStatus("disabled", "ISS: disabled in setup", "ISS")
        UDPListener.stopUDPListener()
        If TelnetOutputRestart AndAlso TelnetSrv IsNot Nothing Then
            TelnetSrv.StopServer()
        End If
        Logger.WriteDebug($"Form1: stopAllConnections() completed in {sw.ElapsedMilliseconds}ms", LogLevel.Info)
        StopPeriodicSWLTask(True, 5000)
    End Sub

    ''' <summary>
    ''' Validates the endpoint first, and on failure posts its message as an error status and
    ''' returns without connecting. Invoke marshals each status update to the UI thread and waits
    ''' for it. The rig name comes from the catalog, or the model number's text when the catalog has
    ''' no entry.
    ''' </summary>
    Public Sub HamlibConnectWorker()
        Dim portValidationError As String = Nothing
        If Not HamlibRigCatalog.TryValidateEndpoint(HamlibRadio, HamlibPort, portValidationError) Then
            Logger.WriteDebug($"Hamlib: endpoint validation failed. {portValidationError}", LogLevel.Warn)
            Invoke(Sub()
                       writeConnStatus("error", portValidationError, "Hamlib")
                   End Sub)
            Return
        End If

        Dim success As Boolean = _hamlib.Connect(HamlibRadio, HamlibPort, CInt(HamlibBaud), 8000)
        Dim rigNameText As String
        Dim rigInfo = HamlibRigCatalog.GetByModel(HamlibRadio)
        rigNameText = If(rigInfo IsNot Nothing, rigInfo.DisplayName, HamlibRadio.ToString())
        If success Then
            Logger.WriteDebug($"Hamlib: connected successfully ({rigNameText})", LogLevel.Info)
            Invoke(Sub()
                       writeConnStatus("ok", "Hamlib connected", "Hamlib")
                   End Sub)
        Else
            Logger.WriteDebug("Hamlib: initial connection failed, scheduling reconnect...", LogLevel.Warn)
            Invoke(Sub()
                       writeConnStatus("error", "Hamlib offline  retrying...", "Hamlib")
                   End Sub)

            ' A reconnect that fails to start is logged at Error, and the status stays at the
            ' "retrying" text.
            Try
                _hamlib.TryReconnect()
            Catch ex As Exception
                Logger.WriteDebug($"HamlibConnectWorker: failed to start reconnect: {ex.Message}", LogLevel.Error)
            End Try
        End If
    End Sub

    Private Sub hamlib_FrequencyChanged(freqHz As Double, vfo As Integer) Handles _hamlib.FrequencyChanged
        ' Raised on the poll timer's thread: the labels are set on the UI thread.
        If InvokeRequired Then BeginInvoke(Sub() hamlib_FrequencyChanged(freqHz, vfo)) : Return
        Try
            ' Example: 14074500.6 Hz rounds to 14074501 Hz, giving 14074 kHz, shown as "14,074"
            ' (N0 uses the culture's group separator), and a sub-kHz part of "501". FreqVFOA is
            ' stored in kHz, as 14074.5006.
            Dim freq As Long = CLng(freqHz)
            Dim khz As Long = freq \ 1000
            Dim subPart As Long = freq Mod 1000
            ' Only VFO 0 updates the current band, and VFO numbers other than 0 or 1 are ignored.
            If vfo = 0 Then
                LblRX0.Text = khz.ToString("N0")
                LblRX0small.Text = subPart.ToString("D3")
                FreqVFOA = freqHz / 1000
                RadioState.CurrentBand = helper.getBand(FreqVFOA)
            ElseIf vfo = 1 Then
                LblRX1.Text = khz.ToString("N0")
                LblRX1small.Text = subPart.ToString("D3")
                FreqVFOB = freqHz / 1000
            End If
        Catch ex As Exception
            Logger.WriteDebug($"hamlib_FrequencyChanged() error: {ex.Message}", LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' True maps to "ok" and false to "error" on the Hamlib status row.
    ''' </summary>
    Private Sub hamlib_StateChanged(isConnected As Boolean) Handles _hamlib.StateChanged
        If isConnected Then
            writeConnStatus("ok", "Hamlib connected", "Hamlib")
        Else
            writeConnStatus("error", "Hamlib disconnected", "Hamlib")
        End If
    End Sub

    ''' <summary>
    ''' Clears both stored frequencies and shows "0"/"000", matching the D3 sub-kHz format used by
    ''' hamlib_FrequencyChanged.
    ''' </summary>
    Private Sub ResetRadioDisplayState()
        FreqVFOA = 0
        FreqVFOB = 0
        LblRX0.Text = "0"
        LblRX1.Text = "0"
        LblRX0small.Text = "000"
        LblRX1small.Text = "000"
    End Sub

End Class
