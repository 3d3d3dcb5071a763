''' <summary>
''' Form for composing a DX spot and sending it through the TelnetCluster held in cluster. On load
''' it opens at the mouse cursor, kept inside the screen's working area. It also shows the cluster
''' host and port and fills in the VFO A frequency from Form1. The VFO radio buttons swap in the
''' matching frequency. The send button checks the connection and the required fields, then
''' normalises the frequency's decimal separators. It builds "DX &lt;call&gt; &lt;freq&gt;
''' &lt;comment&gt;", passes it to SendData with True and closes the form.
''' </summary>
Public Class sendspot
    ''' <summary>
    ''' Must be set before the form is shown, because Load reads its host and port.
    ''' </summary>
    Public cluster As TelnetCluster

    Private Sub sendspot_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)
        Me.StartPosition = FormStartPosition.Manual

        Dim mousePos As Point = Cursor.Position
        Dim screenBounds As Rectangle = Screen.FromPoint(mousePos).WorkingArea

        Dim w As Integer = Me.Width
        Dim h As Integer = Me.Height
        Dim x As Integer = mousePos.X
        Dim y As Integer = mousePos.Y

        ' verschieben falls offscreen
        If x + w > screenBounds.Right Then x = screenBounds.Right - w
        ' Example: working area right edge 1920, form width 300, cursor X 1800 gives x = 1620. The
        ' left and top checks run afterwards, so a form larger than the screen is pinned to the
        ' top-left corner.
        If y + h > screenBounds.Bottom Then y = screenBounds.Bottom - h
        If x < screenBounds.Left Then x = screenBounds.Left
        If y < screenBounds.Top Then y = screenBounds.Top

        Me.Location = New Point(x, y)

        Me.Text = "Send spot"

        ' "F2" with InvariantCulture always uses a dot and two decimals, for example 14074.00.
        tbFreq.Text = Form1.FreqVFOA.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        rbVFOA.Checked = True
        LblTelnetHost.Text = $"{cluster.TelnetHost}:{cluster.TelnetPort}"

        Me.TopMost = True

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        SendSpot()
    End Sub

    ' ============================================================
    ' Sendet Spot an den Telnet-Cluster
    ' ============================================================
    Private Sub SendSpot()
        ' Checked first, so an offline cluster stops the send before any field is read.
        If cluster.connected = False Then
            MessageBox.Show("Telnet-Cluster is offline. Unable to send spot", "Send spot", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim callsign As String = tbCallsign.Text
        Dim freq As String = ConvertFrequencyForTelnet(tbFreq.Text)
        Dim comment As String = tbComment.Text

        ' Pflichtfelder prüfen
        If callsign = "" Or freq = "" Then
            MessageBox.Show("Callsign and frequency is required to send a spot", "Send spot", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' An empty comment leaves a trailing space after the frequency.
        Dim spot As String = "DX " & callsign & " " & freq & " " & comment

        ' Cluster sendet als Spot, daher Bool "true" als Argument
        cluster.SendData(spot, True)

        Me.Close() ' Datenübergabe erfolgreich, Form schliessen
    End Sub

    ''' <summary>
    ''' Examples: "14.074,50" becomes "14074.50", "7,05" becomes "7.05", and "14.074" is returned
    ''' unchanged. Digits are not validated.
    ''' </summary>
    Private Function ConvertFrequencyForTelnet(input As String) As String
        Dim normalized As String

        ' 12.345,67 → Punkt entfernen, Komma → Punkt
        If input.Contains(".") AndAlso input.Contains(",") Then
            ' Every dot is removed, so "1.234.567,8" becomes "1234567.8".
            normalized = input.Replace(".", "").Replace(",", ".")

            ' 14.200 oder 7.050 → einfach nur Punkte erlauben
        ElseIf input.Contains(".") Then
            normalized = input.Replace(",", "")

            ' 12,34 → Komma → Punkt
        ElseIf input.Contains(",") Then
            normalized = input.Replace(".", "").Replace(",", ".")

            ' schon valide
        Else
            normalized = input
        End If

        Return normalized
    End Function

    Private Sub rbVFOA_CheckedChanged(sender As Object, e As EventArgs) Handles rbVFOA.CheckedChanged
        ' CheckedChanged fires on unchecking too, so the guard updates the frequency only for the
        ' newly selected VFO.
        If rbVFOA.Checked Then
            tbFreq.Text = Form1.FreqVFOA.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

    Private Sub rbVFOB_CheckedChanged(sender As Object, e As EventArgs) Handles rbVFOB.CheckedChanged
        If rbVFOB.Checked Then
            tbFreq.Text = Form1.FreqVFOB.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

End Class
