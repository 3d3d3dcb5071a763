' Paints the app's menus in MenuStripTheme colours and marks toggle items as active while the
' setting they control is on. The owner assigns the item properties. OnRenderMenuItemBackground
' compares the item being drawn against them by reference and reads the matching Map,
' PropagationGlobals or form state. SetSelectedSubMenuItem records the chosen entry and forces a
' repaint so that comparison runs again.
Imports System.Drawing
Imports System.Windows.Forms

Public Class CustomMenuRenderer
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' An item property left as Nothing never matches, so that item is drawn only with the normal,
    ''' hover or pressed colour.
    ''' </summary>
    Public Property OnTopItem As ToolStripMenuItem
    Public Property AutostartItem As ToolStripMenuItem
    Public Property GreylineItem As ToolStripMenuItem
    Public Property MapsMenu As ToolStripMenuItem
    Public Property SelectedSubMenuItem As ToolStripMenuItem
    Public Property ISSMenuItem As ToolStripMenuItem
    Public Property BeamMenuItem As ToolStripMenuItem
    Public Property CQMenuItem As ToolStripMenuItem
    Public Property ITUMenuItem As ToolStripMenuItem
    Public Property PropMenuItem As ToolStripMenuItem
    Public Property AuroraMenuItem As ToolStripMenuItem
    Public Property TimezonesMenuItem As ToolStripMenuItem
    Public Property CitiesMenuItem As ToolStripMenuItem

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        Dim owner = e.ToolStrip.FindForm()
        Dim bounds As New Rectangle(Point.Empty, e.Item.Size)
        Dim backColor As Color = MenuStripTheme.MenuBackColor
        Dim isSelected As Boolean = False
        Dim showAsActive As Boolean = False

        ' The first matching test wins; the always-on-top highlight follows the owning form's
        ' TopMost flag rather than a stored setting.
        If e.Item Is OnTopItem AndAlso OnTopItem IsNot Nothing AndAlso owner IsNot Nothing AndAlso owner.TopMost Then
            showAsActive = True
        ElseIf e.Item Is AutostartItem AndAlso AutostartItem IsNot Nothing AndAlso Map.autostart Then
            showAsActive = True
        ElseIf MapsMenu IsNot Nothing AndAlso MapsMenu.DropDownItems.Contains(e.Item) AndAlso e.Item Is SelectedSubMenuItem Then
            showAsActive = True
        ElseIf e.Item Is GreylineItem AndAlso GreylineItem IsNot Nothing AndAlso Map.greyline Then
            showAsActive = True
        ElseIf e.Item Is ISSMenuItem AndAlso ISSMenuItem IsNot Nothing AndAlso Map.ShowISS Then
            showAsActive = True
        ElseIf e.Item Is BeamMenuItem AndAlso BeamMenuItem IsNot Nothing AndAlso Map.ShowBeam Then
            showAsActive = True
        ElseIf e.Item Is CQMenuItem AndAlso CQMenuItem IsNot Nothing AndAlso Map.ShowCQ Then
            showAsActive = True
        ElseIf e.Item Is ITUMenuItem AndAlso ITUMenuItem IsNot Nothing AndAlso Map.ShowITU Then
            showAsActive = True
        ElseIf e.Item Is PropMenuItem AndAlso PropMenuItem IsNot Nothing AndAlso PropagationGlobals.CurrentSettings.PropEnabled Then
            showAsActive = True
        ElseIf e.Item Is AuroraMenuItem AndAlso AuroraMenuItem IsNot Nothing AndAlso Map.ShowAurora Then
            showAsActive = True
        ElseIf e.Item Is TimezonesMenuItem AndAlso TimezonesMenuItem IsNot Nothing AndAlso Map.ShowTimezones Then
            showAsActive = True
        ElseIf e.Item Is CitiesMenuItem AndAlso CitiesMenuItem IsNot Nothing AndAlso Map.ShowCities Then
            showAsActive = True
        ElseIf SelectedSubMenuItem IsNot Nothing AndAlso e.Item Is SelectedSubMenuItem Then
            showAsActive = True
        End If

        ' Active or pressed outranks hover: an ISS item under the mouse while Map.ShowISS is on
        ' keeps the active colour.
        If showAsActive OrElse e.Item.Pressed Then
            backColor = MenuStripTheme.MenuActiveColor
        ElseIf e.Item.Selected Then
            backColor = MenuStripTheme.MenuHoverColor
        End If

        MenuStripTheme.FillMenuItemBackground(e.Graphics, bounds, backColor, isSelected)
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        ' Fills the whole affected area with the flat menu colour in place of the base renderer's
        ' own background.
        Using brush As New SolidBrush(MenuStripTheme.MenuBackColor)
            e.Graphics.FillRectangle(brush, e.AffectedBounds)
        End Using
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' Sets the colour on the event args before the base call, so the base renderer draws every
        ' item's text in the theme colour.
        e.TextColor = MenuStripTheme.MenuTextColor
        MyBase.OnRenderItemText(e)
    End Sub

    ''' <summary>
    ''' item must not be Nothing. Invalidating both the strip that currently shows the item and its
    ''' owner repaints them, so the old selection loses its highlight and the new one gains it.
    ''' </summary>
    Public Sub SetSelectedSubMenuItem(item As ToolStripMenuItem)
        SelectedSubMenuItem = item
        If item.GetCurrentParent() IsNot Nothing Then
            item.GetCurrentParent().Invalidate()
        End If

        If item.Owner IsNot Nothing Then
            item.Owner.Invalidate()
        End If
    End Sub
End Class
