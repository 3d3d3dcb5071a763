#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Option Strict Off

Partial Public Class Form1
    Inherits Form

    Public Async Sub HandleGlobeSpotDoubleClicked(callsign As String, country As String)
    Me.Show()
    Me.WindowState = FormWindowState.Normal
    Me.BringToFront()
    Me.Activate()

    Dim row = SelectSpotRow(callsign, country)
    If row IsNot Nothing Then
        Await ExecuteSpotRowActionAsync(row)
    End If
    End Sub

End Class
