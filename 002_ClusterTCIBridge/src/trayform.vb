''' <summary>
''' The tray icon's right-click menu. Form1.tray_MouseClick shows this 1×1 window; it pops up
''' Form1's tray items (Setup, On Top, Exit, About) at the cursor and hides again when the menu
''' closes. Setup, On Top and Exit act like the main menu's items; About has its own handler in
''' Form1.
''' </summary>
Public Class trayform
    Inherits Form

    Private WithEvents trayMenu As New ContextMenuStrip With {.BackColor = Color.DimGray}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        trayMenu.Items.AddRange({Form1.ToolStripMenuItemSetup, Form1.ToolStripMenuItemOnTop, Form1.ToolStripMenuItemExit, Form1.ToolStripMenuItemAbout})
        AddHandler Form1.ToolStripMenuItemSetup.Click, Sub() Form1.TSMenuItemSetup.PerformClick()
        AddHandler Form1.ToolStripMenuItemOnTop.Click, Sub() Form1.TSMenuItemOnTop.PerformClick()
        AddHandler Form1.ToolStripMenuItemExit.Click, Sub() Form1.TSMenuItemExit.PerformClick()
    End Sub

    Private Sub trayform_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Location = Cursor.Position
        trayMenu.Show(Cursor.Position)
    End Sub

    Private Sub trayMenu_Closed(sender As Object, e As ToolStripDropDownClosedEventArgs) Handles trayMenu.Closed
        Hide()
    End Sub
End Class
