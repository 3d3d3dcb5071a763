' A window for typing commands and sending them over the telnet connection held in cluster, which
' must be assigned before the form loads. On load it opens at the mouse pointer, kept inside the
' screen's working area, and fills the command list from the "~"-separated UserCommands entry of
' the INI file. The send button records new commands, uppercased, in both that entry and the list
' before sending, while Enter sends without recording. The output box switches between manual and
' automatic scrolling as the user scrolls, and clicking the status label restores automatic
' scrolling.
Imports System.Runtime.InteropServices

Public Class sendtelnet

    Public cluster As TelnetCluster
    Public sentCustomCmd As Boolean
    Public userScrollingRTBCustom As Boolean = False
    Public scrollFromTelnetClusterCustom As Boolean = False

    Private Sub sendtelnet_Load(sender As Object, e As EventArgs) Handles Me.Load
        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True) ' enable dark mode standard title bar

        StartPosition = FormStartPosition.Manual
        Dim mousePos As Point = Cursor.Position
        Dim screenBounds As Rectangle = Screen.FromPoint(mousePos).WorkingArea
        Dim formWidth As Integer = Me.Width
        Dim formHeight As Integer = Me.Height
        Dim x As Integer = mousePos.X
        Dim y As Integer = mousePos.Y
        ' Right and bottom are clamped before left and top, so a form larger than the working area
        ' ends up at its top-left corner. Example: right edge 1920, width 400 and pointer x 1700
        ' give 2100 > 1920, so x becomes 1520.
        If x + formWidth > screenBounds.Right Then x = screenBounds.Right - formWidth
        If y + formHeight > screenBounds.Bottom Then y = screenBounds.Bottom - formHeight
        If x < screenBounds.Left Then x = screenBounds.Left
        If y < screenBounds.Top Then y = screenBounds.Top
        Me.Location = New Point(x, y)

        Me.Text &= " " & cluster.TelnetHost
        LblTelnetHost.Text = $"{cluster.TelnetHost}:{cluster.TelnetPort}"

        Dim storedCommand As String = INI_ReadValueFromFile("Misc", "UserCommands", "", Form1.inifile)
        If Not String.IsNullOrEmpty(storedCommand) Then
            ' Split by ~ and add each to ComboBox
            Dim commands As List(Of String) = storedCommand.Split("~"c).ToList()
            For Each cmd In commands
                If Not cbSend.Items.Contains(cmd) Then
                    cbSend.Items.Add(cmd)
                End If
            Next
        End If
    End Sub

    Private Sub sendtelnet_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        sentCustomCmd = False
    End Sub

    Private Sub Label10_Click(sender As Object, e As EventArgs) Handles Label10.Click
        rtTelnetSendCmd.Clear()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim cmd As String = cbSend.Text.Trim()

        ' Check if the typed command already exists in the ComboBox
        If Not String.IsNullOrWhiteSpace(cmd) AndAlso Not cbSend.Items.Cast(Of String)().ToList().Contains(cmd, StringComparer.OrdinalIgnoreCase) Then
            Dim storedCmd As String = INI_ReadValueFromFile("Misc", "UserCommands", "", Form1.inifile)
            Dim savedCommands As List(Of String)
            If String.IsNullOrEmpty(storedCmd) Then
                savedCommands = New List(Of String)()
            Else
                savedCommands = storedCmd.Split("~"c).ToList()
            End If
            ' Check again if it exists in the user's stored commands
            If Not savedCommands.Contains(cmd, StringComparer.OrdinalIgnoreCase) Then
                ' Add the new command and update the ComboBox
                savedCommands.Add(cmd.ToUpper())
                INI_WriteValueToFile("Misc", "UserCommands", String.Join("~", savedCommands), Form1.inifile)
            End If
            ' Add to ComboBox
            cbSend.Items.Add(cmd.ToUpper())
        End If

        ' The command goes out trimmed and in its typed case; only the saved copies are
        ' uppercased.
        sendToTelnet(cmd)

        If cbCloseWindow.Checked = True Then Me.Close()
    End Sub

    Private Sub cbSend_KeyDown(sender As Object, e As KeyEventArgs) Handles cbSend.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Unlike the button, Enter sends the untrimmed text and never saves it to the list or
            ' the INI file.
            Dim cmd As String = cbSend.Text
            sendToTelnet(cmd)
            e.SuppressKeyPress = True  ' Prevents the "ding" sound when Enter is pressed
        End If
    End Sub

    Public Sub sendToTelnet(userInput)
        If Not String.IsNullOrWhiteSpace(userInput) Then
            ' Blank input sends nothing and leaves the flag and the typed text unchanged; once
            ' set, the flag stays true until the form closes.
            sentCustomCmd = True
            cluster.SendData(userInput, True)
            cbSend.Text = String.Empty
            cbSend.SelectedIndex = -1
        End If
    End Sub

    Private Sub AutoScrollRTOn()
        ' Scroll to the bottom
        rtTelnetSendCmd.SelectionStart = rtTelnetSendCmd.TextLength
        rtTelnetSendCmd.ScrollToCaret()

        ' Update state
        lblScrollStateRT.Text = "auto scroll enabled"
        lblScrollStateRT.BackColor = Color.DarkGreen
        lblScrollStateRT.ForeColor = Color.Silver
        lblScrollStateRT.Cursor = Cursors.Arrow
        ' Clearing the flag here also ends manual mode when the label is clicked.
        userScrollingRTBCustom = False
    End Sub

    Private Sub lblScrollStateRT_Click(sender As Object, e As EventArgs) Handles lblScrollStateRT.Click
        AutoScrollRTOn()
    End Sub

    Private Sub rtCluster_VScroll(sender As Object, e As EventArgs) Handles rtTelnetSendCmd.VScroll
        If IsScrolledToBottom(rtTelnetSendCmd) Then
            ' Only a return to the bottom after manual scrolling restores auto mode; scroll events
            ' while already in auto mode change nothing.
            If userScrollingRTBCustom Then
                userScrollingRTBCustom = False
                AutoScrollRTOn()
            End If
        Else
            ' Enable manual scroll mode and show resume button
            userScrollingRTBCustom = True
            lblScrollStateRT.Text = "auto scroll disabled - click to enable"
            lblScrollStateRT.Visible = True
            lblScrollStateRT.ForeColor = Color.Navy
            lblScrollStateRT.BackColor = Color.Yellow
            lblScrollStateRT.Cursor = Cursors.Hand
        End If
    End Sub

    Private Function IsScrolledToBottom(rtb As RichTextBox) As Boolean
        ' Compares the character under the bottom-right client pixel with the last character.
        ' Example: with 500 characters, an index of 499 counts as the bottom, and an empty box
        ' always does, since 0 >= -1.
        Return rtb.GetCharIndexFromPosition(New Point(rtb.ClientSize.Width - 1, rtb.ClientSize.Height - 1)) >= rtb.TextLength - 1
    End Function

End Class
