Public Class GreylineSim
    Public currentUtcTimeSim As DateTime

    Private Sub GreylineSim_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Call DarkModeHelper.UseImmersiveDarkMode(Handle, True)
        Me.Text = "Greyline-Simulator - " & Application.ProductName
        BackColor = Color.FromArgb(25, 35, 45)
        currentUtcTimeSim = New DateTime(DateTime.Now.Year, 1, 1) ' first day of current year
        ' Einstellen des Trackbar für die Uhrzeit
        TrackBar1.Minimum = 0
        TrackBar1.Maximum = 1439 ' Anzahl der Minuten (24 Stunden * 60 Minuten)
        TrackBar1.TickFrequency = 60 ' Schritt für die Ticks (jede Stunde)
        TrackBar1.Value = 0
        labelTime.Text = currentUtcTimeSim.ToString("HH:mm:ss")
        ' Einstellen des Trackbar für den Tag des Jahres
        trackBarDayOfYear.Minimum = 1

        ' A leap year has 366 days, so the maximum matches the year and the last day never spills
        ' into the next year.
        If DateTime.IsLeapYear(DateTime.Now.Year) Then
            trackBarDayOfYear.Maximum = 366
        Else
            trackBarDayOfYear.Maximum = 365
        End If

        trackBarDayOfYear.TickFrequency = 10
        trackBarDayOfYear.Value = 1
        labelDayOfYear.Text = trackBarDayOfYear.Value.ToString()
        lblDate.Text = "01.01." & DateTime.Now.Year
        UpdateImage()
    End Sub

    Private Sub trackBar1_Scroll(sender As Object, e As EventArgs) Handles TrackBar1.Scroll
        UpdateDateTime()
        UpdateImage()
    End Sub

    Private Sub trackBarDayOfYear_Scroll(sender As Object, e As EventArgs) Handles trackBarDayOfYear.Scroll
        labelDayOfYear.Text = trackBarDayOfYear.Value.ToString()
        Dim selectedDate = (New DateTime(DateTime.Now.Year, 1, 1)).AddDays(trackBarDayOfYear.Value - 1)
        lblDate.Text = selectedDate.ToString("dd.MM.yyyy")
        ' Rebuild the time before redrawing, so the map sees the new value.
        UpdateDateTime()
        UpdateImage()
    End Sub

    Private Sub UpdateDateTime()
        Dim dayOfYear As Integer = trackBarDayOfYear.Value
        Dim minutesOfDay As Integer = TrackBar1.Value
        ' Day 1 maps to 1 January, so subtract one before adding days. Example: day 32 and minute
        ' 750 give 1 February, 12:30.
        currentUtcTimeSim = (New DateTime(DateTime.Now.Year, 1, 1)).AddDays(dayOfYear - 1).AddMinutes(minutesOfDay)
        labelTime.Text = currentUtcTimeSim.ToString("HH:mm:ss")
    End Sub

    ''' <summary>
    ''' Only an open form named "Map" is redrawn. Without one, nothing happens.
    ''' </summary>
    Private Sub UpdateImage()
        ' Suchen Sie die Form mit den Namen "Map"
        Dim mapForm As Map = CType(Application.OpenForms("Map"), Map)

        ' Überprüfen Sie, ob die Form gefunden wurde
        If mapForm IsNot Nothing Then
            ' Löschen und Neuzeichnen Sie das PictureBox-Bild
            mapForm.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Clear the map's simulation flag before the redraw, so the last repaint no longer shows the
    ''' simulated time.
    ''' </summary>
    Private Sub GreylineSim_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        My.Forms.Map.simulation = False
        UpdateImage()
    End Sub

    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click

    End Sub
End Class
