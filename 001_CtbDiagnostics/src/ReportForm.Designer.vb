Imports System.Drawing
Imports System.Windows.Forms

Partial Friend Class ReportForm
    Inherits Form

    Private ReadOnly collectButton As New Button() With {.Text = "Create diagnostic ZIP...", .AutoSize = True}
    Private ReadOnly status As New Label() With {.AutoSize = True, .MaximumSize = New Size(560, 0)}
    Private ReadOnly readiness As New Label() With {.AutoSize = True, .MaximumSize = New Size(560, 0), .Margin = New Padding(0, 0, 0, 14)}
    Private ReadOnly enableButton As New Button() With {.Text = "Enable debug logging", .AutoSize = True, .Margin = New Padding(0, 0, 0, 14)}
End Class
