' Handles the settings window's Save, Apply and helper actions, and defines small UI types used
' elsewhere. Save and Apply share one pipeline: validate three grids, persist the settings, delete
' cache files for the log named in NeedLogCacheClean, stop all of Form1's connections, then await
' Form1.initApp so the app restarts with the new values. Save also stores map styles and hides the
' window. Apply keeps the window open and copies the applied radio and telnet values into the old*
' fields. The remaining classes are combo-box items, a dimming overlay panel and a GMap marker
' that draws centred, shadowed text.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Diagnostics.Eventing
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting.Contexts
Imports System.Threading.Tasks
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Deletes the cached hash sets and worked lists of the one log source named in
    ''' NeedLogCacheClean. Every exit path clears the flag, so a later Save or Apply does not repeat
    ''' the cleanup.
    ''' </summary>
    Private Sub CleanLogCache()
        If String.IsNullOrWhiteSpace(NeedLogCacheClean) Then Exit Sub
        Dim CacheFolder As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
        If Not Directory.Exists(CacheFolder) Then
            NeedLogCacheClean = Nothing
            Exit Sub
        End If
        Dim CacheToClean As String = ""
        ' Only known source names pass; any other value clears the flag without deleting anything.
        ' The match ignores case, so "N1MM" becomes "n1mm" and maps to the token "n1mm.sqlite",
        ' giving patterns like "knownqsos.n1mm.sqlite.*.hashset".
        Select Case NeedLogCacheClean.ToLowerInvariant
            Case "log4om"
                CacheToClean = "log4om"
            Case "rumlogng"
                CacheToClean = "rumlogng"
            Case "swisslog"
                CacheToClean = "swisslog"
            Case "twigger"
                CacheToClean = "twigger"
            Case "dxlab"
                CacheToClean = "dxlab"
            Case "dxlog"
                CacheToClean = "dxlog"
            Case "loghx"
                CacheToClean = "loghx"
            Case "qlog"
                CacheToClean = "qlog"
            Case "n1mm"
                CacheToClean = "n1mm.sqlite"
            Case "adif"
                CacheToClean = "adif"
            Case Else
                NeedLogCacheClean = Nothing
                Exit Sub
        End Select
        ' For "dxlab" these match files such as "worked.callsigns.dxlab.<anything>.cache" in the
        ' cache folder only, not subfolders. N1MM and DXLog keep their worked lists as ".json".
        Dim CacheFiles As New List(Of String) From {
            $"knownqsos.{CacheToClean}.*.hashset",
            $"worked.callsigns.{CacheToClean}.*.cache",
            $"worked.countries.{CacheToClean}.*.cache",
            $"worked.countriesmodegroup.{CacheToClean}.*.cache",
            $"worked.*.{CacheToClean}.*.json"
        }
        ' Only the ADIF source also has an "all.adi.*.hash" cache to remove.
        If CacheToClean = "adif" Then
            CacheFiles.Add("all.adi.*.hash")
        End If
        For Each CacheFile In CacheFiles
            For Each f In Directory.GetFiles(CacheFolder, CacheFile)
                ' A file that cannot be deleted, for example one that is locked, is skipped
                ' silently, and the loop moves on to the remaining files.
                Try
                    File.Delete(f)
                Catch
                End Try
            Next
        Next
        NeedLogCacheClean = Nothing
    End Sub
    ''' <summary>
    ''' Both checkboxes share this handler, so changing either one recomputes which dependent
    ''' options are enabled.
    ''' </summary>
    Private Sub WebGreylineOptions_CheckedChanged(sender As Object, e As EventArgs) Handles _
        cbWebGreyline.CheckedChanged,
        cbWebTwilightLines.CheckedChanged
        UpdateWebGreylineOptionState()
    End Sub
    ''' <summary>
    ''' Twilight lines need greyline, and the legend needs both. With greyline unchecked, both
    ''' dependents are disabled even if twilight lines stays checked.
    ''' </summary>
    Private Sub UpdateWebGreylineOptionState()
        cbWebTwilightLines.Enabled = cbWebGreyline.Checked
        cbWebGreylineLegend.Enabled = cbWebGreyline.Checked AndAlso cbWebTwilightLines.Checked
    End Sub
    Private Async Sub btnPickN1MMWindow_Click(sender As Object, e As EventArgs) Handles btnPickN1MMWindow.Click
        ' Picking a target only makes sense while spotting to N1MM is enabled.
        If Not cbSpotToN1MM.Checked Then Exit Sub
        Dim restoreState As FormWindowState = Me.WindowState
        MessageBox.Show(
            "After pressing OK, activate the desired N1MM entry window within the next 7 seconds.",
            "Pick N1MM Window",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
        ' Minimizing the form lets the user bring the N1MM entry window to the foreground during
        ' the capture period.
        Me.WindowState = FormWindowState.Minimized
        ' The capture runs on a thread-pool thread so the UI thread stays free while it waits. Its
        ' 7000 ms limit matches the 7 seconds named in the prompt.
        Dim selectedWindow = Await Task.Run(Function() N1MMBridge.CaptureForegroundSelection(7000))
        Me.WindowState = restoreState
        Me.Activate()
        Me.BringToFront()
        ' When nothing suitable is found, the previously stored target fields are left as they
        ' were.
        If selectedWindow Is Nothing Then
            MessageBox.Show(
                "No suitable N1MM entry window was detected. Please bring the desired N1MM entry window to the front and try again.",
                "Pick N1MM Window",
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The window signature and class names are kept alongside the live handle in Form1, and
        ' UpdateN1MMTargetUi then refreshes the display of the chosen target.
        selectedN1MMWindowSignature = selectedWindow.WindowSignature
        selectedN1MMWindowClass = selectedWindow.WindowClassName
        selectedN1MMEditClass = selectedWindow.EditClassName
        Form1.SpotClickToN1MMWindowHandle = selectedWindow.WindowHandle
        UpdateN1MMTargetUi()
        Logger.WriteDebug($"settings: selected N1MM target signature='{selectedN1MMWindowSignature}' windowClass='{selectedN1MMWindowClass}' editClass='{selectedN1MMEditClass}'", LogLevel.Info)
    End Sub
    ''' <summary>
    ''' Validation runs first, so a bad cell in any grid stops the save before anything is written
    ''' or restarted.
    ''' </summary>
    Private Async Sub Button1_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim totalStopwatch As Stopwatch = Stopwatch.StartNew()
        Logger.WriteDebug("settings: btnSave click start", LogLevel.Info)
        If Not ValidateAllCells() Then
            Logger.WriteDebug("settings: btnSave aborted by ValidateAllCells()", LogLevel.Info)
            Exit Sub
        End If
        If Not ValidateDataGridViewIgnoreSpots() Then
            Logger.WriteDebug("settings: btnSave aborted by ValidateDataGridViewIgnoreSpots()", LogLevel.Info)
            Exit Sub
        End If
        If Not ValidateDataGridViewCallsignColor() Then
            Logger.WriteDebug("settings: btnSave aborted by ValidateDataGridViewCallsignColor()", LogLevel.Info)
            Exit Sub
        End If
        Dim saveStopwatch As Stopwatch = Stopwatch.StartNew()
        ' Settings are persisted before the cache cleanup and the restart below, so initApp runs
        ' after the new values have been saved.
        If saveMySettings() = False Then
            Logger.WriteDebug($"settings: btnSave aborted by saveMySettings() after {saveStopwatch.ElapsedMilliseconds}ms", LogLevel.Warn)
            Exit Sub
        End If
        Logger.WriteDebug($"settings: btnSave saveMySettings() completed in {saveStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)

        Dim cleanLogCacheStopwatch As Stopwatch = Stopwatch.StartNew()
        CleanLogCache()
        Logger.WriteDebug($"settings: btnSave CleanLogCache() completed in {cleanLogCacheStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)

        Dim saveMapStylesStopwatch As Stopwatch = Stopwatch.StartNew()
        SaveMapStyles()
        Logger.WriteDebug($"settings: btnSave SaveMapStyles() completed in {saveMapStylesStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)
        ' Marks the coming restart as triggered by the settings window.
        Form1.fromSetup = True

        ' Only the first open Map form is redrawn, so it reflects the saved map styles.
        For Each frm As Windows.Forms.Form In Application.OpenForms
            If TypeOf frm Is Map Then
                frm.Invalidate()
                Exit For
            End If
        Next

        ' The window is hidden before the connections are stopped and the app is re-initialised.
        Me.Hide()

        Dim stopConnectionsStopwatch As Stopwatch = Stopwatch.StartNew()
        Form1.stopAllConnections()
        Logger.WriteDebug($"settings: btnSave stopAllConnections() completed in {stopConnectionsStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)

        Dim initAppStopwatch As Stopwatch = Stopwatch.StartNew()
        Await Form1.initApp()
        Logger.WriteDebug($"settings: btnSave initApp() completed in {initAppStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)
        Logger.WriteDebug($"settings: btnSave total completed in {totalStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Follows the same validate, save, clean and restart order as Save, but skips SaveMapStyles
    ''' and keeps the window open.
    ''' </summary>
    Private Async Sub btnapply_Click(sender As Object, e As EventArgs) Handles btnapply.Click
        Dim totalStopwatch As Stopwatch = Stopwatch.StartNew()
        Logger.WriteDebug("settings: btnApply click start", LogLevel.Info)
        ' The callsign-colour grid is scrolled to column 1 here and again after the restart.
        DataGridViewCallsignColor.FirstDisplayedScrollingColumnIndex = 1
        If Not ValidateAllCells() Then
            Logger.WriteDebug("settings: btnApply aborted by ValidateAllCells()", LogLevel.Info)
            Exit Sub
        End If
        If Not ValidateDataGridViewIgnoreSpots() Then
            Logger.WriteDebug("settings: btnApply aborted by ValidateDataGridViewIgnoreSpots()", LogLevel.Info)
            Exit Sub
        End If
        If Not ValidateDataGridViewCallsignColor() Then
            Logger.WriteDebug("settings: btnApply aborted by ValidateDataGridViewCallsignColor()", LogLevel.Info)
            Exit Sub
        End If
        Dim saveStopwatch As Stopwatch = Stopwatch.StartNew()
        If saveMySettings() = False Then
            Logger.WriteDebug($"settings: btnApply aborted by saveMySettings() after {saveStopwatch.ElapsedMilliseconds}ms", LogLevel.Warn)
            Exit Sub
        End If
        Logger.WriteDebug($"settings: btnApply saveMySettings() completed in {saveStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)
        Dim cleanLogCacheStopwatch As Stopwatch = Stopwatch.StartNew()
        CleanLogCache()
        Logger.WriteDebug($"settings: btnApply CleanLogCache() completed in {cleanLogCacheStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)
        Form1.fromSetup = True
        Dim stopConnectionsStopwatch As Stopwatch = Stopwatch.StartNew()
        Form1.stopAllConnections()
        Logger.WriteDebug($"settings: btnApply stopAllConnections() completed in {stopConnectionsStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)
        Dim initAppStopwatch As Stopwatch = Stopwatch.StartNew()
        Await Form1.initApp()
        Logger.WriteDebug($"settings: btnApply initApp() completed in {initAppStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)
        Logger.WriteDebug($"settings: btnApply total completed in {totalStopwatch.ElapsedMilliseconds}ms", LogLevel.Info)

        ' After the restart, the current TCI, radio type, Hamlib and telnet values are copied into
        ' the old* fields. If no radio button is checked, oldRadioType keeps its previous value.
        oldTCIIP = tbTCIIP.Text
        oldTCIPort = numTCIPort.Value.ToString
        If rbRadioTCI.Checked Then
            oldRadioType = "TCI"
        ElseIf rbRadioHamlib.Checked Then
            oldRadioType = "Hamlib"
        ElseIf rbRadioNone.Checked Then
            oldRadioType = "None"
        End If
        oldHamlibRadio = cbHamlibRadio.SelectedValue?.ToString
        oldHamlibPort = GetHamlibEndpointText()
        oldHamlibBaud = cbHamlibBaud.Text
        oldTelnetOutputIP = tbTelnetOutputIP.Text
        oldTelnetOutputPort = nupTelnetOutputPort.Value
        oldTelnetOutputEnabled = cbEnableTelnetOutput.Checked
        ' Form1's TopMost is saved and cleared while this window is made topmost and its position
        ' is saved, then restored afterwards.
        Form1.ontopState = Form1.TopMost
        Form1.TopMost = False
        Me.TopMost = True
        DataGridViewCallsignColor.FirstDisplayedScrollingColumnIndex = 1
        Form1.SavePosition(Me, Application.ProductName)
        Form1.TopMost = Form1.ontopState
        For Each frm As Windows.Forms.Form In Application.OpenForms
            If TypeOf frm Is Map Then
                ' The Map form's setMap(False) is called on the first open Map only, before it is
                ' invalidated.
                DirectCast(frm, Map).setMap(False)
                frm.Invalidate()
                Exit For
            End If
        Next
    End Sub

End Class

''' <summary>
''' A WinForms list shows an item's ToString when no display member is set, so DisplayName appears
''' on screen while Key stays available for storage.
''' </summary>
Public Class MapStyleItem
    Public Property Key As String
    Public Property DisplayName As String
    Public Sub New(key As String, displayName As String)
        Me.Key = key
        Me.DisplayName = displayName
    End Sub
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
''' <summary>
''' Same pattern as MapStyleItem: Name is what the list displays, and Key travels with the item.
''' </summary>
Public Class MapComboItem
    Public Property Name As String
    Public Property Key As String
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

Public Class xPanel
    Inherits System.Windows.Forms.Panel

    Protected Overrides ReadOnly Property CreateParams As System.Windows.Forms.CreateParams
        Get
            Dim params As System.Windows.Forms.CreateParams = MyBase.CreateParams
            ' &H20 is the Win32 extended style WS_EX_TRANSPARENT. Assigning it replaces every
            ' extended style the base class returned instead of adding to them.
            params.ExStyle = &H20
            Return params
        End Get
    End Property

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        ' Alpha 128 out of 255 darkens whatever shows through by about half across the whole
        ' client area.
        Using overlayBrush As New SolidBrush(Color.FromArgb(128, 0, 0, 0))
            e.Graphics.FillRectangle(overlayBrush, Me.ClientRectangle)
        End Using
    End Sub

    Protected Overrides Sub OnSizeChanged(e As System.EventArgs)
        MyBase.OnSizeChanged(e)
    End Sub
End Class

Public Class GMapTextMarker
    Inherits GMap.NET.WindowsForms.GMapMarker

    ''' <summary>
    ''' The font and brushes are created once in the constructor and reused on every render.
    ''' </summary>
    Private ReadOnly _text As String
    Private ReadOnly _font As Font
    Private ReadOnly _textBrush As Brush
    Private ReadOnly _shadowBrush As Brush
    Private ReadOnly _textSize As SizeF

    Public Sub New(position As GMap.NET.PointLatLng, text As String, Optional fontsize As Integer = 14)
        MyBase.New(position)
        _text = text
        _font = New Font("Segoe UI", fontsize, FontStyle.Bold)
        _textBrush = New SolidBrush(Color.FromArgb(150, Color.Red))
        _shadowBrush = New SolidBrush(Color.FromArgb(75, Color.Black))
        ' A throwaway 1x1 bitmap supplies a Graphics object for measuring, because the marker has
        ' no surface to draw on at construction time.
        Using bmp As New System.Drawing.Bitmap(1, 1)
            Using g = System.Drawing.Graphics.FromImage(bmp)
                _textSize = g.MeasureString(_text, _font)
            End Using
        End Using
        ' The marker's size is set to the measured text size, with no offset from its position.
        Me.Size = _textSize.ToSize()
        Me.Offset = System.Drawing.Point.Empty
    End Sub

    Public Overrides Sub OnRender(g As Graphics)
        Dim pos = LocalPosition
        ' The text is centred on the marker's screen position. For an 80x25 text at LocalPosition
        ' (200,100), the text is drawn at (160, 87.5).
        Dim x = pos.X - _textSize.Width / 2
        Dim y = pos.Y - _textSize.Height / 2
        ' The shadow is drawn first, one pixel right and down, so the semi-transparent red text is
        ' painted over it.
        g.DrawString(_text, _font, _shadowBrush, x + 1, y + 1)
        g.DrawString(_text, _font, _textBrush, x, y)
    End Sub
End Class
