' Shows a pop-up window that lists spot notifications without taking focus, and keeps it above
' other windows. The shared currentNotify field holds the open pop-up, so a call to
' ShowNotification on any other instance only adds a row to the open one. A one-second timer
' counts down Form1.NotifyAutoClose seconds and then closes the window. Clicking the window stops
' the countdown and shows the close label. Each row is drawn in colours chosen by its type, and a
' double-click sends TCI commands that tune to the spot, optionally set its mode, and send a beam
' azimuth over UDP.
Imports System.Globalization
Imports System.Runtime.InteropServices

Public Class FormNotify

    Private closeTimer As Timer
    ''' <summary>
    ''' Shared by all instances. Every close path sets it back to Nothing, so the next
    ''' ShowNotification opens a new window instead of adding to a closed one.
    ''' </summary>
    Private Shared currentNotify As FormNotify
    ''' <summary>
    ''' Reloaded from Form1.NotifyAutoClose on every show and every append, so each new entry
    ''' restarts the full countdown.
    ''' </summary>
    Private remainingSeconds As Integer

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(hWnd As IntPtr, hWndInsertAfter As IntPtr,
                                         X As Integer, Y As Integer, cx As Integer, cy As Integer,
                                         uFlags As UInteger) As Boolean
    End Function


    ''' <summary>
    ''' Win32 SetWindowPos flags, with HWND_TOPMOST (-1) as the insert-after handle that puts the
    ''' window above all non-topmost windows.
    ''' </summary>
    Private Const SWP_NOACTIVATE As UInteger = 16
    Private Const SWP_SHOWWINDOW As UInteger = 64
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)

    ''' <summary>
    ''' WS_EX_NOACTIVATE stops showing or clicking the pop-up from taking keyboard focus away from
    ''' the window the user is typing in.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H8000000 ' WS_EX_NOACTIVATE
            Return cp
        End Get
    End Property

    Protected Overrides Sub OnShown(e As EventArgs)
        ' Passes the current position and size unchanged, so this call only changes the z-order
        ' and visibility, not the placement.
        MyBase.OnShown(e)

        ' Fenster ganz nach vorne holen ohne Aktivierung
        SetWindowPos(Me.Handle, HWND_TOPMOST, Me.Left, Me.Top, Me.Width, Me.Height,
                     SWP_NOACTIVATE Or SWP_SHOWWINDOW)
    End Sub



    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Richten Sie alle Initialisierungen nach dem InitializeComponent()-Aufruf hier ein.
        Me.DoubleBuffered = True
        ' Set before the handle exists: under Mono, changing it in Load recreates the window and the
        ' closed pop-up's old window stays on screen, invisible, catching clicks.
        Me.ShowInTaskbar = False
    End Sub
    Private Sub FormNotify_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ListBox-DrawMode auf OwnerDrawFixed setzen
        lstContent.DrawMode = DrawMode.OwnerDrawFixed
        Me.ShowInTaskbar = False
        Me.Text = Application.ProductName & " Notification" ' Kurzer Titel
    End Sub

    ''' <summary>
    ''' If another pop-up is open, the entry goes to that one and this instance is never shown.
    ''' Otherwise this instance becomes current and shows the entry alone. A value of zero or less
    ''' for NotifyAutoClose starts no timer and shows the close label instead.
    ''' </summary>
    Public Sub ShowNotification(typ As String,
                                dx As String,
                                dxCountry As String,
                                freq As Double,
                                mode As String,
                                dxlat As Double,
                                dxlon As Double)

        Dim entry As New NotificationEntry With {
        .Typ = typ,
        .Dx = dx,
        .DxCountry = dxCountry,
        .Freq = freq,
        .Mode = mode,
        .DxLat = dxlat,
        .DxLon = dxlon,
        .Notified = True
    }

        ' Wenn schon offen → neue Zeile anhängen
        If currentNotify IsNot Nothing AndAlso Not currentNotify.IsDisposed Then
            currentNotify.AppendMessage(entry)
            Exit Sub
        End If

        currentNotify = Me

        lstContent.Items.Clear()
        lstContent.Items.Add(entry)

        ' --- WICHTIG: Countdown zuerst setzen ---
        remainingSeconds = Form1.NotifyAutoClose

        ' Removing the old handler before replacing the timer keeps an earlier wiring from calling
        ' CloseMeTick twice per tick.
        If closeTimer IsNot Nothing Then
            closeTimer.Stop()
            RemoveHandler closeTimer.Tick, AddressOf CloseMeTick
        End If

        closeTimer = New Timer()
        closeTimer.Interval = 1000
        AddHandler closeTimer.Tick, AddressOf CloseMeTick

        ' UI-Status setzen
        lblClose.Visible = False

        ' For example, NotifyAutoClose = 5 shows "Closing in 5s", and CloseMeTick closes the
        ' window on the fifth tick, about five seconds later.
        If remainingSeconds > 0 Then
            lblCloseInfo.Visible = True
            lblCloseInfo.Text = $"Closing in {remainingSeconds}s"
            closeTimer.Start()
        Else
            lblCloseInfo.Visible = False
            lblClose.Visible = True
        End If

        ' --- Erst jetzt Fenster anzeigen & platzieren ---
        Me.Show()
        Me.BringToFront()
        ' Placement uses the form's current Width and Height to anchor it to a screen corner.
        PlaceNotification()
    End Sub
    Private Sub CloseMeTick(sender As Object, e As EventArgs)
        ' Starting at 3, the ticks show 2 and then 1, and the third tick reaches 0 and closes the
        ' window.
        remainingSeconds -= 1
        If remainingSeconds <= 0 Then
            closeTimer.Stop()
            Me.Close()
            currentNotify = Nothing
        Else
            lblCloseInfo.Text = $"Closing in {remainingSeconds}s"
        End If
    End Sub
    Private Sub PlaceNotification()
        ' Nutze das Working Area des primären Screens (ohne Taskleiste)
        Dim wa = Screen.PrimaryScreen.WorkingArea
        ' A 10-pixel margin from the working area. Any value other than the three names, empty
        ' included, falls to bottom-right; with a 1920x1040 area at the origin and a 300x150 form,
        ' that is (1610, 880).
        Select Case Form1.NotifyPos
            Case Is = "TopLeft"
                Me.Location = New Point(wa.Left + 10, wa.Top + 10)
            Case Is = "TopRight"
                Me.Location = New Point(wa.Right - Me.Width - 10, wa.Top + 10)
            Case Is = "BottomLeft"
                Me.Location = New Point(wa.Left + 10, wa.Bottom - Me.Height - 10)
            Case Else
                Me.Location = New Point(wa.Right - Me.Width - 10, wa.Bottom - Me.Height - 10)
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the pop-up that is already open. It scrolls to the newest row, resets the countdown
    ''' and places the window again.
    ''' </summary>
    Private Sub AppendMessage(entry As NotificationEntry)
        lstContent.Items.Add(entry)
        lstContent.TopIndex = lstContent.Items.Count - 1 ' Autoscroll ans Ende
        ' Ohne AutoClose (Countdown == 0) neue Nachrichten permanent anzeigen
        remainingSeconds = Form1.NotifyAutoClose
        If remainingSeconds > 0 Then
            ' reset & starte Countdown
            lblCloseInfo.Visible = True
            lblCloseInfo.Text = $"Closing in {remainingSeconds}s"
            ' closeTimer is set here because currentNotify is assigned only in ShowNotification,
            ' which creates the timer in the same call.
            closeTimer.Stop()
            closeTimer.Interval = 1000
            closeTimer.Start()
        Else
            ' Notification bleibt stehen bis Benutzer klickt
            closeTimer.Stop()
            lblCloseInfo.Visible = False
            lblClose.Visible = True
        End If

        PlaceNotification()
    End Sub

    Private Sub CloseMe(sender As Object, e As EventArgs)
        closeTimer.Stop()
        Me.Close()
        currentNotify = Nothing
    End Sub

    ' --- Klick auf Hauptfläche blendet X ein ---
    Private Sub FormNotify_Click(sender As Object, e As EventArgs) Handles Me.Click, lstContent.Click
        ' AutoClose abbrechen
        If closeTimer IsNot Nothing Then
            ' Stops auto-close so the window stays until the X is clicked, although a later
            ' AppendMessage restarts the countdown.
            closeTimer.Stop()
        End If

        ' X sichtbar machen
        lblClose.Visible = True
        ' lblCloseInfo verstecken
        lblCloseInfo.Visible = False
    End Sub


    ' --- Klick auf X schließt das Fenster ---
    Private Sub lblClose_Click(sender As Object, e As EventArgs) Handles lblClose.Click
        If closeTimer IsNot Nothing Then
            closeTimer.Stop()
        End If
        Me.Close()
        ' Clearing the reference lets the next notification create a fresh window.
        currentNotify = Nothing
    End Sub


    Private Sub lstContent_DrawItem(sender As Object, e As DrawItemEventArgs) Handles lstContent.DrawItem
        ' The list raises DrawItem with index -1 when it has no items, so nothing is drawn.
        If e.Index < 0 Then Exit Sub

        Dim g = e.Graphics
        Dim entry = DirectCast(lstContent.Items(e.Index), NotificationEntry)
        Dim text = $"{entry.Typ}: {entry.Dx} ({entry.DxCountry}) {entry.Freq} {entry.Mode}"

        ' Standardfarben
        Dim backColor As Color = Color.FromArgb(40, 40, 40)
        Dim foreColor As Color = Color.White

        ' The colour key is the text before the first colon, lowercased, so a Typ of "New DXCC"
        ' matches. Other types keep the dark grey and white defaults.
        Select Case text.Split(":"c)(0).Trim().ToLower()
            Case "new dxcc"
                backColor = Form1.colorNewOne
                foreColor = Form1.colorNewOneFG
            Case "new band/mode"
                backColor = Form1.colorNewBandMode
                foreColor = Form1.colorNewBandModeFG
            Case "new band"
                backColor = Form1.colorNewBand
                foreColor = Form1.colorNewBandFG
        End Select

        ' Hintergrund und Text zeichnen
        Using br As New SolidBrush(backColor)
            g.FillRectangle(br, e.Bounds)
        End Using

        Using sf As New StringFormat With {.LineAlignment = StringAlignment.Center}
            Using tb As New SolidBrush(foreColor)
                g.DrawString(text, e.Font, tb, e.Bounds, sf)
            End Using
        End Using
    End Sub


    Private Async Sub lstContent_DoubleClick(sender As Object, e As EventArgs) Handles lstContent.DoubleClick
        Dim idx = lstContent.SelectedIndex
        If idx < 0 Then Return

        ' Shift is read before the first Await, so its state is the one at the moment of the
        ' double-click.
        Dim shiftPressed As Boolean = ((Control.ModifierKeys And Keys.Shift) = Keys.Shift)
        Dim entry = CType(lstContent.Items(idx), NotificationEntry)
        Dim dx = entry.Dx
        Dim freqValue As Double
        Dim newFreq As Double
        ' Freq goes through a string and back in the current culture and is then scaled. For
        ' example, 14025.5 becomes 14025500, which is sent in invariant form with no separators.
        If Not Double.TryParse(CStr(entry.Freq), freqValue) Then Return
        newFreq = freqValue * 1000
        Dim freqText As String = CLng(newFreq).ToString(CultureInfo.InvariantCulture)

        Dim cmd As String = "VFO:0,0," & freqText & ";"
        Await Form1.TCI.sendTciAsync(cmd, False)

        ' Commas are stripped from the callsign because the command uses commas to separate its
        ' fields.
        cmd = "spot_simulate_click:" & dx.Replace(",", "") & "," & freqText & ";"
        Await Form1.TCI.sendTciAsync(cmd, False)

        ' Mode setzen, außer bei TCINoMode oder gedrückter Shift-Taste
        If Not Form1.TCINoMode And Not shiftPressed Then
            Dim m = entry.Mode
            Dim MD = Form1.FreqMan.GetModeDetail(m, CDec(freqValue))
            cmd = "MODULATION:0," & MD & ";"
            Await Form1.TCI.sendTciAsync(cmd, False)
        End If

        ' azimuth
        If Form1.PSTEnabled AndAlso Form1.homelocatorLat <> 999 Then
            Dim AZ As Integer = CInt(helper.CalculateAzimuth(Form1.homelocatorLat, Form1.homelocatorLon, entry.DxLat, entry.DxLon))
            UDPSend.SendAzimuth(AZ)
            Form1.beamAzimuth = AZ
        End If

    End Sub


End Class

' --- Datentyp für Einträge ---
Public Class NotificationEntry
    Public Property Typ As String
    Public Property Dx As String
    Public Property DxCountry As String
    ''' <summary>
    ''' Used both for the row text and, multiplied by 1000, as the value sent to tune the radio.
    ''' </summary>
    Public Property Freq As Double
    Public Property Mode As String
    Public Property DxLat As Double
    Public Property DxLon As Double
    Public Property Notified As Boolean

End Class
