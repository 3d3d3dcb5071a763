''' <summary>
''' Start-up splash: program name and version on a dark borderless window. The start code closes
''' it (SplashScreen1.Close) when the main window is ready or before it shows an error message.
''' </summary>
Public Class SplashScreen1
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        TopMost = True
        BackColor = Color.FromArgb(25, 35, 45)
        Size = New Size(360, 140)
        Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.WhiteSmoke,
                     .Font = New Font("Microsoft Sans Serif", 14, FontStyle.Bold), .Text = Application.ProductName & vbCrLf & "V " & Application.ProductVersion})
    End Sub
End Class
