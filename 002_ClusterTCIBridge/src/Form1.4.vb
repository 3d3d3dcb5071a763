Imports System.Linq
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core
Imports System.Security.Policy

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Moves are offsets from the current positions, so this expects the designer layout as its
    ''' start; radio runs before telnet so each panel shifts by every hidden panel above it.
    ''' </summary>
    Sub PositionGroupboxes()
        Me.SuspendLayout()
        Dim minimumHeight As Integer 'tracks the total height reduction from minimized groupboxes
        Dim baseMinimumHeight As Integer = 600 'tracks the starting value
        minimumHeight = baseMinimumHeight

        If gbTCIHidden Then 'Radio Controls
            'move the telnet, telnet messages and raw spots to the vacated space
            GroupBoxTelnet.Location = New Point(11, GroupBoxTelnet.Location.Y - GroupBoxRadio.Height)
            GroupBoxSpots.Location = New Point(11, GroupBoxSpots.Location.Y - GroupBoxRadio.Height)
            'increase the height of the spots group
            GroupBoxSpots.Height += GroupBoxRadio.Height
            ' Keeps the raw panel directly under the enlarged spots group.
            GroupBoxRaw.Location = New Point(11, GroupBoxSpots.Location.Y + GroupBoxSpots.Height) 'raw spots

            minimumHeight -= GroupBoxRadio.Height
            GroupBoxRadio.Visible = False 'hide the groupbox
            GroupBoxSpots.PerformLayout()
            DataGridViewSpots.PerformLayout()
        End If

        If gbTelnetHidden Then 'Telnet Controls
            'move the spots and raw spots to the vacated space
            GroupBoxSpots.Location = New Point(11, GroupBoxSpots.Location.Y - GroupBoxTelnet.Height)
            'increase the height of the spots group
            GroupBoxSpots.Height += GroupBoxTelnet.Height
            GroupBoxRaw.Location = New Point(11, GroupBoxSpots.Location.Y + GroupBoxSpots.Height) 'raw spots

            minimumHeight -= GroupBoxTelnet.Height
            GroupBoxTelnet.Visible = False 'hide the groupbox
            GroupBoxSpots.PerformLayout()
            DataGridViewSpots.PerformLayout()
        End If

        If gbRawHidden Then 'Raw Spot Controls
            ' A 10-pixel gap between the spots group and pbDonate.
            Dim buffer As Integer = 10
            'increase the height of the spots group
            GroupBoxSpots.Height = pbDonate.Top - GroupBoxSpots.Top - buffer

            GroupBoxRaw.Visible = False 'hide the groupbox
            minimumHeight -= GroupBoxRaw.Height

            GroupBoxSpots.PerformLayout()
            DataGridViewSpots.PerformLayout()
        End If

        ' Width stays 650; height is 600 minus each hidden panel, e.g. radio 120 and raw 100
        ' hidden gives 380.
        Me.MinimumSize = New Size(650, minimumHeight)

        ' The grid leaves 73 pixels of the group for the spot controls when shown, 45 otherwise.
        If spotsControlsVisible Then
            DataGridViewSpots.Height = GroupBoxSpots.Height - 73
        Else
            DataGridViewSpots.Height = GroupBoxSpots.Height - 45
        End If

        Me.ResumeLayout()
        Me.PerformLayout()
        GroupBoxSpots.PerformLayout()
        DataGridViewSpots.PerformLayout()

        'reposition the labels to match the CheckBox(cbAutoscroll)
        LblClearSpotsTable.Top = cbAutoscroll.Top
        lblSpotTableCount.Top = cbAutoscroll.Top

    End Sub

End Class
