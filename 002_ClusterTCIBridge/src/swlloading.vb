''' <summary>
''' Borderless wait notice: Label2 carries the program name, Label1 the message (by default the
''' SWL station list load; Form1's log importers put their own text there).
''' </summary>
Public Class swlloading
    Inherits Form

    Friend Label1 As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.WhiteSmoke,
                                     .Font = New Font("Microsoft Sans Serif", 11), .Text = "Loading SWL station list..."}
    Friend Label2 As New Label With {.Dock = DockStyle.Top, .Height = 30, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.Wheat,
                                     .Font = New Font("Microsoft Sans Serif", 12, FontStyle.Bold)}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        TopMost = True
        BackColor = Color.FromArgb(25, 35, 45)
        Size = New Size(320, 100)
        Controls.Add(Label1)
        Controls.Add(Label2)
    End Sub
End Class
