' Handles the settings form's location picker, alarm and notification panels, log-import file
' choices, Hamlib rig and port lists, and default spot text colour. Address lookup, the latitude
' and longitude numerics, the locator text box and clicks on the GMap picker all feed each other:
' each path sets the numerics, and their ValueChanged handlers re-run a shared refresh that moves
' pickMarker, rewrites tbLocator and redraws the locator box on the single overlay. InitMapPicker
' must run before the map paths are used, and the refresh returns early until InitMapPicker sets
' isMapReady. Panels are enabled or covered through ToggleOverlay. Choosing a different log file
' records that source in NeedLogCacheClean.
Imports System.IO

Partial Class settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Zeroes both coordinates before the lookup. If the lookup yields 0 for either value, the form
    ''' stays at 0,0, and the only map change is what the ValueChanged refreshes do.
    ''' </summary>
    Private Sub Button11_Click(sender As Object, e As EventArgs)
        Dim Latlon = GeoHelper.GetLatLon(tbAddress.Text)
        ' Reset Coordinates
        nupWebLat.Value = 0
        nupWebLon.Value = 0
        ' A result on the equator or the prime meridian counts as not found, because a zero in
        ' either value fails this test.
        If Latlon.Lat <> 0 AndAlso Latlon.Lon <> 0 Then
            nupWebLat.Value = Latlon.Lat
            nupWebLon.Value = Latlon.Lon
        End If
    End Sub

    ''' <summary>
    ''' Geocodes the address text, then fills the coordinates, locator, marker and map view in that
    ''' order, and finally draws the locator box.
    ''' </summary>
    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        Dim Latlon = GeoHelper.GetLatLon(tbAddress.Text)
        ' Reset Locator
        tbLocator.Text = ""
        If Latlon.Lat <> 0 AndAlso Latlon.Lon <> 0 Then
            ' Rounding to 6 decimals turns 47.37688663 into 47.376887. NumericUpDown takes a
            ' Decimal, and a value outside its Minimum or Maximum throws.
            Dim lat = Math.Round(Latlon.Lat, 6)
            Dim lon = Math.Round(Latlon.Lon, 6)

            ' Set coordinates in UI
            nupWebLat.Value = lat
            ' Each Value assignment that changes the value raises ValueChanged, which runs
            ' RefreshMapPickerFromNumericInputs and rewrites tbLocator. The locator is therefore
            ' written after both assignments, so the computed string is the one that stays.
            nupWebLon.Value = lon

            ' Compute Maidenhead locator (8 characters)
            Dim computedLocator = helper.LatLonToLocator(lat, lon)
            tbLocator.Text = computedLocator

            ' Move the marker in the map picker
            Dim targetPoint As New GMap.NET.PointLatLng(lat, lon)
            ' The marker is created on demand and added to the shared overlay. Otherwise it is
            ' only moved, so one picker marker is kept.
            If pickMarker Is Nothing Then
                pickMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(targetPoint, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small)
                overlay.Markers.Add(pickMarker)
            Else
                pickMarker.Position = targetPoint
            End If
            pickerMap.Position = targetPoint
            ' Zoom 14 lasts only until the DrawLocatorRectangle call below, which with drawonly
            ' False recentres on the box middle and sets zoom 8 or 12 by locator length.
            pickerMap.Zoom = 14

            ' Draw the locator rectangle on the picker map
            DrawLocatorRectangle(computedLocator, False)
        End If
    End Sub

    ''' <summary>
    ''' Builds the picker map once, and isMapReady stops later calls from adding a second control
    ''' and overlay. Until this has run, pickerMap and overlay are unset, and the map handlers and
    ''' refresh depend on them.
    ''' </summary>
    Private Sub InitMapPicker()
        If isMapReady = False Then

            '--------------------------------------------------------
            'GMAP
            '--------------------------------------------------------
            ' Maps
            GMap.NET.GMaps.Instance.Mode = GMap.NET.AccessMode.ServerAndCache
            GMap.NET.GMaps.Instance.BoostCacheEngine = True
            ' Tiles are cached in a GeoMapCache folder beside the executable, which is created on
            ' first use.
            Dim pathLocation As String = Path.Combine(Application.StartupPath, "GeoMapCache")
            If Not Directory.Exists(pathLocation) Then
                Directory.CreateDirectory(pathLocation)
            End If
            Dim cache = New GMap.NET.CacheProviders.SQLitePureImageCache()
            cache.CacheLocation = pathLocation
            ' These cache settings go on the GMaps.Instance singleton, so they apply to every GMap
            ' control in the process, not only this picker.
            GMap.NET.GMaps.Instance.PrimaryCache = cache


            ' --- Step 1: Create the map control ---
            pickerMap = New GMap.NET.WindowsForms.GMapControl()
            pickerMap.Dock = DockStyle.Fill
            pickerMap.MinZoom = 1
            pickerMap.MaxZoom = 19
            pickerMap.Zoom = 12
            ' The map is panned with the left button, the same button a click uses to pick a
            ' point. The mouse handlers below tell the two apart by distance moved.
            pickerMap.DragButton = System.Windows.Forms.MouseButtons.Left
            pickerMap.CanDragMap = True
            ' The wheel zooms around the mouse position without moving that point to the centre.
            pickerMap.MouseWheelZoomType = GMap.NET.MouseWheelZoomType.MousePositionWithoutCenter
            pickerMap.ShowCenter = False
            GMap.NET.GMaps.Instance.Mode = GMap.NET.AccessMode.ServerAndCache
            pickerMap.MapProvider = GMap.NET.MapProviders.GMapProviders.ArcGIS_World_Topo_Map

            ' --- Step 2: Get coordinates from UI (nupWebLat/nupWebLon) ---
            Dim lat As Double = CDbl(nupWebLat.Value)
            Dim lon As Double = CDbl(nupWebLon.Value)
            ' Starts from whatever the numerics hold, which is 0,0 if nothing was loaded into
            ' them.
            Dim center As New GMap.NET.PointLatLng(lat, lon)

            ' Center the map on current coords
            pickerMap.Position = center

            ' --- Step 3: Draw a red marker ---
            overlay = New GMap.NET.WindowsForms.GMapOverlay("picker")
            ' The overlay and marker must exist before DrawLocatorRectangle runs, because it
            ' clears and fills overlay collections. With a Nothing overlay, that call only logs
            ' the exception.
            pickMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(center, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small)
            overlay.Markers.Add(pickMarker)
            pickerMap.Overlays.Add(overlay)

            ' Draw locator rectangle if a valid locator is present.
            ' If no locator is available, keep the world view.
            Dim initialLocator As String = tbLocator.Text.Trim()
            ' With drawonly False, a locator of 4 or more characters recentres the map on its box
            ' and sets zoom 8 or 12, while shorter text draws nothing. The zoom 2 override below
            ' then wins when the locator is empty or both coordinates are zero.
            DrawLocatorRectangle(initialLocator, False)
            ' Set zoom level to 2 if no locator or no coordinates are present
            If (initialLocator = "") Or (lat = 0 And lon = 0) Then
                pickerMap.Zoom = 2
            End If

            ' --- Step 4: Wire up user interaction ---
            '     Drag: start/move tracking (no click)
            '     Click: pick coords (no drag)
            AddHandler pickerMap.MouseDown, AddressOf PickerMap_MouseDown
            AddHandler pickerMap.MouseMove, AddressOf PickerMap_MouseMove
            AddHandler pickerMap.MouseUp, AddressOf PickerMap_MouseUp
            ' The handlers are attached only after the initial draw and zoom, so those setup
            ' changes raise no OnMapZoomChanged redraw.
            AddHandler pickerMap.OnMapZoomChanged, AddressOf PickerMap_OnMapZoomChanged

            ' --- Step 5: Add map to the panel ---
            panelMapHost.Controls.Add(pickerMap)
            ' Set last, because RefreshMapPickerFromNumericInputs checks this flag and does
            ' nothing until the control, overlay and marker exist.
            isMapReady = True

        End If
    End Sub

    ''' <summary>
    ''' Each left press resets the drag flag and records the press point. MouseMove and MouseUp use
    ''' both to tell a click from a drag.
    ''' </summary>
    Private Sub PickerMap_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            isDragging = False
            dragStart = e.Location
        End If
    End Sub

    Private Sub PickerMap_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Moving more than 5 pixels on either axis from the press point makes it a drag. A
            ' move of 5,5 is still a click, while 6,0 is a drag. Once set, the flag stays set
            ' until the next press.
            If Math.Abs(e.X - dragStart.X) > 5 OrElse Math.Abs(e.Y - dragStart.Y) > 5 Then
                isDragging = True
            End If
        End If
    End Sub

    Private Sub PickerMap_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ' A left release with no drag picks that point, while a drag only pans the map.
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso Not isDragging Then
            ' Convert screen coordinates to geographic coordinates
            Dim geoPos = pickerMap.FromLocalToLatLng(e.X, e.Y)

            ' Move marker to the clicked position
            If pickMarker Is Nothing Then
                pickMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(geoPos, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small)
                overlay.Markers.Add(pickMarker)
            Else
                pickMarker.Position = geoPos
            End If

            ' Update UI with clicked coordinates
            Dim lat = Math.Round(geoPos.Lat, 6)
            Dim lon = Math.Round(geoPos.Lng, 6)
            ' These assignments raise ValueChanged, whose refresh already centres the map on the
            ' point and sets tbLocator. The lines after this recompute the locator from the
            ' rounded values.
            nupWebLat.Value = lat
            nupWebLon.Value = lon

            Dim locator = helper.LatLonToLocator(lat, lon)
            ' Below zoom 10 only the first 4 characters are kept, so JN47ab becomes JN47 and the
            ' drawn box suits the coarse view. At zoom 10 and above the full string is used.
            If pickerMap.Zoom < 10 Then
                tbLocator.Text = If(locator.Length >= 4, locator.Substring(0, 4), locator)
            Else
                tbLocator.Text = locator
            End If
            ' drawonly True keeps the current centre and zoom after a click.
            DrawLocatorRectangle(tbLocator.Text, True)
        End If
    End Sub

    ''' <summary>
    ''' Shared path for every numeric coordinate change: it moves the marker and centres the map on
    ''' the exact point. It then recomputes tbLocator, with the same 4-character cut below zoom 10,
    ''' unless updateLocator is False. In that case the existing text is only redrawn.
    ''' </summary>
    Private Sub RefreshMapPickerFromNumericInputs(Optional updateLocator As Boolean = True)
        If Not isMapReady Then Exit Sub
        ' Covers calls made before InitMapPicker, including ValueChanged raised while settings are
        ' loaded into the numerics.
        If pickerMap Is Nothing OrElse overlay Is Nothing Then Exit Sub

        Dim lat As Double = CDbl(nupWebLat.Value)
        Dim lon As Double = CDbl(nupWebLon.Value)
        Dim targetPoint As New GMap.NET.PointLatLng(lat, lon)

        If pickMarker Is Nothing Then
            pickMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(targetPoint, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small)
            overlay.Markers.Add(pickMarker)
        Else
            pickMarker.Position = targetPoint
        End If
        pickerMap.Position = targetPoint

        If updateLocator Then
            Dim computedLocator = helper.LatLonToLocator(lat, lon)
            If pickerMap.Zoom < 10 Then
                tbLocator.Text = If(computedLocator.Length >= 4, computedLocator.Substring(0, 4), computedLocator)
            Else
                tbLocator.Text = computedLocator
            End If
        End If

        ' drawonly True, so this never changes zoom. The map stays centred on the point set above,
        ' not on the box middle.
        DrawLocatorRectangle(tbLocator.Text, True)
    End Sub

    ''' <summary>
    ''' lblLat gets the Decimal value as text. Every change, whether typed, spun or set by code,
    ''' ends in a full refresh. Code that sets both coordinates therefore causes two refreshes, the
    ''' first one with the new latitude and the old longitude.
    ''' </summary>
    Private Sub nupWebLat_ValueChanged(sender As Object, e As EventArgs) Handles nupWebLat.ValueChanged
        lblLat.Text = nupWebLat.Value
        RefreshMapPickerFromNumericInputs(True)
    End Sub

    Private Sub nupWebLon_ValueChanged(sender As Object, e As EventArgs) Handles nupWebLon.ValueChanged
        lblLon.Text = nupWebLon.Value
        RefreshMapPickerFromNumericInputs(True)
    End Sub

    ''' <summary>
    ''' Enter geocodes the address the same way the lookup button does, with zoom 12 instead of 14.
    ''' SuppressKeyPress keeps the Enter key from reaching the text box, and empty text does
    ''' nothing.
    ''' </summary>
    Private Sub tbAddress_KeyDown(sender As Object, e As KeyEventArgs) Handles tbAddress.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True

            If String.IsNullOrEmpty(tbAddress.Text) Then
                Exit Sub
            End If

            Dim Latlon = GeoHelper.GetLatLon(tbAddress.Text)
            ' Reset Locator - must be computed now based on found world location
            tbLocator.Text = ""
            If Latlon.Lat <> 0 AndAlso Latlon.Lon <> 0 Then
                Dim lat = Math.Round(Latlon.Lat, 6)
                Dim lon = Math.Round(Latlon.Lon, 6)

                ' Set coordinates in UI
                nupWebLat.Value = lat
                nupWebLon.Value = lon

                ' Compute Maidenhead locator (8 characters)
                Dim computedLocator = helper.LatLonToLocator(lat, lon)
                tbLocator.Text = computedLocator

                ' Move the marker in the map picker
                Dim targetPoint As New GMap.NET.PointLatLng(lat, lon)
                If pickMarker Is Nothing Then
                    pickMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(targetPoint, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small)
                    overlay.Markers.Add(pickMarker)
                Else
                    pickMarker.Position = targetPoint
                End If
                pickerMap.Position = targetPoint
                ' As with the button, this zoom holds only until DrawLocatorRectangle below sets 8
                ' or 12 and recentres on the box middle.
                pickerMap.Zoom = 12

                ' Draw the locator rectangle on the picker map
                DrawLocatorRectangle(computedLocator, False)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Redraws the single locator box and its label on the shared overlay. With drawonly False it
    ''' also recentres on the box middle and sets the zoom. With True it leaves the view alone,
    ''' which the zoom-change handler relies on.
    ''' </summary>
    Private Sub DrawLocatorRectangle(locator As String, Optional drawonly As Boolean = False)

        ' Null, blank or under-4-character input returns before anything is cleared, so the
        ' previous box and label stay.
        If String.IsNullOrWhiteSpace(locator) OrElse locator.Length < 4 Then
            Exit Sub
        End If

        Try
            Dim loc4 = locator.Substring(0, 4).ToUpperInvariant()
            Dim suffix = If(locator.Length > 4, locator.Substring(4).ToLowerInvariant(), "")
            ' Normalizes the case for lookup and label, so jn47AB becomes JN47ab. The caller's
            ' text box is not changed here.
            locator = loc4 & suffix

            ' Clear any previous rectangle and locator text (but keep the center marker)
            overlay.Polygons.Clear()
            ' Remove text markers from previous draw
            For Each m In overlay.Markers.OfType(Of GMapTextMarker).ToList()
                ' ToList copies the text markers first, because removing from Markers while
                ' enumerating it would throw. GMarkerGoogle markers such as pickMarker are kept.
                overlay.Markers.Remove(m)
            Next

            ' Get corner coords from locator box
            Dim sw As GMap.NET.PointLatLng
            Dim ne As GMap.NET.PointLatLng
            ' helper.LocatorToBounds supplies the south-west and north-east corners. The four
            ' corners below are built from their latitudes and longitudes, and the ring is closed
            ' by repeating the first point.
            Dim bounds = helper.LocatorToBounds(locator)
            sw = bounds.sw
            ne = bounds.ne

            ' Create rectangle polygon corners (SW, NW, NE, SE, SW)
            Dim paths As New List(Of GMap.NET.PointLatLng) From {
                New GMap.NET.PointLatLng(sw.Lat, sw.Lng),
                New GMap.NET.PointLatLng(ne.Lat, sw.Lng),
                New GMap.NET.PointLatLng(ne.Lat, ne.Lng),
                New GMap.NET.PointLatLng(sw.Lat, ne.Lng),
                New GMap.NET.PointLatLng(sw.Lat, sw.Lng)
            }

            ' Build rectangle polygon
            Dim poly As New GMap.NET.WindowsForms.GMapPolygon(paths, "locatorBox") With {
                .Stroke = New Pen(Color.Red, 1.5F),
                .Fill = New SolidBrush(Color.FromArgb(25, Color.Red))
            }
            ' A fill alpha of 25 out of 255 gives a faint tint of about 10 percent, so map detail
            ' shows through. The red outline marks the edge.
            overlay.Polygons.Add(poly)
            ' Post to calulate mid poijt ot SW and NE corner
            Dim midLat As Double = (sw.Lat + ne.Lat) / 2.0
            ' For sw 47.0,8.0 and ne 48.0,10.0 the middle is 47.5,9.0. It is used as the map
            ' centre when drawonly is False and always as the label anchor.
            Dim midLon As Double = (sw.Lng + ne.Lng) / 2.0
            Dim midnew As New GMap.NET.PointLatLng(midLat, midLon)
            If Not drawonly Then
                pickerMap.Position = midnew
            End If

            ' Determine offset based on zoom level. Manualy computed for second draw of same rect due threading working (sigh)
            Dim pixelOffsetY As Integer
            ' CInt first rounds a fractional zoom to the nearest integer. Zoom 14 and up gives 22
            ' pixels, 12 to 13 gives 18, 11 gives 13, 10 gives 9, 6 to 9 gives 4, and 5 or below
            ' gives 0.
            Select Case CInt(pickerMap.Zoom)
                Case Is > 13
                    pixelOffsetY = 22
                Case Is > 11
                    pixelOffsetY = 18
                Case Is > 10
                    pixelOffsetY = 13
                Case Is > 9
                    pixelOffsetY = 9
                Case Is > 5
                    pixelOffsetY = 4
                Case Else
                    pixelOffsetY = 0
            End Select
            If locator.Length = 4 Then
                ' 4-character labels get five times the offset, so at zoom 8 the offset is 4 times
                ' 5, which is 20 pixels.
                pixelOffsetY = pixelOffsetY * 5
            End If

            ' Create the marker at the center of the box
            Dim locatorTextMarker As New GMapTextMarker(midnew, locator, pixelOffsetY)
            If Not drawonly Then
                ' Once the handler is attached, changing Zoom here raises OnMapZoomChanged. That
                ' handler redraws from tbLocator.Text with drawonly True before the label below is
                ' added.
                pickerMap.Zoom = If(locator.Length = 4, 8, 12)
            End If
            overlay.Markers.Add(locatorTextMarker)
            Logger.WriteDebug($"DrawLocatorRectangle: drawn for {locator}", LogLevel.Info)
        Catch ex As Exception
            ' Any exception is only logged. Polygons or labels cleared before the failure stay
            ' cleared.
            Logger.WriteDebug($"DrawLocatorRectangle failed for {locator}: {ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' The handler takes no parameters, which VB's relaxed delegate conversion allows with
    ''' AddHandler. Because it uses drawonly True, the redraw never sets Zoom and cannot re-enter
    ''' this handler.
    ''' </summary>
    Private Sub PickerMap_OnMapZoomChanged()
        ' Just update the locator rectangle and text on zoom change
        DrawLocatorRectangle(tbLocator.Text, True)
    End Sub

    ''' <summary>
    ''' Flags the log cache for cleaning only when the chosen path differs from the previous text.
    ''' Cancelling or re-picking the same file leaves NeedLogCacheClean as it was. The flag holds
    ''' one source name, so the latest changed source overwrites an earlier one.
    ''' </summary>
    Private Sub Button11_Click_1(sender As Object, e As EventArgs) Handles Button11.Click
        Dim oldV As String = tbSwisslogPath.Text
        Using ofd As New OpenFileDialog()
            ofd.Title = "Please select a Swisslog database file"
            ofd.Filter = "Swisslog database files (*.mdb)|*.mdb"
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            If ofd.ShowDialog() = DialogResult.OK Then
                ' set the path to the selected file
                tbSwisslogPath.Text = ofd.FileName
                If oldV <> tbSwisslogPath.Text Then NeedLogCacheClean = "swisslog"
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only an OK result replaces the custom sound path. Cancelling keeps the previous text.
    ''' </summary>
    Private Sub Button13_Click(sender As Object, e As EventArgs) Handles Button13.Click
        Using ofd As New OpenFileDialog()
            ofd.Title = "Bitte eine WAV-Datei auswählen"
            ofd.Filter = "WAV files (*.wav)|*.wav"
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            If ofd.ShowDialog() = DialogResult.OK Then
                tbAlarmCustomSound.Text = ofd.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Test play: the inbuilt branch passes 0, and the custom branch passes 1 with the chosen file
    ''' path. If neither button is checked, nothing plays.
    ''' </summary>
    Private Sub Button14_Click(sender As Object, e As EventArgs) Handles Button14.Click
        If rbAlarmInbuiltSound.Checked Then
            helper.PlayNotification(0, "abc")
        ElseIf rbAlarmCustomSound.Checked Then
            Dim mySound = tbAlarmCustomSound.Text
            If String.IsNullOrEmpty(mySound) Then
                MsgBox("Please select a wav file!")
                Exit Sub
            End If
            helper.PlayNotification(1, mySound)
        End If
    End Sub

    ''' <summary>
    ''' A value of 0 greys the label, and any other value shows it in the normal light colour.
    ''' </summary>
    Private Sub numNotifyAutoclose_ValueChanged(sender As Object, e As EventArgs) Handles numNotifyAutoclose.ValueChanged
        If numNotifyAutoclose.Value = 0 Then
            lblAutoclose.ForeColor = Color.Gray
        Else
            lblAutoclose.ForeColor = Color.WhiteSmoke
        End If
    End Sub

    Private Sub rbAlarmCustomSound_CheckedChanged(sender As Object, e As EventArgs)
        If rbAlarmCustomSound.Checked Then
            ToggleOverlay(True, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        Else
            ToggleOverlay(False, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        End If
    End Sub

    ''' <summary>
    ''' show True removes the covering overlay so the panel is exposed, and False covers the panel
    ''' with a fill-docked xPanel. overlay is ByRef so the caller's field records whether a cover
    ''' exists, and repeated calls with the same flag do nothing. Inside this method, overlay is the
    ''' parameter, not the form's map overlay field.
    ''' </summary>
    Private Sub ToggleOverlay(ByVal show As Boolean, ByVal targetPanel As Panel, ByRef overlay As xPanel)
        If show Then
            ' remove overlay if exists
            If overlay IsNot Nothing Then
                targetPanel.Controls.Remove(overlay)
                ' Disposed on removal, so a later False call creates a fresh cover.
                overlay.Dispose()
                overlay = Nothing
            End If
        Else
            ' add overlay if not exists
            If overlay Is Nothing Then
                overlay = New xPanel With {
                    .Dock = DockStyle.Fill,
                    .Visible = True
                }
                targetPanel.Controls.Add(overlay)
                ' BringToFront puts the cover above the panel's other child controls.
                overlay.BringToFront()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The alarm panel is covered only when none of DXCC, band and band-mode is checked. The two
    ''' handlers below repeat the same test, so a change to any of the three boxes updates it.
    ''' </summary>
    Private Sub cbAlarmDXCC_CheckedChanged(sender As Object, e As EventArgs) Handles cbAlarmDXCC.CheckedChanged
        If cbAlarmDXCC.Checked = False And cbAlarmBand.Checked = False And cbAlarmBandMode.Checked = False Then
            ToggleOverlay(False, pnlAlarmSettings, overlayDisableAlarmSettings)
        Else
            ToggleOverlay(True, pnlAlarmSettings, overlayDisableAlarmSettings)
        End If
    End Sub

    Private Sub cbAlarmBand_CheckedChanged(sender As Object, e As EventArgs) Handles cbAlarmBand.CheckedChanged
        If cbAlarmDXCC.Checked = False And cbAlarmBand.Checked = False And cbAlarmBandMode.Checked = False Then
            ToggleOverlay(False, pnlAlarmSettings, overlayDisableAlarmSettings)
        Else
            ToggleOverlay(True, pnlAlarmSettings, overlayDisableAlarmSettings)
        End If
    End Sub

    Private Sub cbAlarmBandMode_CheckedChanged(sender As Object, e As EventArgs) Handles cbAlarmBandMode.CheckedChanged
        If cbAlarmDXCC.Checked = False And cbAlarmBand.Checked = False And cbAlarmBandMode.Checked = False Then
            ToggleOverlay(False, pnlAlarmSettings, overlayDisableAlarmSettings)
        Else
            ToggleOverlay(True, pnlAlarmSettings, overlayDisableAlarmSettings)
        End If
    End Sub

    ''' <summary>
    ''' The notification panel is uncovered exactly while notifications are checked.
    ''' </summary>
    Private Sub cbAlarmNotify_CheckedChanged_1(sender As Object, e As EventArgs) Handles cbAlarmNotify.CheckedChanged
        If cbAlarmNotify.Checked Then
            ToggleOverlay(True, pnlNotifySettings, overlayDisableNotifySettings)
        Else
            ToggleOverlay(False, pnlNotifySettings, overlayDisableNotifySettings)
        End If
    End Sub

    ''' <summary>
    ''' All three sound radio handlers test only rbAlarmCustomSound. Whichever button changed, the
    ''' file panel is uncovered only while custom sound is selected.
    ''' </summary>
    Private Sub rbAlarmInbuiltSound_CheckedChanged_1(sender As Object, e As EventArgs) Handles rbAlarmInbuiltSound.CheckedChanged
        If rbAlarmCustomSound.Checked Then
            ToggleOverlay(True, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        Else
            ToggleOverlay(False, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        End If
    End Sub

    Private Sub rbAlarmCustomSound_CheckedChanged_1(sender As Object, e As EventArgs) Handles rbAlarmCustomSound.CheckedChanged
        If rbAlarmCustomSound.Checked Then
            ToggleOverlay(True, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        Else
            ToggleOverlay(False, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        End If
    End Sub

    Private Sub rbAlarmNoSound_CheckedChanged(sender As Object, e As EventArgs) Handles rbAlarmNoSound.CheckedChanged
        If rbAlarmCustomSound.Checked Then
            ToggleOverlay(True, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        Else
            ToggleOverlay(False, pnlCustomSoundFile, overlayDisableCustomSoundSettings)
        End If
    End Sub

    ''' <summary>
    ''' Same change rule as the other log pickers: only a different path sets NeedLogCacheClean to
    ''' rumlogng.
    ''' </summary>
    Private Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click

        Dim oldV As String = tbRUMLogNGPath.Text
        Using ofd As New OpenFileDialog()
            ofd.Title = "Please select a RUMLogNG log database"
            ofd.Filter = "RUMLogNG database files (*.rlog)|*.rlog"
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            If ofd.ShowDialog() = DialogResult.OK Then
                ' set the path to the selected file
                tbRUMLogNGPath.Text = ofd.FileName
                If oldV <> tbRUMLogNGPath.Text Then NeedLogCacheClean = "rumlogng"
            End If
        End Using
    End Sub

    Private Sub Button16_Click(sender As Object, e As EventArgs) Handles Button16.Click
        Dim oldV As String = tbDXLogPath.Text
        Using ofd As New OpenFileDialog()
            ofd.Title = "Please select one or more DXLog databases"
            ofd.Filter = "DXLog database files (*.dxn)|*.dxn"
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            ofd.Multiselect = True
            If ofd.ShowDialog() = DialogResult.OK Then
                ' Store all selected file paths in a single string separated by semicolons
                Dim filePaths As String() = ofd.FileNames
                ' Several files are joined with semicolons, so a.dxn and b.dxn give a.dxn;b.dxn. A
                ' different selection or a different order counts as a change.
                tbDXLogPath.Text = String.Join(";", filePaths)
                If oldV <> tbDXLogPath.Text Then NeedLogCacheClean = "dxlog"
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Enter normalizes, validates and applies a typed locator. The coordinates come from the box
    ''' centre, then the marker, map view and box follow.
    ''' </summary>
    Private Sub tbLocator_KeyDown(sender As Object, e As KeyEventArgs) Handles tbLocator.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True

            Dim locatorInput As String = tbLocator.Text.Trim()

            ' Validate length (4, 6, or 8 characters)
            If locatorInput.Length >= 4 Then
                ' Same case rule as DrawLocatorRectangle, so jn47ab becomes JN47ab before
                ' validation.
                Dim loc4 As String = locatorInput.Substring(0, 4).ToUpperInvariant()
                Dim suffix As String = If(locatorInput.Length > 4, locatorInput.Substring(4).ToLowerInvariant(), "")
                locatorInput = loc4 & suffix
            End If
            ' After trimming, text shorter than 4 or longer than 8 characters is rejected with a
            ' message, and nothing else changes.
            If locatorInput.Length < 4 OrElse locatorInput.Length > 8 Then
                MessageBox.Show("Locator must be 4, 6 or 8 characters long.", "Invalid locator", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Write normalized input back
            tbLocator.Text = locatorInput

            ' Convert locator to coordinates
            Dim center As (Double, Double) = helper.LocatorToLatLonCenter(locatorInput)
            ' Item1 is used as latitude and Item2 as longitude. Only a pair that
            ' helper.IsValidLatLon accepts moves anything.
            Dim lat As Double = center.Item1
            Dim lon As Double = center.Item2

            ' Validate coordinates
            If helper.IsValidLatLon(lat, lon) Then
                ' Set coordinates in UI
                nupWebLat.Value = lat
                ' The ValueChanged refresh run by these assignments rewrites tbLocator from the
                ' box centre, cut to 4 characters at low zoom, so the typed locator is written last.
                nupWebLon.Value = lon
                tbLocator.Text = locatorInput

                ' Move marker in the map picker
                Dim targetPoint As New GMap.NET.PointLatLng(lat, lon)
                If pickMarker Is Nothing Then
                    pickMarker = New GMap.NET.WindowsForms.Markers.GMarkerGoogle(targetPoint, GMap.NET.WindowsForms.Markers.GMarkerGoogleType.red_small)
                    overlay.Markers.Add(pickMarker)
                Else
                    pickMarker.Position = targetPoint
                End If
                pickerMap.Position = targetPoint
                ' 4-character locators get zoom 8 and longer ones get 12, the same as
                ' DrawLocatorRectangle applies below with drawonly False.
                If locatorInput.Length = 4 Then
                    pickerMap.Zoom = 8
                Else
                    pickerMap.Zoom = 12
                End If

                ' Draw the locator rectangle on the picker map
                DrawLocatorRectangle(locatorInput, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hamlib data is loaded the first time this option becomes checked, not when the form loads.
    ''' </summary>
    Private Sub rbRadioHamlib_CheckedChanged(sender As Object, e As EventArgs) Handles rbRadioHamlib.CheckedChanged
        ShowHideRadioSettings()
        If rbRadioHamlib.Checked Then
            InitializeHamlibValues()
        End If
    End Sub

    Private Sub InitializeHamlibValues()
        ' InitHamlibDone is set only after the whole load succeeds. After an exception it stays
        ' False, so the next time Hamlib is selected the load is retried.
        If InitHamlibDone = False Then
            ' Get values from hamlib
            Try
                ' 1. Remove any previous binding
                cbHamlibRadio.DataSource = Nothing

                ' 2. Get rig list from the service (and feed comboBox)
                Dim allRigs = HamlibRigCatalog.GetAll()  ' List(Of HamlibRigInfo)
                ' Sorted by display name. DisplayMember and ValueMember make the combo show the
                ' name and return Model as SelectedValue.
                Dim sorted = allRigs.OrderBy(Function(r) r.DisplayName).ToList()
                cbHamlibRadio.DataSource = sorted
                cbHamlibRadio.DisplayMember = "DisplayName"
                cbHamlibRadio.ValueMember = "Model"
                ' Feed Hamlib port selector with available ports
                InitializeHamlibPorts()
                ' Feed initial serial adapter settings depending on selected item in comboBox
                UpdateHamlibPortEditors()
                InitHamlibDone = True
                Logger.WriteDebug($"InitializeHamlibValues(): {sorted.Count} rigs loaded", LogLevel.Info)
            Catch ex As Exception
                Logger.WriteDebug($"InitializeHamlibValues() error: {ex.Message}", LogLevel.Warn)
            End Try
        End If
    End Sub

    Private Sub InitializeHamlibPorts()
        ' Get and feed the available hamlib comboBox ports
        Try
            ' Cleared first, so each call rebuilds the list from the ports present at that moment.
            cbHamlibPort.Items.Clear()

            Dim ports As List(Of String) = IO.Ports.SerialPort.GetPortNames().ToList

            ' Sort numerically (ignoring FTDI garbage)
            ports.Sort(Function(a, b)
                           ' A numeric sort puts COM2 before COM10, which plain string order would
                           ' reverse. Names without digits get Integer.MaxValue and sort last.
                           Dim aNum As Integer = ExtractPortNumber(a)
                           Dim bNum As Integer = ExtractPortNumber(b)
                           Return aNum.CompareTo(bNum)
                       End Function)

            ' Add to ComboBox
            For Each port In ports
                cbHamlibPort.Items.Add(port)
            Next


            ' Always appended after the serial ports, so it is the last entry.
            cbHamlibPort.Items.Add("TCP/IP (enter manually)")
            ' Fallback if no ports found
            If cbHamlibPort.Items.Count = 0 Then
                cbHamlibPort.Items.Add("(no ports found)")
            End If

            ' The logged count covers only serial ports, not the TCP/IP entry.
            Logger.WriteDebug($"InitializeHamlibPorts(): {ports.Count} COM ports found.", LogLevel.Info)
        Catch ex As Exception
            Logger.WriteDebug($"InitializeHamlibPorts() error: {ex.Message}", LogLevel.Warn)
        End Try
    End Sub
    ''' <summary>
    ''' Takes the first run of digits, so COM12 gives 12. A name with no digits gives
    ''' Integer.MaxValue.
    ''' </summary>
    Private Function ExtractPortNumber(portName As String) As Integer
        ' ports look like COM3
        Dim match = System.Text.RegularExpressions.Regex.Match(portName, "\d+")
        If match.Success Then
            Return Integer.Parse(match.Value)
        End If
        Return Integer.MaxValue
    End Function

    Private Sub rbRadioTCI_CheckedChanged(sender As Object, e As EventArgs) Handles rbRadioTCI.CheckedChanged
        ' Switching to TCI or none only changes which radio settings are visible. Hamlib lists are
        ' not reloaded.
        ShowHideRadioSettings()
    End Sub

    Private Sub rbRadioNone_CheckedChanged(sender As Object, e As EventArgs) Handles rbRadioNone.CheckedChanged
        ShowHideRadioSettings()
    End Sub

    Private Sub cbHamlibRadio_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbHamlibRadio.SelectedIndexChanged
        UpdateHamlibPortEditors()
    End Sub

    Private Sub cbLogImportType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbLogImportType.SelectedIndexChanged
        ShowHideImportGroups()
    End Sub

    ''' <summary>
    ''' Shows only the settings group of the selected import type; all groups share one place.
    ''' </summary>
    Private Sub ShowHideImportGroups()
        ' A Nothing SelectedValue becomes "none", which matches no group, so all groups are
        ' hidden. The comparison is case-sensitive, and any unknown value hides all groups too.
        Dim t As String = If(cbLogImportType.SelectedValue, "none").ToString()
        gbAdifSettings.Visible = (t = "adif")
        gbLog4OMSettings.Visible = (t = "log4om")
        gbLogHXSettings.Visible = (t = "loghx")
        gbN1MMSettings.Visible = (t = "n1mm")
        gbSwisslogSettings.Visible = (t = "swisslog")
        gbRUMLogNGSettings.Visible = (t = "rumlogng")
        gbDXLogSettings.Visible = (t = "dxlog")
        gbTwiggerSettings.Visible = (t = "twigger")
        gbQLogSettings.Visible = (t = "qlog")
        gbDXLabSettings.Visible = (t = "dxlab")
    End Sub

    Private Sub Button17_Click(sender As Object, e As EventArgs) Handles Button17.Click
        Dim oldV As String = tbTwiggerPath.Text
        Using ofd As New OpenFileDialog()
            ofd.Title = "Please select a Twigger log database"
            ofd.Filter = "Twigger database files (*.sqlite)|*.sqlite"
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            If ofd.ShowDialog() = DialogResult.OK Then
                ' set the path to the selected file
                tbTwiggerPath.Text = ofd.FileName
                ' Same change rule: only a different path sets NeedLogCacheClean to twigger.
                If oldV <> tbTwiggerPath.Text Then NeedLogCacheClean = "twigger"
            End If
        End Using
    End Sub

    Private Sub Button18_Click(sender As Object, e As EventArgs) Handles Button18.Click
        Dim oldV As String = tbQLogPath.Text
        ' Reading from QLog DB means sqlite file select. Lat/Lon infos must be configured in QLog workspace.
        Using ofd As New OpenFileDialog()
            ofd.Title = "Please select a QLog database file (your log)"
            ofd.Filter = "SQLite files (*.db)|*.db"
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            If ofd.ShowDialog() = DialogResult.OK Then
                ' set the path to the selected file
                tbQLogPath.Text = ofd.FileName
                ' Only a different path sets NeedLogCacheClean to qlog.
                If oldV <> tbQLogPath.Text Then NeedLogCacheClean = "qlog"
            End If
        End Using
    End Sub

    Private Sub Button19_Click(sender As Object, e As EventArgs) Handles Button19.Click
        Dim oldV As String = tbDXLabPath.Text
        Using ofd As New OpenFileDialog()
            ofd.Title = "Please select a DXLab/DXKeeper database file (your log)"
            ofd.Filter = "MS-Access files (*.mdb)|*.mdb"
            ofd.CheckFileExists = True
            ofd.CheckPathExists = True
            If ofd.ShowDialog() = DialogResult.OK Then
                ' set the path to the selected file
                tbDXLabPath.Text = ofd.FileName
                ' Only a different path sets NeedLogCacheClean to dxlab.
                If oldV <> tbDXLabPath.Text Then NeedLogCacheClean = "dxlab"
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The dialog always opens on white, not on the stored colour; cancelling keeps the stored
    ''' colour. ToArgb stores the colour as a signed integer; white is -1.
    ''' </summary>
    Private Sub lblDefautlSpotTextColor_Click(sender As Object, e As EventArgs) Handles lblDefautlSpotTextColor.Click
        Dim spotTextColor As Color = Color.White
        Dim cpd As New ColorDialog
        cpd.Color = spotTextColor
        If cpd.ShowDialog() = DialogResult.OK Then
            spotTextColor = cpd.Color
            ' Setting Text raises TextChanged, which parses this integer back and repaints the
            ' swatch.
            tbDefaultSpotTextColor.Text = spotTextColor.ToArgb
        End If
    End Sub

    Private Sub tbDefaultSpotTextColor_TextChanged(sender As Object, e As EventArgs) Handles tbDefaultSpotTextColor.TextChanged
        ' The text must convert to an integer ARGB value. Any other text, including empty, is no
        ' colour, so the swatch stays. Back and fore colour are set the same, so the label shows a
        ' plain swatch.
        Dim argb As Integer
        If Not Integer.TryParse(tbDefaultSpotTextColor.Text, argb) Then Return
        ' For example, -65536 gives opaque red, with alpha 255, red 255, green 0 and blue 0.
        Dim spotColor As Color = Color.FromArgb(argb)
        lblDefautlSpotTextColor.BackColor = spotColor
        lblDefautlSpotTextColor.ForeColor = spotColor
    End Sub

End Class
