' Shows a fixed dialog that reports whether logging is ready in the application folder and builds
' a diagnostic ZIP on request. The constructor lays out a single-column panel and wires the
' handlers. Readiness is checked when the form is first shown, after logging is enabled, and
' before and after each collection. Collection asks for confirmation when debug logging is off or
' no logs exist. It then asks for a save path and builds the ZIP on a worker thread while the
' controls are locked.
Imports System.Drawing
Imports System.Threading.Tasks
Imports System.IO
Imports System.Windows.Forms

Partial Friend Class ReportForm

    Public Sub New()
        Text = "Cluster-TCI-Bridge - Diagnostic report"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        AutoScaleMode = AutoScaleMode.Font
        Font = SystemFonts.MessageBoxFont
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' The 600 width seeds the client area, and the height of 1 lets AutoSize with
        ' GrowAndShrink fit the form to the panel's content.
        ClientSize = New Size(600, 1)

        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .Padding = New Padding(18),
            .ColumnCount = 1
        }
        ' The 560 column matches the label's MaximumSize, so wrapped text never widens the form:
        ' 560 plus 18 padding per side is 596, within 600.
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 560))
        Dim description As New Label() With {
            .AutoSize = True,
            .MaximumSize = New Size(560, 0),
            .Margin = New Padding(0, 0, 0, 16),
            .Text = "Create a ZIP file to send to CTB support after a problem or crash." & Environment.NewLine & Environment.NewLine &
                    "Includes the CTB INI/EXE.config files, DLL versions/hashes, the 3 newest CTB logs, matching Windows crash events from the last 7 days, and system/application details." & Environment.NewLine & Environment.NewLine &
                    "Nothing is sent automatically. Please attach the ZIP to your reply to CTB support." & Environment.NewLine & Environment.NewLine &
                    "CTB folder: " & AppDomain.CurrentDomain.BaseDirectory
        }
        collectButton.Margin = New Padding(0, 0, 0, 14)
        layout.Controls.Add(description)
        layout.Controls.Add(readiness)
        layout.Controls.Add(enableButton)
        layout.Controls.Add(collectButton)
        layout.Controls.Add(status)
        Controls.Add(layout)
        ' Pressing Enter runs collection.
        AcceptButton = collectButton

        AddHandler collectButton.Click, AddressOf Collect_Click
        AddHandler enableButton.Click, AddressOf Enable_Click
        ' The first inspection waits for Shown, so it runs once the dialog is visible rather than
        ' during construction.
        AddHandler Shown, Sub() RefreshReadiness()
    End Sub

    ''' <summary>
    ''' Returns the inspected state so Collect_Click can decide without inspecting the folder a
    ''' second time.
    ''' </summary>
    Private Function RefreshReadiness() As DiagnosticReadiness
        Dim state = DiagnosticReadiness.Inspect(AppDomain.CurrentDomain.BaseDirectory)
        readiness.Text = "Debug file logging: " & If(state.DebugEnabled, "ON", "OFF") &
            ". Extended: " & If(state.ExtendedLogging, "ON", "OFF") &
            ". CTB log files found: " & state.LogCount.ToString() & "."
        ' Only the first matching hint is appended, checked in this order: missing settings, debug
        ' off, extended off, no logs. For example, debug ON, extended OFF and 2 logs produce only
        ' the Extended hint.
        If Not state.IniExists Then
            readiness.Text &= Environment.NewLine & "CTB settings were not found. Place this tool beside Cluster-TCI-Bridge.exe."
        ElseIf Not state.DebugEnabled Then
            readiness.Text &= Environment.NewLine & "Enable debug logging below, restart CTB and reproduce the problem. Then run this tool again."
        ElseIf Not state.ExtendedLogging Then
            readiness.Text &= Environment.NewLine & "Enable Extended logging below for the most detailed report, then restart CTB and reproduce the problem."
        ElseIf state.LogCount = 0 Then
            readiness.Text &= Environment.NewLine & "Start CTB and reproduce the problem, then run this tool again to collect the new log."
        End If
        ' An inspection error is appended whichever hint was chosen.
        If state.InspectionError <> "" Then readiness.Text &= Environment.NewLine & "Check incomplete: " & state.InspectionError
        ' The button is enabled only when the settings file exists and at least one of the two
        ' switches is still off.
        enableButton.Enabled = state.IniExists AndAlso (Not state.DebugEnabled OrElse Not state.ExtendedLogging)
        Return state
    End Function

    Private Sub Enable_Click(sender As Object, e As EventArgs)
        Try
            DiagnosticReadiness.EnableLogging(AppDomain.CurrentDomain.BaseDirectory)
            ' Refreshing after the write makes the label and button reflect the new settings; with
            ' both switches on, the button becomes disabled.
            RefreshReadiness()
            status.Text = "Logging enabled (Debug=1, LogLevel=Extended). Please restart CTB, reproduce the problem, then run CTB-Diagnostics again to create the report."
            MessageBox.Show(Me, status.Text, "Debug logging enabled", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' On failure the form's state is left unchanged.
            MessageBox.Show(Me, ex.Message, "Enable debug logging", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' This is an Async Sub, so the Try below must catch exceptions from the awaited work.
    ''' Everything before the Await runs on the UI thread.
    ''' </summary>
    Private Async Sub Collect_Click(sender As Object, e As EventArgs)
        Dim state = RefreshReadiness()
        ' Extended logging being off does not trigger the prompt; only debug off or zero logs
        ' does.
        If Not state.DebugEnabled OrElse state.LogCount = 0 Then
            Dim message = If(Not state.DebugEnabled, "Debug file logging is currently OFF.", "No CTB log files were found.") &
                Environment.NewLine & Environment.NewLine &
                "For a full report, enable debug logging if needed, restart CTB and reproduce the problem. Then run this tool again." &
                Environment.NewLine & Environment.NewLine &
                "Create a ZIP with the currently available settings, logs and Windows events anyway?"
            If MessageBox.Show(Me, message, "Diagnostic report", MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then Return
        End If
        Using dialog As New SaveFileDialog() With {.Title = "Save CTB diagnostic ZIP", .Filter = "ZIP report (*.zip)|*.zip", .DefaultExt = "zip", .AddExtension = True}
            ' The default name carries a timestamp down to the second, and OverwritePrompt guards
            ' against reusing an existing name.
            dialog.FileName = "CTB-Diagnostics-" & DateTime.Now.ToString("yyyyMMdd-HHmmss") & ".zip"
            dialog.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
            dialog.OverwritePrompt = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim zipPath = dialog.FileName
            ' Disabling both buttons and the close box prevents re-entry or closing the form while
            ' the worker writes the ZIP.
            collectButton.Enabled = False
            enableButton.Enabled = False
            ControlBox = False
            status.Text = "Collecting files and Windows events. Please wait..."
            Try
                ' The directory and path are held in locals, so the worker lambda reads no form
                ' members.
                Dim appDirectory = AppDomain.CurrentDomain.BaseDirectory
                ' Await resumes on the UI thread, so the status label and message box below update
                ' safely.
                Dim details = Await Task.Run(Function() ReportCollector.CreateZip(appDirectory, zipPath))
                status.Text = "Report saved: " & zipPath & Environment.NewLine & details
                MessageBox.Show(Me, "Your diagnostic ZIP is ready:" & Environment.NewLine & zipPath & Environment.NewLine & Environment.NewLine & "Please attach this ZIP to your reply to CTB support." & Environment.NewLine & details, "Diagnostic report ready", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                status.Text = "Could not create report: " & ex.Message
                MessageBox.Show(Me, status.Text, "Diagnostic report", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' enableButton is not re-enabled directly; RefreshReadiness sets it from the
                ' current settings.
                collectButton.Enabled = True
                ControlBox = True
                RefreshReadiness()
            End Try
        End Using
    End Sub
End Class
