' An About dialog that fills its title and labels from the application's product name and version,
' opens a web page through the Windows shell, and starts a donation-key entry. While it is open,
' Form1 is taken off always-on-top, and on close Form1's earlier TopMost setting is put back.
Imports System.Runtime.InteropServices

Public Class about
    ''' <summary>
    ''' Form1's TopMost value saved at load, so FormClosing restores it only if it was set.
    ''' </summary>
    Dim mainTopMost As Boolean

    Private Const SW_SHOWNORMAL As Integer = 1
    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function ShellExecute(ByVal hWnd As IntPtr, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Int32
    End Function

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' The "open" verb passes the address to the shell's default handler. The returned code is
        ' ignored.
        ShellExecute(Me.Handle, "open", "https://www.zenridor.com/cluster-tci-bridge/", vbNullString, vbNullString, SW_SHOWNORMAL)
    End Sub

    Private Sub about_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)

        Me.Text = "About " & Application.ProductName & " by Ixdarel, ZENRIDOR"
        Label1.Text = Application.ProductName
        Label2.Text = "Version " & Application.ProductVersion
        Label3.Text = "by Ixdarel / ZENRIDOR"

        mainTopMost = Form1.TopMost
        ' This runs after the value is saved, so a main form that was not topmost stays that way
        ' after closing.
        Form1.TopMost = False

        Me.Left = Form1.Left + 20
        Me.Top = Form1.Top + 80

        Me.TopMost = True
    End Sub

    Private Sub about_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Me.TopMost = False

        If mainTopMost = True Then
            Form1.TopMost = True
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Clears this dialog's TopMost before calling helper.EnterDonationKey. Nothing here sets
        ' it again.
        Me.TopMost = False
        helper.EnterDonationKey()
    End Sub
End Class
