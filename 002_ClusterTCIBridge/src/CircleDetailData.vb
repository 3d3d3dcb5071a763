' Shows a borderless, topmost popup that lists one cluster's spots under a header giving country,
' continent, azimuth and distance. Each spot label stores its spot in Tag. A left click closes the
' popup and tunes the radio through TCI or Hamlib, and a right click opens a callsign lookup page
' in the default browser. Clicking the header can send the cluster heading to the rotator. Once
' the cursor has entered the popup, a 100 ms timer polls the cursor and closes the popup when the
' cursor leaves, clearing the map's great-circle path.
Imports System.Runtime.InteropServices

Public Class CircleDetailData
    Inherits Form

    ' The P/Invoke declaration for SetWindowPos
    Private FreqMan As New FrequencyManager
    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr,
    ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInteger) As Boolean
    End Function

    ' Constants for SetWindowPos
    Private Shared ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    Private Const SWP_NOACTIVATE As UInteger = &H10
    Private Const SWP_SHOWWINDOW As UInteger = &H40


    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or 128 Or &H8000000
            Return cp
        End Get
    End Property

    ' Only one tooltip is needed now
    Private toolTipSpotLabel As New ToolTip()
    Private WithEvents checkMouseTimer As New Timer()

    Public Sub New(clu As Cluster)
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        BackColor = Color.FromArgb(25, 35, 45)
        ShowInTaskbar = False
        DoubleBuffered = True

        ' If CircleDetailData has AutoScroll enabled, disable it
        AutoScroll = False

        ' Configure tooltip timing (in milliseconds)
        toolTipSpotLabel.AutoPopDelay = 5000 ' Tooltip disappears after 5 seconds
        toolTipSpotLabel.InitialDelay = 500  ' Tooltip appears after 500ms
        toolTipSpotLabel.ReshowDelay = 500   ' Reshows quickly when moving between controls
        toolTipSpotLabel.ShowAlways = True   ' Always show the tooltip, even when the form isn't active

        'Heading and Distance
        Dim distance = CalculateDistance(Form1.homelocatorLat, Form1.homelocatorLon, clu.Lat, clu.Lon)

        Dim country = ""
        Dim continent = ""

        ' Country and continent come from the first spot only. With no spots, both stay empty and
        ' the header reads " | ".
        If clu.Spots IsNot Nothing AndAlso clu.Spots.Count > 0 Then
            country = clu.Spots(0).Country
            continent = clu.Spots(0).Continent
        End If

        ' Display header info
        Dim countryHeaderLabel = New Label()
        countryHeaderLabel.Left = 5
        countryHeaderLabel.Top = 3
        countryHeaderLabel.ForeColor = Color.Gainsboro
        countryHeaderLabel.BackColor = Color.Transparent
        countryHeaderLabel.AutoSize = False
        countryHeaderLabel.Height = 12
        countryHeaderLabel.Width = 140
        countryHeaderLabel.Font = New Font("Arial", 8, FontStyle.Bold)
        countryHeaderLabel.Text = $"{country} | {continent}"
        Controls.Add(countryHeaderLabel)

        Dim headerLabel = New Label()
        headerLabel.Left = 5
        headerLabel.Top = 16

        ' A latitude of 999 marks the home locator as missing, so no azimuth is shown and the
        ' header is not clickable.
        If Form1.homelocatorLat = 999 Then
            headerLabel.ForeColor = Color.OrangeRed
            headerLabel.Text = $"AZ: locator missing"

        Else
            headerLabel.Text = "AZ: " & clu.Heading & "  Dist: " & distance & " km"

            If Form1.PSTEnabled Then
                headerLabel.Cursor = Cursors.Hand
                ' The lambda captures clu, so a click always sends this cluster's heading.
                AddHandler headerLabel.Click, Sub(sender, e) headerLabel_MouseClick(sender, e, clu)
                toolTipSpotLabel.SetToolTip(headerLabel, "Click to send AZ to PST Rotator")
            End If
        End If
        ' Yellow is applied only when the locator is known, so the OrangeRed warning colour set
        ' above is kept.
        If Form1.homelocatorLat <> 999 Then headerLabel.ForeColor = Color.Yellow
        headerLabel.BackColor = Color.Transparent
        headerLabel.AutoSize = False
        headerLabel.Height = 12
        headerLabel.Width = 140
        headerLabel.Font = New Font("Arial", 8, FontStyle.Bold)
        Controls.Add(headerLabel)

        ' We start adding labels for each spot lower down, to make room for the header label
        Dim spotLabelY = 30

        Dim spots = clu.Spots

        For Each spot In spots
            Dim label = New Label()
            ' Frequency is formatted with the invariant culture, so 14074 shows as "14,074.00"
            ' whatever the system locale.
            label.Text = $"{spot.Callsign}  {spot.Frequency.ToString("#,##0.00", Globalization.CultureInfo.InvariantCulture)}  {spot.Mode}"
            label.AutoSize = False
            label.Height = 12
            label.Width = 140
            label.ForeColor = Color.LightYellow
            label.Location = New Point(10, spotLabelY)
            label.BackColor = Color.Transparent
            label.BorderStyle = BorderStyle.None
            label.Font = New Font("Arial", 8, FontStyle.Bold)
            label.Cursor = Cursors.Hand
            ' Label_MouseClick reads the spot back out of Tag, so every spot label must carry a
            ' SpotInfo here.
            label.Tag = spot

            ' Assign the same tooltip object for each label
            toolTipSpotLabel.SetToolTip(label, $"Callsign: {spot.Callsign}" + vbCrLf +
                                            $"Country: {spot.Country}" + vbCrLf +
                                            $"Continent: {spot.Continent}" + vbCrLf +
                                            $"Time: {spot.Time}" + vbCrLf +
                                            $"Spotter: {spot.Spotter}")

            AddHandler label.Click, AddressOf Label_MouseClick

            Controls.Add(label)

            spotLabelY += label.Height + 2
        Next

        ' This reserves 30 px for the header, 15 px per spot and a 5 px margin, so 4 spots give a
        ' height of 95.
        Height = 30 + (spots.Count * 15) + 5
        Width = 150

        Dim screenBounds As Rectangle = Screen.FromControl(Me).WorkingArea

        ' A list taller than the working area is cut to 20 px less than that height, and scrolling
        ' is turned on to reach the rest.
        If Height > screenBounds.Height Then
            Height = screenBounds.Height - 20
            AutoScroll = True
        End If

        ' The current location is clamped so that the right and bottom edges stay inside the
        ' screen's working area.
        Me.Location = New Point(Math.Min(Me.Location.X, screenBounds.Right - Me.Width), Math.Min(Me.Location.Y, screenBounds.Bottom - Me.Height))

        ' The timer is only configured here. Polling starts in Form_MouseEnter, so the popup does
        ' not close on its own before the cursor first enters it.
        checkMouseTimer.Interval = 100

        ' Ensure the form is topmost
        SetWindowPos(Me.Handle, HWND_TOPMOST, Me.Location.X, Me.Location.Y, Me.Width, Me.Height, SWP_NOACTIVATE Or SWP_SHOWWINDOW)
    End Sub

    ''' <summary>
    ''' MouseEnter fires for the form surface itself, which starts the leave-detection polling.
    ''' </summary>
    Private Sub Form_MouseEnter(sender As Object, e As EventArgs) Handles Me.MouseEnter
        checkMouseTimer.Start()
    End Sub

    Private Sub checkMouseTimer_Tick(sender As Object, e As EventArgs) Handles checkMouseTimer.Tick
        ' Get the global mouse cursor position
        Dim cursorPos As Point = Cursor.Position

        ' Check if the form's bounds contain the cursor's position
        If Not Me.Bounds.Contains(cursorPos) Then
            ' Cursor.Position and Bounds are both screen coordinates, so this check also counts
            ' the cursor over child labels as inside the form.
            checkMouseTimer.Stop() ' Stop the timer to avoid unnecessary checks

            ' Clearing the path and invalidating makes the map repaint without the great-circle
            ' line.
            Map.greatCirclePoints = Nothing
            Map.Invalidate()

            ' Close the form
            Me.Close()
        End If
    End Sub

    Private Sub Label_MouseClick(sender As Object, e As MouseEventArgs)
        Dim spot As SpotInfo = CType(CType(sender, Label).Tag, SpotInfo)

        If e.Button = MouseButtons.Right Then
            Me.Close()
            Dim url = "https://www.qrz.com/db/" & spot.Callsign
            Diagnostics.Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True}) ' Opens the default web browser with the specified URL

        ElseIf e.Button = MouseButtons.Left Then

            ' The form closes before tuning starts. ClickedSpot is Async Sub and is not awaited,
            ' so it uses only the spot and Form1 state.
            Me.Close() ' Close the form when a label is clicked

            ClickedSpot(spot)
        End If
    End Sub

    Private Sub headerLabel_MouseClick(sender As Object, e As EventArgs, clu As Cluster)
        ' The heading is also stored in Form1.beamAzimuth so the main form knows the current beam
        ' direction.
        UDPSend.SendAzimuth(clu.Heading)
        Form1.beamAzimuth = clu.Heading
    End Sub

    Private Async Sub ClickedSpot(spot As SpotInfo)
        Dim spotCS As String = spot.Callsign
        ' Frequency is scaled by 1000 and rounded to a whole number, so 14074.5 becomes 14074500.
        Dim spotFreq As Double = Math.Round(spot.Frequency * 1000)
        Dim spotMode = FreqMan.GetModeDetail(spot.Mode, spot.Frequency)

        ' Check if SHIFT was pressed
        Dim shiftPressed As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift

        ' If no main form instance exists, nothing is sent.
        Dim mainForm = Form1.Current

        If mainForm IsNot Nothing Then

            ' Shift inverts the setting for sending the mode
            Dim sendTCIMode As Boolean = Not Form1.TCINoMode Xor shiftPressed
            Dim sendHamlibMode As Boolean = Not Form1.HamlibNoMode Xor shiftPressed ' NoMode off sends the mode, as the grid's double-click does

            ' Only "TCI" and "Hamlib" are handled. Any other RadioType leaves the radio untouched.
            If Form1.RadioType = "TCI" Then

                ' VFO is set first, then the spot click is simulated, then the modulation is set.
                ' Commas are removed from the callsign because the comma separates fields in the
                ' command.
                Await mainForm.TCI.sendTciAsync("VFO:0,0," & spotFreq.ToString(Globalization.CultureInfo.InvariantCulture) & ";", False)
                Await mainForm.TCI.sendTciAsync("spot_simulate_click:" & spotCS.Replace(",", "") & "," & spotFreq.ToString(Globalization.CultureInfo.InvariantCulture) & ";", False)
                If sendTCIMode Then Await mainForm.TCI.sendTciAsync("MODULATION:0," & spotMode & ";", False)

            ElseIf Form1.RadioType = "Hamlib" Then

                ' With no Hamlib connection, the click does nothing.
                If mainForm.Hamlib IsNot Nothing Then
                    mainForm.Hamlib.SetFrequency(0, spotFreq)
                    If sendHamlibMode Then mainForm.Hamlib.SetMode(0, spotMode)
                End If
            End If
        End If
    End Sub

End Class
