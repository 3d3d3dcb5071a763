''' <summary>
''' Small borderless notice shown by Form1.ShowSettingsForm while the settings window opens.
''' </summary>
Public Class setuploading
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        BackColor = Color.FromArgb(25, 35, 45)
        Size = New Size(300, 80)
        Controls.Add(New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.WhiteSmoke,
                     .Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold), .Text = "Loading setup..."})
    End Sub
End Class
