' Shows the owner form's visible spots as a borderless, resizable ticker strip that scrolls
' horizontally on a WebView2 page generated from inline HTML and JavaScript. Entries flow from the
' owner's GetVisibleTickerEntries through RefreshTickerEntries, which trims them to the spot
' limit, compares a signature, caches a JSON payload and pushes it into the page's
' window.tickerUpdate through ExecuteScriptSafeAsync. Clicks on the page come back as web messages
' whose keys map to TickerEntry objects, and those raise the click events. Shown starts the
' browser and navigates, but no script runs until _isPageReady is set by a successful
' NavigationCompleted or the page's 'ready' message; then the cached payload, speed and scroll
' state are replayed. Speed and spot limit are mirrored with the owner under guard flags, and the
' title bar appears only while the pointer is near the top of the page or over the bar.
Option Strict On
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Public Class TickerWebViewForm
    Inherits Form

    ''' <summary>
    ''' Raised from the web message handler with the TickerEntry that the latest payload mapped to
    ''' the clicked element's key; the double-click event follows the same lookup.
    ''' </summary>
    Public Event TickerEntryClicked(entry As TickerEntry)
    Public Event TickerEntryDoubleClicked(entry As TickerEntry)

    ''' <summary>
    ''' Can be Nothing, and every use also checks IsDisposed, so the ticker keeps running with
    ''' placeholder text and default settings when no usable owner exists.
    ''' </summary>
    Private ReadOnly _ownerForm As Form1

    ''' <summary>
    ''' The title bar is not docked. It is laid out over the top of the content and brought to
    ''' front, so the WebView keeps the full client area.
    ''' </summary>
    Private Const TitleBarHeight As Integer = 24
    ''' <summary>
    ''' Matches the page script's setTickerSpeed clamp of 1 to 10. In getPixelsPerSecond, speed 1
    ''' maps to a base of 24 px/s and speed 10 to 220 px/s, before font and hover scaling.
    ''' </summary>
    Private Const MinTickerSpeed As Integer = 1
    Private Const MaxTickerSpeed As Integer = 10
    ''' <summary>
    ''' Range of the spot stepper. At either end the matching button is disabled in
    ''' SetTickerSpotLimit.
    ''' </summary>
    Private Const MinTickerSpotLimit As Integer = 1
    Private Const MaxTickerSpotLimit As Integer = 50

    ''' <summary>
    ''' Set only after navigation to the generated page has been started, so a failed initialization
    ''' is retried on the next Shown.
    ''' </summary>
    Private _isBrowserInitialized As Boolean
    ''' <summary>
    ''' Gate for every script call. A successful NavigationCompleted or the page's 'ready' message
    ''' sets it, and a failed navigation clears it.
    ''' </summary>
    Private _isPageReady As Boolean
    ''' <summary>
    ''' Starts true to agree with the page's initial scrolling=true.
    ''' </summary>
    Private _isScrolling As Boolean = True
    ''' <summary>
    ''' While set, the track bar's ValueChanged handler updates only its label and does not call the
    ''' owner, so an owner-driven SetTickerSpeed is not echoed back.
    ''' </summary>
    Private _isUpdatingSpeedUi As Boolean
    Private _isUpdatingSpotLimitUi As Boolean
    ''' <summary>
    ''' Suppresses SavePosition in the Move handler while RestorePosition is moving the form.
    ''' </summary>
    Private _isRestoringBounds As Boolean
    ''' <summary>
    ''' The title bar is visible while either hover flag is true: the top-zone flag comes from page
    ''' messages, the other from the bar's own mouse events.
    ''' </summary>
    Private _isHoveringTopZone As Boolean
    Private _isHoveringTitleBar As Boolean
    ''' <summary>
    ''' ResizeEnd also fires after a plain drag-move, so comparing against this size lets a move
    ''' skip the page layout rebuild.
    ''' </summary>
    Private _lastResizeHandledSize As Size
    ''' <summary>
    ''' Signature of the last entries pushed to the page. The timer-driven refresh sends a new
    ''' payload only when this changes, which keeps the scroll position steady.
    ''' </summary>
    Private _entriesSignature As String = String.Empty
    ''' <summary>
    ''' Last payload sent or queued. ApplyCurrentBrowserState replays it whenever the page becomes
    ''' ready, the speed changes or the entries change.
    ''' </summary>
    Private _currentPayloadJson As String = String.Empty
    ''' <summary>
    ''' Maps payload keys back to entries with ordinal matching. It is cleared and refilled on every
    ''' payload build, so a click carrying a key from an earlier payload finds nothing and is
    ''' ignored.
    ''' </summary>
    Private _currentEntryByKey As Dictionary(Of String, TickerEntry) = New Dictionary(Of String, TickerEntry)(StringComparer.Ordinal)

    ''' <summary>
    ''' ReleaseCapture and SendMessage together hand a mouse-down to Windows as if it landed on the
    ''' caption or a border, which gives the borderless form native move and resize.
    ''' </summary>
    <DllImport("user32.dll")>
    Private Shared Function ReleaseCapture() As Boolean
    End Function
    <DllImport("user32.dll")>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Hit-test codes passed with WM_NCLBUTTONDOWN: HTCAPTION starts a move, HTBOTTOMRIGHT starts a
    ''' bottom-right resize.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HTCAPTION As Integer = 2
    Private Const HTBOTTOMRIGHT As Integer = 17

    ''' <summary>
    ''' Builds every control in code. The title bar is added after the content panel and brought to
    ''' front at the end, so when it becomes visible it paints over the WebView.
    ''' </summary>
    Public Sub New(ownerForm As Form1)
        MyBase.New()

        _ownerForm = ownerForm

        Name = "WpfTickerWindow"
        Text = "Spot Ticker"
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        BackColor = Color.FromArgb(25, 35, 45)
        ForeColor = Color.Gainsboro
        Size = New Size(1084, 96)
        ' A 38-pixel minimum height leaves room for the 24-pixel title bar over a thin strip of
        ' ticker.
        MinimumSize = New Size(360, 38)
        Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)

        _contentPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(25, 35, 45), .Padding = New Padding(0)}
        Controls.Add(_contentPanel)

        _titleBar = New Panel() With {.Height = TitleBarHeight, .BackColor = Color.FromArgb(50, 65, 75), .Visible = False}
        Controls.Add(_titleBar)

        _titleLabel = New Label() With {.AutoSize = True, .ForeColor = Color.Gainsboro, .Font = New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point), .Location = New Point(4, 4), .Text = "Spot Ticker"}
        _titleBar.Controls.Add(_titleLabel)

        _speedPanel = CreateChromePanel()
        _speedPanel.Size = New Size(170, 20)

        _speedLabel = New Label() With {.AutoSize = True, .ForeColor = Color.Gainsboro, .Font = New Font("Arial", 8.5F, FontStyle.Bold, GraphicsUnit.Point), .Location = New Point(6, 3), .Text = "Speed"}
        _speedPanel.Controls.Add(_speedLabel)

        ' The value label shows the default speed only until SetTickerSpeed near the end of the
        ' constructor sets the real value.
        _speedTrackBar = New TrackBar() With {.Minimum = MinTickerSpeed, .Maximum = MaxTickerSpeed, .TickStyle = TickStyle.None, .AutoSize = False, .Size = New Size(90, 16), .Location = New Point(46, 1), .BackColor = _speedPanel.BackColor}
        AddHandler _speedTrackBar.ValueChanged, AddressOf SpeedTrackBar_ValueChanged
        _speedPanel.Controls.Add(_speedTrackBar)

        _speedValueLabel = New Label() With {.AutoSize = False, .Size = New Size(28, 14), .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.Gainsboro, .Font = New Font("Consolas", 8.5F, FontStyle.Bold, GraphicsUnit.Point), .Location = New Point(136, 3), .Text = Form1.DefaultTickerSpeed.ToString(CultureInfo.InvariantCulture)}
        _speedPanel.Controls.Add(_speedValueLabel)

        _titleBar.Controls.Add(_speedPanel)

        _spotPanel = CreateChromePanel()
        _spotPanel.Size = New Size(112, 20)

        _spotLabel = New Label() With {.AutoSize = True, .ForeColor = Color.Gainsboro, .Font = New Font("Arial", 8.5F, FontStyle.Bold, GraphicsUnit.Point), .Location = New Point(6, 3), .Text = "Spots"}
        _spotPanel.Controls.Add(_spotLabel)

        ' Both stepper buttons change the limit by one through SetTickerSpotLimit, which clamps
        ' the value and syncs the owner.
        _spotDownButton = CreateStepperButton(My.Resources.arrow_down)
        _spotDownButton.Location = New Point(46, 2)
        AddHandler _spotDownButton.Click, AddressOf SpotDownButton_Click
        _spotPanel.Controls.Add(_spotDownButton)

        _spotValueLabel = New Label() With {.AutoSize = False, .Size = New Size(24, 14), .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.Gainsboro, .Font = New Font("Consolas", 8.5F, FontStyle.Bold, GraphicsUnit.Point), .Location = New Point(64, 3), .Text = Form1.DefaultTickerSpotLimit.ToString(CultureInfo.InvariantCulture)}
        _spotPanel.Controls.Add(_spotValueLabel)

        _spotUpButton = CreateStepperButton(My.Resources.arrow_up)
        _spotUpButton.Location = New Point(88, 2)
        AddHandler _spotUpButton.Click, AddressOf SpotUpButton_Click
        _spotPanel.Controls.Add(_spotUpButton)

        _titleBar.Controls.Add(_spotPanel)

        _closeButton = CreateIconButton(My.Resources.close_ticker)
        ' Close raises FormClosing, which stops the refresh timer and saves the window position.
        AddHandler _closeButton.Click, Sub() Me.Close()
        _titleBar.Controls.Add(_closeButton)

        _scrollButton = CreateIconButton(My.Resources.pause_ticker)
        AddHandler _scrollButton.Click, AddressOf ScrollButton_Click
        _titleBar.Controls.Add(_scrollButton)

        _onTopButton = CreateIconButton(My.Resources.ontop_ticker)
        AddHandler _onTopButton.Click, AddressOf OnTopButton_Click
        _titleBar.Controls.Add(_onTopButton)

        ' Only the WinForms control exists at this point. Its CoreWebView2 is created later in
        ' InitializeBrowserAsync, which runs from Shown.
        _webView = New WebView2() With {.Dock = DockStyle.Fill, .BackColor = Color.FromArgb(25, 35, 45)}
        _contentPanel.Controls.Add(_webView)

        ' Anchored to the content panel's bottom-right and brought above the WebView.
        ' LayoutTitleBarControls also repositions it, and the page's #viewport stops 16px from the
        ' right so text does not scroll under it.
        _resizeGrip = New Panel() With {.Size = New Size(16, 16), .Cursor = Cursors.SizeNWSE, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .BackColor = Color.FromArgb(25, 35, 45)}
        AddHandler _resizeGrip.Paint, AddressOf ResizeGrip_Paint
        AddHandler _resizeGrip.MouseDown, AddressOf ResizeGrip_MouseDown
        _contentPanel.Controls.Add(_resizeGrip)
        _resizeGrip.BringToFront()

        ' Polls the owner's visible entries every 1.5 seconds. It starts only after a successful
        ' navigation and stops on FormClosing.
        _refreshTimer = New Timer() With {.Interval = 1500}
        AddHandler _refreshTimer.Tick, AddressOf RefreshTimer_Tick

        AddHandler Load, AddressOf TickerWebViewForm_Load
        AddHandler Shown, AddressOf TickerWebViewForm_Shown
        AddHandler FormClosing, AddressOf TickerWebViewForm_FormClosing
        AddHandler ResizeEnd, AddressOf TickerWebViewForm_ResizeEnd
        AddHandler Move, AddressOf TickerWebViewForm_Move
        AddHandler SizeChanged, AddressOf TickerWebViewForm_SizeChanged
        AddHandler _titleBar.MouseDown, AddressOf TitleBar_MouseDown
        AddHandler _titleBar.MouseEnter, AddressOf TitleBar_MouseEnter
        AddHandler _titleBar.MouseLeave, AddressOf TitleBar_MouseLeave
        AddHandler _titleLabel.MouseDown, AddressOf TitleBar_MouseDown
        ' Hover handlers are attached to the bar and, recursively, to every child, so moving onto
        ' a label, panel or button keeps the bar counted as hovered.
        AttachTitleBarHoverHandlers(_titleBar)
        ' Without an owner, the default speed and spot limit are used.
        SetTickerSpeed(If(_ownerForm IsNot Nothing, _ownerForm.TickerSpeed, Form1.DefaultTickerSpeed))
        SetTickerSpotLimit(If(_ownerForm IsNot Nothing, _ownerForm.TickerSpotLimit, Form1.DefaultTickerSpotLimit))
        ApplyScrollButtonVisual()
        ApplyTopMostButtonVisual()
        LayoutTitleBarControls()
        _titleBar.BringToFront()
        ' Records the starting size so the first ResizeEnd after a move alone does not rebuild the
        ' page layout.
        _lastResizeHandledSize = Size
    End Sub

    ''' <summary>
    ''' Darker background shared by the speed and spot groups in the title bar.
    ''' </summary>
    Private Shared Function CreateChromePanel() As Panel
        Return New Panel() With {.BackColor = Color.FromArgb(35, 45, 58)}
    End Function

    ''' <summary>
    ''' Flat, image-only stepper button. TabStop is off so keyboard focus does not stop on it.
    ''' </summary>
    Private Shared Function CreateStepperButton(img As System.Drawing.Image) As Button
        Dim button As New Button() With {
            .Size = New Size(18, 15),
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.Gainsboro,
            .BackColor = Color.FromArgb(50, 65, 75),
            .TabStop = False
        }
        button.FlatAppearance.BorderColor = Color.FromArgb(83, 96, 112)
        button.FlatAppearance.BorderSize = 1
        button.Image = img
        button.ImageAlign = ContentAlignment.MiddleCenter
        Return button
    End Function

    ''' <summary>
    ''' A PictureBox serves as an icon button: it shows a centered image with a hand cursor and
    ''' reacts through its Click event.
    ''' </summary>
    Private Shared Function CreateIconButton(img As System.Drawing.Image) As PictureBox
        Return New PictureBox() With {
            .Size = New Size(20, 20),
            .BackColor = Color.FromArgb(50, 65, 75),
            .SizeMode = PictureBoxSizeMode.CenterImage,
            .Image = img,
            .Cursor = Cursors.Hand
        }
    End Function

    ''' <summary>
    ''' Places the right-side icons from right to left with a 2px margin. At width 1084, close lands
    ''' at x=1062, scroll at 1042 and on-top at 1022. The speed and spot group is 170+8+112=290 wide
    ''' and is centered at (1084-290)\2=397, putting the spot panel at 575; it never starts left of
    ''' the title label's right edge plus 12.
    ''' </summary>
    Private Sub LayoutTitleBarControls()
        _titleBar.Location = New Point(0, 0)
        _titleBar.Size = New Size(ClientSize.Width, TitleBarHeight)

        Dim buttonY As Integer = 2
        Dim rightX As Integer = _titleBar.ClientSize.Width - 2

        rightX -= _closeButton.Width
        _closeButton.Location = New Point(rightX, buttonY)

        rightX -= _scrollButton.Width
        _scrollButton.Location = New Point(rightX, buttonY)

        rightX -= _onTopButton.Width
        _onTopButton.Location = New Point(rightX, buttonY)

        Dim centerGroupWidth As Integer = _speedPanel.Width + 8 + _spotPanel.Width
        Dim centerStartX As Integer = System.Math.Max(_titleLabel.Right + 12, (_titleBar.ClientSize.Width - centerGroupWidth) \ 2)
        _speedPanel.Location = New Point(centerStartX, buttonY)
        _spotPanel.Location = New Point(_speedPanel.Right + 8, buttonY)

        ' The grip is pinned to the content panel's bottom-right corner, with coordinates clamped
        ' at zero for tiny sizes.
        _resizeGrip.Location = New Point(
            System.Math.Max(0, _contentPanel.ClientSize.Width - _resizeGrip.Width),
            System.Math.Max(0, _contentPanel.ClientSize.Height - _resizeGrip.Height))
    End Sub

    ''' <summary>
    ''' Visible changes only when the desired state differs. When the bar is shown it is raised
    ''' again so it stays above the WebView.
    ''' </summary>
    Private Sub UpdateTitleBarVisibility()
        Dim shouldShow = _isHoveringTopZone OrElse _isHoveringTitleBar
        If _titleBar.Visible <> shouldShow Then
            _titleBar.Visible = shouldShow
            If shouldShow Then
                _titleBar.BringToFront()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks the bar's control tree depth-first and adds enter and leave handlers to each node.
    ''' Nothing is passed, nothing happens.
    ''' </summary>
    Private Sub AttachTitleBarHoverHandlers(root As Control)
        If root Is Nothing Then
            Return
        End If

        AddHandler root.MouseEnter, AddressOf TitleBar_MouseEnter
        AddHandler root.MouseLeave, AddressOf TitleBar_MouseLeave

        For Each child As Control In root.Controls
            AttachTitleBarHoverHandlers(child)
        Next
    End Sub

    ''' <summary>
    ''' Checks the real cursor position against the bar's screen rectangle, because moving from the
    ''' bar onto one of its children raises MouseLeave on the bar while the pointer is still inside
    ''' it.
    ''' </summary>
    Private Sub RefreshTitleBarHoverState()
        If _titleBar Is Nothing OrElse _titleBar.IsDisposed Then
            _isHoveringTitleBar = False
            UpdateTitleBarVisibility()
            Return
        End If

        Dim rect = _titleBar.RectangleToScreen(_titleBar.ClientRectangle)
        _isHoveringTitleBar = rect.Contains(Cursor.Position)
        UpdateTitleBarVisibility()
    End Sub

    Private Sub TitleBar_MouseEnter(sender As Object, e As EventArgs)
        _isHoveringTitleBar = True
        UpdateTitleBarVisibility()
    End Sub

    ''' <summary>
    ''' Deferred with BeginInvoke so the position check runs after any pending MouseEnter from a
    ''' child has been handled.
    ''' </summary>
    Private Sub TitleBar_MouseLeave(sender As Object, e As EventArgs)
        BeginInvoke(New MethodInvoker(AddressOf RefreshTitleBarHoverState))
    End Sub

    ''' <summary>
    ''' Turns on the dark window frame through the helper, then lets the owner restore the saved
    ''' bounds with the Move-save suppressed.
    ''' </summary>
    Private Sub TickerWebViewForm_Load(sender As Object, e As EventArgs)
        DarkModeHelper.UseImmersiveDarkMode(Handle, True)

        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _isRestoringBounds = True
            ' Finally clears the flag even if RestorePosition throws, so later moves are still
            ' saved.
            Try
                _ownerForm.RestorePosition(Me, Application.ProductName)
            Finally
                _isRestoringBounds = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped first so no refresh runs against a closing form, then the final bounds
    ''' are saved.
    ''' </summary>
    Private Sub TickerWebViewForm_FormClosing(sender As Object, e As FormClosingEventArgs)
        _refreshTimer.Stop()
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SavePosition(Me, Application.ProductName)
        End If
    End Sub

    ''' <summary>
    ''' Each move saves the position, except moves caused by the restore in the Load handler.
    ''' </summary>
    Private Sub TickerWebViewForm_Move(sender As Object, e As EventArgs)
        If _isRestoringBounds Then
            Return
        End If

        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SavePosition(Me, Application.ProductName)
        End If
    End Sub

    ''' <summary>
    ''' Relayout runs on every size change, including during a live resize. The page itself is
    ''' rebuilt only on ResizeEnd.
    ''' </summary>
    Private Sub TickerWebViewForm_SizeChanged(sender As Object, e As EventArgs)
        LayoutTitleBarControls()
    End Sub

    ''' <summary>
    ''' The left button releases the capture the control took on mouse-down, then posts a caption
    ''' hit to the form so Windows runs its own move loop. The title label shares this handler.
    ''' </summary>
    Private Sub TitleBar_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Handle, WM_NCLBUTTONDOWN, HTCAPTION, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same hand-off as the title bar, but the bottom-right hit code starts a native resize from
    ''' the grip.
    ''' </summary>
    Private Sub ResizeGrip_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ReleaseCapture()
            SendMessage(Handle, WM_NCLBUTTONDOWN, HTBOTTOMRIGHT, 0)
        End If
    End Sub

    ''' <summary>
    ''' Draws three anti-aliased diagonal strokes across the 16x16 grip as the resize cue.
    ''' </summary>
    Private Sub ResizeGrip_Paint(sender As Object, e As PaintEventArgs)
        Using pen As New Pen(Color.FromArgb(180, 190, 205), 1.5F)
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
            e.Graphics.DrawLine(pen, 4, 14, 14, 4)
            e.Graphics.DrawLine(pen, 8, 14, 14, 8)
            e.Graphics.DrawLine(pen, 0, 14, 14, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Only a successful navigation starts the refresh timer; the 'ready' message path sets
    ''' _isPageReady but does not start it. The replay sends scroll state, speed and any cached
    ''' payload.
    ''' </summary>
    Private Sub CoreWebView2_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
        _isPageReady = e.IsSuccess
        If _isPageReady Then
            _refreshTimer.Start()
            ApplyCurrentBrowserState()
        End If
    End Sub

    ''' <summary>
    ''' Plain strings 'ready', 'topZoneEnter' and 'topZoneLeave' are matched case-insensitively
    ''' first. Any other text is parsed as a JSON object with a type and a key.
    ''' </summary>
    Private Sub CoreWebView2_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Dim rawMessage As String = Nothing
        Try
            ' TryGetWebMessageAsString throws when the message was not posted as a string. The
            ' page's post() stringifies objects, so its JSON messages still arrive as text.
            rawMessage = e.TryGetWebMessageAsString()
        Catch
            Return
        End Try

        If String.IsNullOrWhiteSpace(rawMessage) Then
            Return
        End If

        ' The page posts 'ready' at the end of its script. This replays state and forces a reset
        ' refresh whether it arrives before or after NavigationCompleted.
        If String.Equals(rawMessage, "ready", StringComparison.OrdinalIgnoreCase) Then
            _isPageReady = True
            ApplyCurrentBrowserState()
            RefreshTickerEntries(True)
            Return
        End If

        If String.Equals(rawMessage, "topZoneEnter", StringComparison.OrdinalIgnoreCase) Then
            _isHoveringTopZone = True
            UpdateTitleBarVisibility()
            Return
        End If

        If String.Equals(rawMessage, "topZoneLeave", StringComparison.OrdinalIgnoreCase) Then
            _isHoveringTopZone = False
            UpdateTitleBarVisibility()
            Return
        End If

        ' Malformed JSON is logged at Warn and dropped, so a bad message never escapes the event
        ' handler.
        Try
            Dim msg = JsonConvert.DeserializeObject(Of TickerBrowserMessage)(rawMessage)
            If msg Is Nothing Then
                Return
            End If

            Dim entry As TickerEntry = Nothing
            ' A blank key, or one missing from the current map (for example from a track built
            ' before the latest payload), is ignored.
            If String.IsNullOrWhiteSpace(msg.key) OrElse Not _currentEntryByKey.TryGetValue(msg.key, entry) Then
                Return
            End If

            ' The page sends 'entryClick' and 'entryDoubleClick', which match here after
            ' lowercasing. A browser double-click is preceded by click events, so
            ' TickerEntryClicked is raised before TickerEntryDoubleClicked.
            Select Case (If(msg.type, String.Empty)).ToLowerInvariant()
                Case "entryclick"
                    RaiseEvent TickerEntryClicked(entry)
                Case "entrydoubleclick"
                    RaiseEvent TickerEntryDoubleClicked(entry)
            End Select
        Catch ex As Exception
            Logger.WriteDebug("TickerWebView: WebMessageReceived parse error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Non-reset refresh: a payload goes to the page only when the entries signature has changed.
    ''' </summary>
    Private Sub RefreshTimer_Tick(sender As Object, e As EventArgs)
        RefreshTickerEntries(False)
    End Sub

    ''' <summary>
    ''' Clamps first, so 15 becomes 10 and 0 becomes 1. The track bar is set under the guard flag,
    ''' then the page receives the speed together with the rest of the current state.
    ''' </summary>
    Public Sub SetTickerSpeed(speed As Integer)
        Dim clampedSpeed = ClampTickerSpeed(speed)
        _isUpdatingSpeedUi = True
        Try
            If _speedTrackBar.Value <> clampedSpeed Then
                _speedTrackBar.Value = clampedSpeed
            End If
            _speedValueLabel.Text = clampedSpeed.ToString(CultureInfo.InvariantCulture)
        Finally
            _isUpdatingSpeedUi = False
        End Try

        ApplyCurrentBrowserState()
    End Sub

    ''' <summary>
    ''' The label text is the stored limit. A clamped value of 1 disables the down button and 50
    ''' disables the up button, for example.
    ''' </summary>
    Public Sub SetTickerSpotLimit(limit As Integer)
        Dim clampedLimit = ClampTickerSpotLimit(limit)
        _isUpdatingSpotLimitUi = True
        Try
            _spotValueLabel.Text = clampedLimit.ToString(CultureInfo.InvariantCulture)
            _spotDownButton.Enabled = clampedLimit > MinTickerSpotLimit
            _spotUpButton.Enabled = clampedLimit < MaxTickerSpotLimit
        Finally
            _isUpdatingSpotLimitUi = False
        End Try

        ' The owner is called only when it holds a different value, so a call that started at the
        ' owner is not sent back to it.
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed AndAlso _ownerForm.TickerSpotLimit <> clampedLimit Then
            _ownerForm.SetTickerSpotLimit(clampedLimit, True)
        End If

        ' A reset refresh is forced because the number of shown entries may change, and the track
        ' restarts from the right edge.
        RefreshTickerEntries(True)
    End Sub

    ''' <summary>
    ''' The label always follows the track bar, but the owner is notified only for user changes.
    ''' This handler does not push the speed to the page; the page gets it on the next
    ''' ApplyCurrentBrowserState.
    ''' </summary>
    Private Sub SpeedTrackBar_ValueChanged(sender As Object, e As EventArgs)
        Dim clampedSpeed = ClampTickerSpeed(_speedTrackBar.Value)
        _speedValueLabel.Text = clampedSpeed.ToString(CultureInfo.InvariantCulture)
        If _isUpdatingSpeedUi Then
            Return
        End If

        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SetTickerSpeed(clampedSpeed, True)
        End If

    End Sub

    ''' <summary>
    ''' Reads the current limit back from the label. SetTickerSpotLimit clamps the result, so
    ''' stepping past either bound has no effect.
    ''' </summary>
    Private Sub SpotDownButton_Click(sender As Object, e As EventArgs)
        SetTickerSpotLimit(GetTickerSpotLimit() - 1)
    End Sub

    Private Sub SpotUpButton_Click(sender As Object, e As EventArgs)
        SetTickerSpotLimit(GetTickerSpotLimit() + 1)
    End Sub

    ''' <summary>
    ''' Toggles TopMost and highlights the button while the form stays on top.
    ''' </summary>
    Private Sub OnTopButton_Click(sender As Object, e As EventArgs)
        TopMost = Not TopMost
        ApplyTopMostButtonVisual()
    End Sub

    ''' <summary>
    ''' Shows the pause icon while scrolling and the play icon while paused.
    ''' </summary>
    Private Sub ApplyScrollButtonVisual()
        _scrollButton.Image = If(_isScrolling, My.Resources.pause_ticker, My.Resources.play_ticker)
    End Sub

    Private Sub ApplyTopMostButtonVisual()
        _onTopButton.BackColor = If(TopMost, Color.CadetBlue, Color.FromArgb(50, 65, 75))
        _onTopButton.Image = My.Resources.ontop_ticker
    End Sub

    ''' <summary>
    ''' With no owner or no visible spots, a single placeholder entry is shown. Otherwise the first
    ''' N entries are taken, N being the spot limit. With 30 visible spots and a limit of 10, the
    ''' title reads "Spot Ticker (30)" and 10 entries are sent.
    ''' </summary>
    Private Sub RefreshTickerEntries(resetPosition As Boolean)
        Dim displayEntries As List(Of TickerEntry)
        Dim visibleSpotCount As Integer
        If _ownerForm Is Nothing OrElse _ownerForm.IsDisposed Then
            displayEntries = New List(Of TickerEntry) From {New TickerEntry() With {.Text = "Main form not available"}}
            visibleSpotCount = 0
        Else
            Dim visibleEntries = _ownerForm.GetVisibleTickerEntries()
            visibleSpotCount = visibleEntries.Count
            displayEntries = If(visibleEntries.Count <= 0,
                New List(Of TickerEntry) From {New TickerEntry() With {.Text = "No visible spots"}},
                visibleEntries.Take(GetTickerSpotLimit()).ToList())
        End If

        _titleLabel.Text = $"Spot Ticker ({visibleSpotCount})"

        Dim signature = BuildEntriesSignature(displayEntries, visibleSpotCount)
        ' Rebuilds the payload on a forced reset or a changed signature. Otherwise the page is
        ' left untouched so scrolling continues smoothly.
        If resetPosition OrElse Not String.Equals(_entriesSignature, signature, StringComparison.Ordinal) Then
            _entriesSignature = signature
            _currentPayloadJson = BuildPayloadJson(displayEntries, visibleSpotCount, resetPosition)
            ApplyCurrentBrowserState()
        End If
    End Sub

    ''' <summary>
    ''' Refills the key map while building payload entries. Each key is the list index, a pipe, then
    ''' callsign|country|text, so duplicate entries get distinct keys; the entry at index 2 gets a
    ''' key starting with "2|". The lowercase JSON fields count, reset and entries are the names the
    ''' page script reads.
    ''' </summary>
    Private Function BuildPayloadJson(entries As List(Of TickerEntry), visibleSpotCount As Integer, resetPosition As Boolean) As String
        _currentEntryByKey.Clear()

        Dim payloadEntries As New List(Of TickerBrowserEntryPayload)
        For i = 0 To entries.Count - 1
            Dim entry = entries(i)
            Dim key = i.ToString(CultureInfo.InvariantCulture) & "|" & BuildEntryKey(entry)
            _currentEntryByKey(key) = entry
            payloadEntries.Add(New TickerBrowserEntryPayload() With {
                .key = key,
                .text = If(entry?.Text, String.Empty),
                .flagDataUri = ConvertImageToDataUri(entry?.FlagImage)
            })
        Next

        Return JsonConvert.SerializeObject(New With {
            .count = visibleSpotCount,
            .reset = resetPosition,
            .entries = payloadEntries
        })
    End Function

    ''' <summary>
    ''' Encodes the flag as PNG into a base64 data URI so the page needs no file access. A missing
    ''' image gives null, and the page then creates no img element.
    ''' </summary>
    Private Shared Function ConvertImageToDataUri(image As System.Drawing.Image) As String
        If image Is Nothing Then
            Return Nothing
        End If

        Using stream As New IO.MemoryStream()
            image.Save(stream, ImageFormat.Png)
            Return "data:image/png;base64," & Convert.ToBase64String(stream.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Produces the whole ticker page: CSS, a #viewport holding one #track, and a script that
    ''' exposes window.tickerUpdate, setTickerSpeed, setTickerScrolling and resetTickerLayout, and
    ''' posts 'ready', top-zone and click messages back to the host.
    ''' </summary>
    Private Function BuildHtmlDocument() As String
        Dim cssBuilder As New StringBuilder()
        cssBuilder.AppendLine("html,body{margin:0;padding:0;width:100%;height:100%;overflow:hidden;background:#19232d;font-family:Consolas,'Lucida Console',monospace;}")
        ' These defaults are replaced by applyTypography as soon as the script runs, with sizes
        ' derived from the viewport height.
        cssBuilder.AppendLine(":root{--fontSize:24px;--flagHeight:22px;--topPad:1px;--bottomPad:1px;}")
        ' The viewport stops 16px short of the right edge so ticker content does not run under the
        ' resize grip.
        cssBuilder.AppendLine("#viewport{position:absolute;top:0;left:0;right:16px;bottom:0;overflow:hidden;background:#19232d;box-sizing:border-box;}")
        ' The 18px gap between entries is the same 18 the script adds to the measured width and to
        ' the wrap distance; changing one without the other makes the loop jump.
        cssBuilder.AppendLine("#track{position:absolute;left:0;top:0;height:100%;will-change:transform;display:flex;align-items:center;gap:18px;white-space:nowrap;padding:0 8px;box-sizing:border-box;}")
        cssBuilder.AppendLine(".entry{display:inline-flex;align-items:center;align-self:center;height:calc(100% - 2px);box-sizing:border-box;gap:6px;white-space:nowrap;cursor:pointer;user-select:none;padding:0 6px;border:1px solid transparent;border-radius:8px;transition:border-color .12s ease, background-color .12s ease, box-shadow .12s ease;}")
        cssBuilder.AppendLine(".entry:hover{border-color:rgba(220,220,220,.28);background:rgba(255,255,255,.07);box-shadow:0 0 10px rgba(0,0,0,.18);}")
        cssBuilder.AppendLine(".flag{height:var(--flagHeight);width:auto;object-fit:cover;flex:0 0 auto;}")
        cssBuilder.AppendLine(".text{font-family:Consolas,'Lucida Console',monospace;font-size:var(--fontSize);font-weight:700;color:gainsboro;line-height:1.0;padding-top:0;}")

        ' Entries are rendered twice in a row so the second copy fills the gap while the first
        ' scrolls out. offsetX wraps by contentWidth+18 once the first copy has passed. A viewport
        ' 96px high gives a 75.2px font. At speed 5 the base is 24+196*4/9≈111 px/s, the font
        ' factor clamps to 1.65, which gives about 183 px/s, and hovering scales that by 0.28 to
        ' about 51 px/s. The top 28px of the viewport counts as the top zone.
        Return String.Join(Environment.NewLine, {
            "<!DOCTYPE html>",
            "<html>",
            "<head>",
            "<meta charset='utf-8' />",
            "<meta name='viewport' content='width=device-width, initial-scale=1.0' />",
            "<style>",
            cssBuilder.ToString(),
            "</style>",
            "</head>",
            "<body>",
            "<div id='viewport'><div id='track'></div></div>",
            "<script>",
            "const viewport=document.getElementById('viewport');",
            "const track=document.getElementById('track');",
            "let scrolling=true;",
            "let hoverSlowFactor=1.0;",
            "let speed=5;",
            "let contentWidth=0;",
            "let offsetX=0;",
            "let lastTs=performance.now();",
            "let payloadEntries=[];",
            "function post(msg){try{if(window.chrome&&window.chrome.webview){window.chrome.webview.postMessage(typeof msg==='string'?msg:JSON.stringify(msg));}}catch(_e){}}",
            "function clamp(v,min,max){return Math.max(min,Math.min(max,v));}",
            "function contentHeight(){return Math.max(8, viewport.clientHeight - 2);}",
            "function currentFontSize(){return Math.max(8, contentHeight() * 0.8);}",
            "function currentFlagHeight(){return Math.max(8, Math.min(contentHeight() - 2, currentFontSize() * 0.95));}",
            "function layoutTrackY(){}",
            "function applyTypography(){document.documentElement.style.setProperty('--fontSize', currentFontSize().toFixed(1) + 'px'); document.documentElement.style.setProperty('--flagHeight', currentFlagHeight().toFixed(1) + 'px');}",
            "function buildTrack(reset){track.replaceChildren(); const combined=payloadEntries.concat(payloadEntries); combined.forEach(item=>{const entry=document.createElement('div'); entry.className='entry'; entry.dataset.key=item.key; if(item.flagDataUri){const img=document.createElement('img'); img.className='flag'; img.src=item.flagDataUri; entry.appendChild(img);} const span=document.createElement('div'); span.className='text'; span.textContent=item.text||''; entry.appendChild(span); entry.addEventListener('click',()=>post({type:'entryClick',key:item.key})); entry.addEventListener('dblclick',()=>post({type:'entryDoubleClick',key:item.key})); track.appendChild(entry);}); applyTypography(); requestAnimationFrame(()=>{layoutTrackY(); const firstHalf=Math.max(1, Math.floor(track.children.length / 2)); let width=0; for(let i=0;i<firstHalf;i++){width += track.children[i].getBoundingClientRect().width;} width += Math.max(0, firstHalf - 1) * 18; contentWidth=Math.max(1,width); if(reset || offsetX === 0 || offsetX <= -contentWidth){resetScrollPosition();}});}",
            "function resetScrollPosition(){offsetX = viewport.clientWidth + 28; applyTransform();}",
            "function applyTransform(){track.style.transform='translateX(' + offsetX.toFixed(2) + 'px)';}",
            "function getPixelsPerSecond(){const ratio=(speed-1)/9; const base=24 + ((220-24) * ratio); const fontScale=currentFontSize()/22; const effective=clamp(0.82 + (fontScale * 0.36), 0.9, 1.65); return base * effective * hoverSlowFactor;}",
            "function animate(ts){const elapsed=(ts-lastTs)/1000.0; lastTs=ts; if(scrolling && contentWidth > 0){offsetX -= getPixelsPerSecond() * elapsed; if(offsetX <= -(contentWidth + 18)){offsetX += contentWidth + 18;} applyTransform();} requestAnimationFrame(animate);}",
            "window.tickerUpdate=function(payload){payloadEntries=(payload&&payload.entries)||[]; buildTrack(!!(payload&&payload.reset));};",
            "window.setTickerSpeed=function(value){speed=clamp(parseInt(value||5,10),1,10);};",
            "window.setTickerScrolling=function(value){scrolling=!!value;};",
            "window.resetTickerLayout=function(){applyTypography(); buildTrack(true);};",
            "let topZoneActive=false;",
            "function updateTopZoneState(clientY){const next=clientY <= 28; if(next===topZoneActive){return;} topZoneActive=next; post(next ? 'topZoneEnter' : 'topZoneLeave');}",
            "viewport.addEventListener('mouseenter',(ev)=>{hoverSlowFactor=0.28; updateTopZoneState(ev.clientY);});",
            "viewport.addEventListener('mousemove',(ev)=>updateTopZoneState(ev.clientY));",
            "viewport.addEventListener('mouseleave',()=>{hoverSlowFactor=1.0; topZoneActive=false; post('topZoneLeave');});",
            "window.addEventListener('resize',()=>{applyTypography(); buildTrack(false);});",
            "applyTypography();",
            "requestAnimationFrame(animate);",
            "post('ready');",
            "</script>",
            "</body>",
            "</html>"
        })
    End Function

    ''' <summary>
    ''' Used only to detect change. It joins the total visible count with each entry's callsign,
    ''' country, text and flag size, so an empty list gives just "count:0". A flag swapped for
    ''' another image of the same size does not count as a change.
    ''' </summary>
    Private Shared Function BuildEntriesSignature(entries As List(Of TickerEntry), visibleSpotCount As Integer) As String
        If entries Is Nothing OrElse entries.Count = 0 Then
            Return "count:" & visibleSpotCount.ToString(CultureInfo.InvariantCulture)
        End If

        Dim builder As New StringBuilder()
        builder.Append("count:")
        builder.Append(visibleSpotCount.ToString(CultureInfo.InvariantCulture))
        For Each entry In entries
            builder.Append("|")
            builder.Append(If(entry?.Callsign, String.Empty))
            builder.Append("~")
            builder.Append(If(entry?.Country, String.Empty))
            builder.Append("~")
            builder.Append(If(entry?.Text, String.Empty))
            builder.Append("~")
            builder.Append((entry?.FlagImage?.Width).GetValueOrDefault().ToString(CultureInfo.InvariantCulture))
            builder.Append("x")
            builder.Append((entry?.FlagImage?.Height).GetValueOrDefault().ToString(CultureInfo.InvariantCulture))
        Next
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string. Otherwise callsign, country and text are joined with '|',
    ''' with missing parts empty.
    ''' </summary>
    Private Shared Function BuildEntryKey(entry As TickerEntry) As String
        If entry Is Nothing Then
            Return String.Empty
        End If

        Return String.Join("|", {
            If(entry.Callsign, String.Empty),
            If(entry.Country, String.Empty),
            If(entry.Text, String.Empty)
        })
    End Function

    ''' <summary>
    ''' Keeps a speed within 1 to 10; for example, -3 becomes 1.
    ''' </summary>
    Private Shared Function ClampTickerSpeed(speed As Integer) As Integer
        Return System.Math.Max(MinTickerSpeed, System.Math.Min(MaxTickerSpeed, speed))
    End Function

    ''' <summary>
    ''' Keeps a limit within 1 to 50: 0 becomes 1 and 99 becomes 50.
    ''' </summary>
    Private Shared Function ClampTickerSpotLimit(limit As Integer) As Integer
        Return System.Math.Max(MinTickerSpotLimit, System.Math.Min(MaxTickerSpotLimit, limit))
    End Function

    Private Function GetTickerSpotLimit() As Integer
        Dim parsedLimit As Integer
        ' The spot limit lives only in this label's text. If the text does not parse, the limit
        ' falls back to 10 (DefaultTickerSpotLimit).
        If Integer.TryParse(_spotValueLabel.Text, NumberStyles.Integer, CultureInfo.InvariantCulture, parsedLimit) Then
            ' Parsed text is clamped as well, so a label reading 80 yields 50.
            Return ClampTickerSpotLimit(parsedLimit)
        End If

        Return Form1.DefaultTickerSpotLimit
    End Function

    ''' <summary>
    ''' Lowercase property names because Json.NET serializes them as written, and the page reads
    ''' item.key, item.text and item.flagDataUri.
    ''' </summary>
    Private Class TickerBrowserEntryPayload
        Public Property key As String
        Public Property text As String
        Public Property flagDataUri As String
    End Class

    ''' <summary>
    ''' Shape of the JSON the page posts from its click and double-click handlers.
    ''' </summary>
    Private Class TickerBrowserMessage
        Public Property type As String
        Public Property key As String
    End Class

    ''' <summary>
    ''' If the browser already started, only a reset refresh is needed. InitializeBrowserAsync
    ''' catches its own errors, so the refresh below runs even when the browser failed to start.
    ''' </summary>
    Private Async Sub TickerWebViewForm_Shown(sender As Object, e As EventArgs)
        If _isBrowserInitialized Then
            RefreshTickerEntries(True)
            Return
        End If

        ' The refresh after initialization only caches the payload; it reaches the page when the
        ' page reports ready.
        ' Mono raises Shown inside Show(); yielding lets Show return first, as .NET posts Shown.
        Await Task.Yield()
        Await InitializeBrowserAsync()
        RefreshTickerEntries(True)
    End Sub

    ''' <summary>
    ''' ResizeEnd also ends a drag-move, so the position is saved first. Only a real size change
    ''' rebuilds the page typography and track, followed by a reset refresh.
    ''' </summary>
    Private Async Sub TickerWebViewForm_ResizeEnd(sender As Object, e As EventArgs)
        If _ownerForm IsNot Nothing AndAlso Not _ownerForm.IsDisposed Then
            _ownerForm.SavePosition(Me, Application.ProductName)
        End If

        If Size = _lastResizeHandledSize Then
            Return
        End If

        _lastResizeHandledSize = Size
        Await ExecuteScriptSafeAsync("window.resetTickerLayout && window.resetTickerLayout();")
        RefreshTickerEntries(True)
    End Sub

    ''' <summary>
    ''' EnsureCoreWebView2Async must finish before CoreWebView2 is touched. Handlers are attached
    ''' before navigating so neither NavigationCompleted nor the page's 'ready' is missed. On
    ''' failure the error is logged and shown, and the initialized flag stays false.
    ''' </summary>
    Private Async Function InitializeBrowserAsync() As Task
        Try
            Await _webView.EnsureCoreWebView2Async(Nothing)
            AddHandler _webView.CoreWebView2.NavigationCompleted, AddressOf CoreWebView2_NavigationCompleted
            AddHandler _webView.CoreWebView2.WebMessageReceived, AddressOf CoreWebView2_WebMessageReceived

            ' Hides the default context menu, developer tools and status bar so the page behaves
            ' like plain window content.
            _webView.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
            _webView.CoreWebView2.Settings.AreDevToolsEnabled = False
            _webView.CoreWebView2.Settings.IsStatusBarEnabled = False

            _webView.NavigateToString(BuildHtmlDocument())
            _isBrowserInitialized = True
        Catch ex As Exception
            Logger.WriteDebug("TickerWebView: InitializeBrowserAsync() error: " & ex.ToString(), LogLevel.Error)
            MessageBox.Show("Ticker konnte nicht initialisiert werden:" & Environment.NewLine & ex.Message,
                            "Ticker", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Function

    ''' <summary>
    ''' The local flag and icon change immediately. The page is told only when it is ready, and the
    ''' next state replay brings it in line otherwise.
    ''' </summary>
    Private Async Sub ScrollButton_Click(sender As Object, e As EventArgs)
        _isScrolling = Not _isScrolling
        ApplyScrollButtonVisual()
        Await ExecuteScriptSafeAsync("window.setTickerScrolling && window.setTickerScrolling(" & If(_isScrolling, "true", "false") & ");")
    End Sub

    ''' <summary>
    ''' Async Sub, so callers do not wait for it. It sends scrolling, then speed, then the cached
    ''' payload, which is passed into tickerUpdate as a JavaScript object literal.
    ''' </summary>
    Private Async Sub ApplyCurrentBrowserState()
        If Not _isPageReady Then
            Return
        End If

        Await ExecuteScriptSafeAsync("window.setTickerScrolling && window.setTickerScrolling(" & If(_isScrolling, "true", "false") & ");")
        Await ExecuteScriptSafeAsync("window.setTickerSpeed && window.setTickerSpeed(" & ClampTickerSpeed(_speedTrackBar.Value).ToString(CultureInfo.InvariantCulture) & ");")
        If Not String.IsNullOrWhiteSpace(_currentPayloadJson) Then
            Await ExecuteScriptSafeAsync("window.tickerUpdate && window.tickerUpdate(" & _currentPayloadJson & ");")
        End If
    End Sub

    ''' <summary>
    ''' Does nothing until the page is ready and the core exists. Script failures are logged at Warn
    ''' rather than thrown, so the Async Sub callers cannot crash the UI thread; the script's result
    ''' is ignored.
    ''' </summary>
    Private Async Function ExecuteScriptSafeAsync(script As String) As Task
        If Not _isPageReady OrElse _webView.CoreWebView2 Is Nothing Then
            Return
        End If

        Try
            Await _webView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As Exception
            Logger.WriteDebug("TickerWebView: ExecuteScript error: " & ex.Message, LogLevel.Warn)
        End Try
    End Function

End Class
