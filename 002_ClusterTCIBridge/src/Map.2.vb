' This partial Map form reads its display settings from the INI "Map" section, builds the
' map-style menu, produces a brightness and contrast adjusted base map image, and handles wheel
' zoom, drag start and stop, and resize limits. Map_Load restores the settings, calls setMap to
' build mapImage under mapImageLock, wires the ISS events and starts the timers. A map menu click
' changes mapstyle, calls setMap again and repaints through Invalidate. Zoom and resize share
' imageZoomFactor, minZoomFactor, imageLocation and targetWidth/targetHeight, and both call
' UpdateClusterPositions before repainting. setMapWeb repeats the style lookup but hands back the
' image and colours as a tuple instead of changing the form's fields.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Drawing.Text
Imports System.Net.Mail

Partial Public Class Map
    Inherits System.Windows.Forms.Form

    Dim greylineDrawer As GreylineDrawer
    ''' <summary>
    ''' Key into Globals.MapStyles, read from INI at load and replaced by a menu click; setMap
    ''' overwrites it with "map_marble" when no style has this key.
    ''' </summary>
    Public mapstyle As String
    ''' <summary>
    ''' Set by setMap, either from the style's saved config or from the style's defaults.
    ''' </summary>
    Public greylineColor As Color
    Public greatCircleLineColor As Color
    ''' <summary>
    ''' Set by SetHomeIcon; Nothing when no usable home locator is configured.
    ''' </summary>
    Public homeImg As Image
    Private qo100 As Qo100Overlay
    Private ISSImage As Image
    Private ISSImageShadow As Image
    ''' <summary>
    ''' These overlay flags are true only when their INI value is exactly "1".
    ''' </summary>
    Public ShowCQ As Boolean
    Public ShowITU As Boolean
    Public ShowAurora As Boolean
    Public ShowTimezones As Boolean
    Public ShowCities As Boolean
    ''' <summary>
    ''' Recorded on a left press that starts a drag, together with originalImageLocation.
    ''' </summary>
    Private dragStartPoint As Point
    Private originalImageLocation As Point

    Private Sub Map_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Raised first, before any settings are read or applied.
        MapFormIsLoading = True
        MaximizeBox = False
        DarkModeHelper.UseImmersiveDarkMode(Handle, True)
        DoubleBuffered = True

        BackColor = Color.Black

        greylineDrawer = New GreylineDrawer()

        mapstyle = INI_ReadValueFromFile("Map", "Style", "", Form1.inifile)

        ' Temporary; the OnTop INI value read further down decides the final TopMost state.
        Me.TopMost = True

        ' The custom renderer gets a reference to each toggle menu item, and the Invalidate calls
        ' on those items below repaint them once their flags are known.
        customRenderer.OnTopItem = TSMenuItemOnTop
        customRenderer.AutostartItem = TSMenuItemAutostart
        customRenderer.GreylineItem = TSMenuItemGreyline
        customRenderer.ISSMenuItem = TSMenuISS
        customRenderer.BeamMenuItem = TSMenuBeam
        customRenderer.CQMenuItem = TSMenuCQ
        customRenderer.ITUMenuItem = TSMenuITU
        customRenderer.PropMenuItem = TSMenuProp
        customRenderer.AuroraMenuItem = TSMenuAurora
        customRenderer.TimezonesMenuItem = TSMenuTimezones
        customRenderer.CitiesMenuItem = TSMenuCities
        ' With propagation disabled globally, its menu item is hidden here and pnlProp is hidden
        ' below.
        If Form1.PropagationDisabled Then
            customRenderer.PropMenuItem.Visible = False
        End If
        MenuStripTheme.ApplyMenuStripBaseStyle(MenuStrip1)
        MenuStrip1.Renderer = customRenderer
        MenuStrip1.Visible = True
        qo100 = New Qo100Overlay("Map")
        ' The QO-100 overlay menu gets a callback that repaints this form when its options change.
        TSMenuOverlays.DropDownItems.Add(qo100.CreateMenu(Sub() Me.Invalidate()))
        Me.Text = "Spot-Map - " & Application.ProductName

        Form1.RestorePosition(Me, Application.ProductName)

        Dim newWidth = Me.ClientSize.Width
        Dim newHeight As Integer = originalImageSize.Height * (newWidth / originalImageSize.Width)
        Dim imageLocation As New Point(0, 0)

        ' Builds mapImage for the stored style and writes Style back to INI, so a missing or
        ' unknown style is saved as the fallback key.
        setMap(True)

        ' Each toggle is stored as "1" for on; any other value, including a missing key, means
        ' off.
        Dim greylinestyle = INI_ReadValueFromFile("Map", "Greyline", "", Form1.inifile)
        If greylinestyle = "1" Then
            greyline = True
        Else
            greyline = False
        End If
        TSMenuItemGreyline.Invalidate()

        If Form1.PropagationDisabled = False Then
            Dim propstyle = INI_ReadValueFromFile("Map", "Propagation", "", Form1.inifile)
            If propstyle = "1" Then
                CurrentSettings.PropEnabled = True
                pnlProp.Visible = True
            Else
                CurrentSettings.PropEnabled = False
                pnlProp.Visible = False
            End If
            TSMenuProp.Invalidate()
        Else
            pnlProp.Visible = False
        End If

        ' This overrides the TopMost = True set at the start of the load.
        Dim onTop = INI_ReadValueFromFile("Map", "OnTop", "", Form1.inifile)
        If onTop = "1" Then
            Me.TopMost = True
            Me.BringToFront()
        Else
            Me.TopMost = False
        End If
        TSMenuItemOnTop.Invalidate()

        Dim autostart1 = INI_ReadValueFromFile("Map", "Autostart", "", Form1.inifile)
        If autostart1 = "1" Then
            autostart = True
        Else
            autostart = False
        End If
        TSMenuItemAutostart.Invalidate()

        SetHomeIcon()
        ISSImage = My.Resources.ISS40
        ISSImageShadow = My.Resources.ISS40_shadow
        ' Each of the three ISS options falls back to the general ISS key when its own key is
        ' empty. Example: ISS="1", ISSCourse="0", the rest empty gives location on, course off,
        ' visibility on, so _showISS is true.
        Dim showissIni As Boolean = INI_ReadValueFromFile("Map", "ISS", "", Form1.inifile) = "1"
        Dim showLocationIni = INI_ReadValueFromFile("Map", "ISSLocation", "", Form1.inifile)
        Dim showCourseIni = INI_ReadValueFromFile("Map", "ISSCourse", "", Form1.inifile)
        Dim showVisibilityIni = INI_ReadValueFromFile("Map", "ISSVisibility", "", Form1.inifile)
        _showISSLocation = If(showLocationIni = "", showissIni, showLocationIni = "1")
        _showISSCourse = If(showCourseIni = "", showissIni, showCourseIni = "1")
        _showISSVisibility = If(showVisibilityIni = "", showissIni, showVisibilityIni = "1")
        _showISS = _showISSLocation OrElse _showISSCourse OrElse _showISSVisibility
        TSMenuISS.Invalidate()
        ' The handlers are attached before GetISSPosition so the first update it triggers reaches
        ' this form.
        AddHandler Form1.ISSManager.ISSDataReceived, AddressOf OnISSDataReceived
        AddHandler Form1.ISSManager.ISSPositionUpdated, AddressOf OnISSPositionUpdated
        Form1.ISSManager.GetISSPosition()
        UpdateISSMenuText()
        ShowBeam = INI_ReadValueFromFile("Map", "Beam", "", Form1.inifile) = "1"
        ShowCQ = INI_ReadValueFromFile("Map", "CQzones", "", Form1.inifile) = "1"
        ShowITU = INI_ReadValueFromFile("Map", "ITUzones", "", Form1.inifile) = "1"
        ShowAurora = INI_ReadValueFromFile("Map", "Aurora", "", Form1.inifile) = "1"
        ShowTimezones = INI_ReadValueFromFile("Map", "Timezones", "", Form1.inifile) = "1"
        ShowCities = INI_ReadValueFromFile("Map", "Cities", "", Form1.inifile) = "1"
        ' Runs after the overlay flags are read.
        LoadStaticOverlayImages()
        Me.Invalidate()
        EnsureAuroraOverlayLoaded()
        ' Starts the refresh timer only when it is not already running.
        If TimerRefresh.Enabled = False Then
            TimerRefresh.Start()
        End If

        ' UpdateClock runs once per second.
        clockTimer.Interval = 1000
        AddHandler clockTimer.Tick, AddressOf UpdateClock
        clockTimer.Start()

        ' The comparison is case-insensitive because the user name is lowered first.
        If LCase(Form1.telnetUser) = "n0call" Then
            numAzimuth.Visible = True
        Else
            numAzimuth.Visible = False
        End If

        ' The menu must exist before HighlightMapMenuNew, which searches its items by Tag.
        CreateMapMenu() ' Dynamically create maps for menu

        HighlightMapMenuNew(mapstyle)
        pnlProp.BackColor = Color.FromArgb(40, 40, 50)
        ' Default mode; the PropMode INI value below replaces it when it is CW or DIGI.
        rbPropModePhone.Checked = True

        ' initialize tooltips
        ToolTip1.SetToolTip(numAlphaPhone, "Transparency 255=full/no transparency")
        ToolTip1.SetToolTip(numAlphaCW, "Transparency 255=full/no transparency")
        ToolTip1.SetToolTip(numAlphaDigi, "Transparency 255=full/no transparency")

        ' --- Initialize Color and Alpha settings for propagation layer
        Dim phoneColorIni = INI_ReadValueFromFile("Map", "PropPhoneColor", "", Form1.inifile)
        Dim cwColorIni = INI_ReadValueFromFile("Map", "PropCWColor", "", Form1.inifile)
        Dim digiColorIni = INI_ReadValueFromFile("Map", "PropDigiColor", "", Form1.inifile)

        ' Each colour is stored as one ARGB integer, so Color.FromArgb(Int32) takes alpha from its
        ' high byte.
        If Not String.IsNullOrEmpty(phoneColorIni) Then
            CurrentSettings.PhoneColor = Color.FromArgb(CInt(phoneColorIni))
        Else
            CurrentSettings.PhoneColor = Color.Orange
        End If

        If Not String.IsNullOrEmpty(cwColorIni) Then
            CurrentSettings.CWColor = Color.FromArgb(CInt(cwColorIni))
        Else
            CurrentSettings.CWColor = Color.DeepSkyBlue
        End If

        If Not String.IsNullOrEmpty(digiColorIni) Then
            CurrentSettings.DigiColor = Color.FromArgb(CInt(digiColorIni))
        Else
            CurrentSettings.DigiColor = Color.DarkOrchid
        End If

        ' Initialize Alpha settings for propagation layer
        Dim phoneAlphaIni = INI_ReadValueFromFile("Map", "PropPhoneAlpha", "", Form1.inifile)
        Dim cwAlphaIni = INI_ReadValueFromFile("Map", "PropCWAlpha", "", Form1.inifile)
        Dim digiAlphaIni = INI_ReadValueFromFile("Map", "PropDigiAlpha", "", Form1.inifile)

        ' Stored alphas are clamped to 0..255, so "300" gives 255 and "-5" gives 0; an empty or
        ' non-numeric value gives 120.
        If Not String.IsNullOrEmpty(phoneAlphaIni) AndAlso IsNumeric(phoneAlphaIni) Then
            CurrentSettings.PhoneAlpha = Math.Max(0, Math.Min(255, CInt(phoneAlphaIni)))
        Else
            CurrentSettings.PhoneAlpha = 120
        End If

        If Not String.IsNullOrEmpty(cwAlphaIni) AndAlso IsNumeric(cwAlphaIni) Then
            CurrentSettings.CWAlpha = Math.Max(0, Math.Min(255, CInt(cwAlphaIni)))
        Else
            CurrentSettings.CWAlpha = 120
        End If

        If Not String.IsNullOrEmpty(digiAlphaIni) AndAlso IsNumeric(digiAlphaIni) Then
            CurrentSettings.DigiAlpha = Math.Max(0, Math.Min(255, CInt(digiAlphaIni)))
        Else
            CurrentSettings.DigiAlpha = 120
        End If

        ' The controls take the already clamped values, which keeps them inside 0..255.
        numAlphaPhone.Value = CurrentSettings.PhoneAlpha
        numAlphaCW.Value = CurrentSettings.CWAlpha
        numAlphaDigi.Value = CurrentSettings.DigiAlpha
        lblPhoneColor.BackColor = CurrentSettings.PhoneColor
        lblCWColor.BackColor = CurrentSettings.CWColor
        lblDigiColor.BackColor = CurrentSettings.DigiColor

        Dim propOPmodeIni = INI_ReadValueFromFile("Map", "PropMode", "", Form1.inifile)
        Dim propbandIni = INI_ReadValueFromFile("Map", "PropBand", "", Form1.inifile)
        Dim propMBIni = INI_ReadValueFromFile("Map", "PropMinutesBack", "", Form1.inifile)
        Dim propWidthIni = INI_ReadValueFromFile("Map", "PropWidth", "", Form1.inifile)

        Dim propFollowRadioIni = INI_ReadValueFromFile("Map", "PropFollowRadio", "", Form1.inifile)
        cbFollowRadio.Checked = (propFollowRadioIni = "1")

        ' Defaults when unset: PHONE mode, "20 M" band, 20 minutes back.
        If String.IsNullOrEmpty(propOPmodeIni) Then
            propOPmodeIni = "PHONE"
        End If
        If String.IsNullOrEmpty(propbandIni) Then
            propbandIni = "20 M"
        End If

        If String.IsNullOrEmpty(propMBIni) Then
            propMBIni = "20"
        End If
        CurrentSettings.PropMinutesBack = CInt(propMBIni)
        numPropMinutesBack.Value = CInt(propMBIni)
        cbPropBand.Text = propbandIni
        ' Any other mode string keeps the Phone choice made earlier.
        Select Case propOPmodeIni
            Case "PHONE"
                rbPropModePhone.Checked = True
            Case "CW"
                rbPropModeCW.Checked = True
            Case "DIGI"
                rbPropModeDigi.Checked = True
        End Select

        ' An empty width defaults to 100, and the string is converted implicitly when assigned to
        ' the numeric control.
        If String.IsNullOrEmpty(propWidthIni) Then
            propWidthIni = 100
        End If
        numPropWidth.Value = propWidthIni

    End Sub

    ''' <summary>
    ''' Rebuilds the Maps dropdown from Globals.MapStyles. Clearing first stops repeated calls from
    ''' adding duplicates, and each item's Tag holds the style key that the click handler and
    ''' HighlightMapMenuNew compare against.
    ''' </summary>
    Public Sub CreateMapMenu()
        TSMenuMaps.DropDownItems.Clear()

        For Each styleDef In Globals.MapStyles
            Dim menuItem = New ToolStripMenuItem(styleDef.DisplayName)
            menuItem.Tag = styleDef.Key ' Use Key (or any other property) for the tag
            AddHandler menuItem.Click, AddressOf MapMenuItem_Click
            TSMenuMaps.DropDownItems.Add(menuItem)
        Next
    End Sub
    ''' <summary>
    ''' Takes the style key from the clicked item's Tag, marks that item as selected, rebuilds and
    ''' stores the map through setMap(True), then repaints.
    ''' </summary>
    Private Sub MapMenuItem_Click(sender As Object, e As EventArgs)
        Dim menuItem = DirectCast(sender, ToolStripMenuItem)
        mapstyle = CStr(menuItem.Tag)

        ' Highlight and update map logic here
        DirectCast(MenuStrip1.Renderer, CustomMenuRenderer).SetSelectedSubMenuItem(menuItem)
        HighlightMapMenuNew(mapstyle)
        setMap(True)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Finds the first dropdown item whose Tag equals the key and passes it to the renderer as the
    ''' selected item; when nothing matches, the renderer's selection stays unchanged.
    ''' </summary>
    Public Sub HighlightMapMenuNew(_mapname As String)
        ' Assuming TSMenuMaps is the parent menu for the map styles
        Dim selectedItem As ToolStripMenuItem = Nothing

        ' Loop through each submenu item to find the selected one
        For Each subMenuItem As ToolStripMenuItem In TSMenuMaps.DropDownItems
            If CStr(subMenuItem.Tag) = _mapname Then
                selectedItem = subMenuItem
                Exit For
            End If
        Next

        ' Apply the same styling as the parent menu item when a submenu item is hovered
        If selectedItem IsNot Nothing Then
            ' Call the function to set the hover/selected style for submenu items
            DirectCast(MenuStrip1.Renderer, CustomMenuRenderer).SetSelectedSubMenuItem(selectedItem)
        End If
    End Sub
    ''' <summary>
    ''' ISS events can arrive off the UI thread, so the repaint is marshalled with Invoke, which
    ''' waits for the UI thread to run it.
    ''' </summary>
    Private Sub OnISSPositionUpdated()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(Sub() Me.Invalidate()))
            Exit Sub
        End If
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Marshalled the same way, because UpdateISSMenuText touches menu controls.
    ''' </summary>
    Private Sub OnISSDataReceived()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf UpdateISSMenuText))
            Exit Sub
        End If
        UpdateISSMenuText()
    End Sub
    ''' <summary>
    ''' "All" is checked only when location, course and visibility are all on; a repaint follows so
    ''' the map matches the menu.
    ''' </summary>
    Private Sub UpdateISSMenuText()
        TSMenuISS.Text = "ISS"
        TSMenuISSAll.Checked = ShowISSLocation AndAlso ShowISSCourse AndAlso ShowISSVisibility
        TSMenuISSLocation.Checked = ShowISSLocation
        TSMenuISSCourse.Checked = ShowISSCourse
        TSMenuISSVisibility.Checked = ShowISSVisibility
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' The home icon is set only when the locator is non-empty and neither coordinate equals 999;
    ''' otherwise homeImg is cleared.
    ''' </summary>
    Public Sub SetHomeIcon()
        If Form1.homelocator <> "" And Form1.homelocatorLat <> 999 And Form1.homelocatorLon <> 999 Then
            homeImg = My.Resources.home12
        Else
            homeImg = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Uses the same style lookup as setMap but keeps the results in locals, which shadow the
    ''' form's colour fields, and returns them. Optional brightness and contrast are on the already
    ''' divided scale, where 1.0 leaves the image unchanged, and they replace the config values. The
    ''' returned bitmap is new, and the caller owns it.
    ''' </summary>
    Public Function setMapWeb(styleKey As String, Optional webBrightness As Single? = Nothing, Optional webContrast As Single? = Nothing) As (Bitmap, Color, Color)

        ' Find the map style by Key
        Dim selectedStyle = Globals.MapStyles.FirstOrDefault(
        Function(s) s.Key = styleKey
    )

        ' Fallback if style not found
        If selectedStyle Is Nothing Then
            ' First throws if no style has the key "map_marble".
            selectedStyle = Globals.MapStyles.First(Function(s) s.Key = "map_marble")
            styleKey = selectedStyle.Key
        End If

        ' Get brightness/contrast from config (0..100) or fallback to the style's defaults
        Dim style As MapStyleConfig = Nothing
        Dim brightness As Single
        Dim contrast As Single
        Dim greylineColor As Color
        Dim greatCircleLineColor As Color
        ' A saved config supplies brightness, contrast and greyline colour as 0..100 values; the
        ' great-circle colour always comes from the style's default. Example: Brightness 100 and
        ' Contrast 100 become 1.0 and 1.0.
        If Globals.MapStyleConfigs.TryGetValue(styleKey, style) Then
            brightness = style.Brightness / 100.0F
            contrast = style.Contrast / 100.0F
            greylineColor = style.GreylineColorARGB
            greatCircleLineColor = selectedStyle.DefaultCircleColor
        Else
            brightness = selectedStyle.DefaultBrightness / 100.0F
            contrast = selectedStyle.DefaultContrast / 100.0F
            greylineColor = Color.FromArgb(selectedStyle.DefaultGreylineAlpha, selectedStyle.DefaultGreylineColor)
            greatCircleLineColor = selectedStyle.DefaultCircleColor
        End If
        ' Apply the image adjustments; a web request's own values take the place of these
        If webBrightness.HasValue Then brightness = webBrightness.Value
        If webContrast.HasValue Then contrast = webContrast.Value
        ' AdjustImage always returns a Bitmap, so this cast succeeds.
        Dim adjustedMapImage = CType(AdjustImage(selectedStyle.DefaultImage, brightness, contrast), Bitmap)
        Return (adjustedMapImage, greylineColor, greatCircleLineColor)
    End Function
    ''' <summary>
    ''' Same lookup and fallback as setMapWeb, but the results go into the form's fields and
    ''' mapImage; _store decides whether the chosen key is written to INI.
    ''' </summary>
    Public Sub setMap(_store As Boolean)
        ' Find the map style by Key
        Dim selectedStyle = Globals.MapStyles.FirstOrDefault(
        Function(s) s.Key = mapstyle
    )

        ' Fallback if style not found
        If selectedStyle Is Nothing Then
            selectedStyle = Globals.MapStyles.First(Function(s) s.Key = "map_marble")
            mapstyle = selectedStyle.Key
        End If

        ' Get brightness/contrast from config (0..100) or fallback to the style's defaults
        Dim style As MapStyleConfig = Nothing
        Dim brightness As Single
        Dim contrast As Single
        If Globals.MapStyleConfigs.TryGetValue(mapstyle, style) Then
            brightness = style.Brightness / 100.0F
            contrast = style.Contrast / 100.0F
            greylineColor = style.GreylineColorARGB
            greatCircleLineColor = selectedStyle.DefaultCircleColor
        Else
            brightness = selectedStyle.DefaultBrightness / 100.0F
            contrast = selectedStyle.DefaultContrast / 100.0F
            greylineColor = Color.FromArgb(selectedStyle.DefaultGreylineAlpha, selectedStyle.DefaultGreylineColor)
            greatCircleLineColor = selectedStyle.DefaultCircleColor
        End If
        ' Apply the image adjustments
        SyncLock mapImageLock
            Dim previousMapImage = mapImage
            mapImage = AdjustImage(selectedStyle.DefaultImage, brightness, contrast)
            ' AdjustImage always creates a new bitmap, so any earlier image is disposed once it
            ' has been replaced.
            If previousMapImage IsNot Nothing AndAlso previousMapImage IsNot mapImage Then
                previousMapImage.Dispose()
            End If
        End SyncLock
        ' Save to INI if needed
        If _store Then
            INI_WriteValueToFile("Map", "Style", mapstyle, Form1.Current.inifile)
        End If
    End Sub
    ''' <summary>
    ''' Draws img into a new bitmap of the same size through a colour matrix, leaving the source
    ''' unchanged. The matrix scales each colour channel by contrast, and row 4 adds the offset (1 -
    ''' contrast) / 2 + (brightness - 1), so with brightness 1 mid-grey stays put. Example: contrast
    ''' 1.2 and brightness 1 give an offset of -0.1, so 0.5 stays 0.5 and 0.25 becomes 0.2.
    ''' </summary>
    Public Function AdjustImage(img As Image, brightness As Single, contrast As Single) As Image
        ' Create a blank bitmap with the same dimensions as the input image.
        Dim bmp As New Bitmap(img.Width, img.Height)

        ' Create a Graphics object from the bitmap.
        Using g As Graphics = Graphics.FromImage(bmp)
            ' Create a ColorMatrix to manipulate the image's pixel values.
            Dim cm As New ColorMatrix()

            ' Set the contrast and brightness adjustments.
            cm.Matrix00 = contrast  ' Red channel contrast
            cm.Matrix11 = contrast  ' Green channel contrast
            cm.Matrix22 = contrast  ' Blue channel contrast
            ' Alpha passes through unchanged, and Matrix44 keeps the translation row active.
            cm.Matrix33 = 1      ' Preserve the alpha channel.
            cm.Matrix44 = 1
            cm.Matrix40 = (1 - contrast) / 2 + (brightness - 1)
            cm.Matrix41 = (1 - contrast) / 2 + (brightness - 1)
            cm.Matrix42 = (1 - contrast) / 2 + (brightness - 1)

            ' Create ImageAttributes to hold the ColorMatrix.
            Using ia As New ImageAttributes()
                ia.SetColorMatrix(cm)

                ' Draw the image onto the new bitmap using the ImageAttributes.
                g.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
            End Using
        End Using

        ' Return the adjusted image as an Image object.
        Return bmp
    End Function
    ''' <summary>
    ''' Each wheel event moves the zoom by 0.1 whatever the size of Delta. Zooming in has no upper
    ''' limit, and zooming out stops at minZoomFactor. Example: with a minimum of 0.5 and a zoom of
    ''' 0.55, stepping down would give 0.45, so the zoom snaps to 0.5.
    ''' </summary>
    Private Sub Form_MouseWheel(sender As Object, e As Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        'Zoom
        Dim zoomStep As Double = 0.1

        ' Calculate the new zoom factor based on the scroll direction
        Dim oldZoomFactor = imageZoomFactor ' Current zoom factor
        Dim newZoomFactor As Double

        If e.Delta > 0 Then
            newZoomFactor = imageZoomFactor + zoomStep
            isZooming = True
            lblResetzoom.Visible = True
        Else
            If imageZoomFactor - zoomStep >= minZoomFactor Then
                newZoomFactor = imageZoomFactor - zoomStep
                isZooming = True
            Else
                newZoomFactor = minZoomFactor
            End If
        End If
        ' Reaching the minimum resets the view: the image returns to the origin, fills the client
        ' area and the reset-zoom label hides.
        If newZoomFactor = minZoomFactor Then
            isZooming = False
            lblResetzoom.Visible = False
            imageZoomFactor = minZoomFactor ' Prevent zooming out beyond the initial zoom level
            imageLocation = New Point(0, 0)
            targetWidth = Me.ClientSize.Width
            targetHeight = Me.ClientSize.Height

            Me.Invalidate()
            Exit Sub
        End If

        ' Set the new zoom factor and update the image dimensions
        imageZoomFactor = newZoomFactor
        targetWidth = originalImageSize.Width * imageZoomFactor
        targetHeight = originalImageSize.Height * imageZoomFactor

        ' Calculate the relative position of the mouse pointer within the image
        Dim relativeX = (e.X - imageLocation.X) / (originalImageSize.Width * oldZoomFactor)
        Dim relativeY = (e.Y - imageLocation.Y) / (originalImageSize.Height * oldZoomFactor)

        ' Calculate the new image location to center the zoom on the mouse pointer
        imageLocation.X = e.X - CInt(relativeX * targetWidth)
        imageLocation.Y = e.Y - CInt(relativeY * targetHeight)

        'Update cluster positions based on the zoom factor
        UpdateClusterPositions(False)
        'Invalidate the form to trigger a repaint
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' A drag starts only when zoomed in past the minimum and no drag is already active; the press
    ''' point and the current image location are saved at that moment.
    ''' </summary>
    Private Sub Map_MouseDown(sender As Object, e As Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Button = MouseButtons.Left Then
            ' Check if zoomed in
            If imageZoomFactor > minZoomFactor AndAlso Not isDragging Then
                isDragging = True
                dragStartPoint = e.Location
                originalImageLocation = imageLocation
                Cursor = Cursors.Hand  ' Change cursor to hand to indicate dragging
            End If
        End If
    End Sub
    ''' <summary>
    ''' Any left-button release ends dragging and restores the cursor, whether or not a drag had
    ''' started.
    ''' </summary>
    Private Sub Map_MouseUp(sender As Object, e As Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If e.Button = MouseButtons.Left Then
            isDragging = False
            Cursor = Cursors.Default  ' Restore default cursor
        End If
    End Sub
    ''' <summary>
    ''' Keeps the client area no larger than the original image and at a 2:1 width-to-height ratio,
    ''' and resets zoom to fit. Maximizing is undone when the screen's working area is larger than
    ''' the image in either dimension. Setting ClientSize in here raises Resize again, and that
    ''' inner call finds the size already constrained.
    ''' </summary>
    Private Sub Map_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Dim imageWidth As Integer
        Dim imageHeight As Integer
        Dim newHeight As Integer

        ' Check if the window is maximized
        If Me.WindowState = FormWindowState.Maximized Then
            imageWidth = originalImageSize.Width
            imageHeight = originalImageSize.Height
            ' Check if the window can be maximized
            If Screen.PrimaryScreen.WorkingArea.Width > imageWidth OrElse Screen.PrimaryScreen.WorkingArea.Height > imageHeight Then
                Me.WindowState = FormWindowState.Normal
                Me.ClientSize = New Size(Math.Min(imageWidth, Me.ClientSize.Width), Math.Min(imageHeight, Me.ClientSize.Height))
            End If
        End If


        ' Prevent resizing beyond the original image size
        imageWidth = originalImageSize.Width
        imageHeight = originalImageSize.Height

        If Me.ClientSize.Width > imageWidth OrElse Me.ClientSize.Height > imageHeight Then
            Me.ClientSize = New Size(Math.Min(Me.ClientSize.Width, imageWidth), Math.Min(Me.ClientSize.Height, imageHeight))
        End If

        ' Maintain a 2:1 aspect ratio
        newHeight = Me.ClientSize.Width \ 2
        If Me.ClientSize.Height <> newHeight Then
            Me.ClientSize = New Size(Me.ClientSize.Width, newHeight)
        End If

        ' Recalculate image dimensions and update the image location
        If mapImage IsNot Nothing Then
            targetWidth = Me.ClientSize.Width
            targetHeight = newHeight

            ' targetWidth equals the client width, so newX works out to 0 and the image starts at
            ' the left edge.
            Dim newX As Integer = (Me.ClientSize.Width - targetWidth) \ 2
            Dim newY As Integer = 0
            imageLocation = New Point(newX, newY)

            ' Update the zoom factor and minimum zoom factor
            imageZoomFactor = targetWidth / originalImageSize.Width
            minZoomFactor = imageZoomFactor

            ' Update cluster positions
            UpdateClusterPositions(False)

            ' Redraw the form
            Me.Invalidate()
        End If
    End Sub

End Class
