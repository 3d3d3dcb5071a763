' Paints the map form as a stack of layers: a cloned base bitmap, then propagation, zone,
' timezone, city, greyline and aurora overlays, the QO-100 view, the hover great-circle line, DX
' spot clusters, the home marker, ISS layers, sun, moon, time and the antenna beam, in that order,
' so later layers sit on top. Spot drawing clears and refills drawnClusters and
' originalClusterPositionsXY on every paint, and the mouse handlers hit-test against those
' positions. After panning, UpdateClusterPositions re-projects them without a repaint. Web
' rendering runs under mapRenderLock through webRenderService. PrepareForWebRender and the DrawWeb
' helpers work at zoom 1 with no offset, on the same fields the form itself uses.
Imports System.Runtime.CompilerServices
Imports System.Data.Odbc
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.Core
Imports System.Threading.Thread
Imports System.Math
Imports System.Net.Http

Partial Public Class Map
    Inherits Form

    ''' <summary>
    ''' Created on first moon hover, or again if disposed, and afterwards only hidden, so one
    ''' tooltip window is reused across hovers.
    ''' </summary>
    Private moonHoverTooltip As CustomTooltipForm

    ''' <summary>
    ''' Recomputed on each paint when a home image exists, as the home locator's pixel position at
    ''' the current zoom factor.
    ''' </summary>
    Public homePoint As Point

    ''' <summary>
    ''' Drawn only when its toggle is on and the image is not Nothing, stretched to the same
    ''' rectangle as the base map so both overlays line up with it.
    ''' </summary>
    Private timezonesOverlayImage As Image
    Private citiesOverlayImage As Image
    ' Globale Variable zur Steuerung des einzigen aktiven Detail-Fensters
    ' Globale Variable, um die Position des aktiven Kreises zu speichern
    Private moonHoverData As MoonObserverModule.MoonObserverData
    ''' <summary>
    ''' The number of buffered spots after which the map repaints.
    ''' </summary>
    Private Const bufferThreshold As Integer = 10
    ''' <summary>
    ''' Set while the mouse is over a cluster and a home locator is known, and cleared when the
    ''' mouse leaves it. Painted only when it holds at least two points.
    ''' </summary>
    Public greatCirclePoints As List(Of PointF)
    ' Globale Variable zum Speichern der aktuellen Mausposition

    Private Sub Map_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:enter")
        Dim localImage As Bitmap = Nothing

        ' The clone is taken under mapImageLock, so painting works on a private copy while other
        ' code may replace mapImage. The copy is disposed at the end of this handler.
        SyncLock mapImageLock
            If mapImage IsNot Nothing Then
                localImage = DirectCast(mapImage.Clone(), Bitmap)
            End If
        End SyncLock

        ' With no base image nothing is painted at all, the overlays and spots included.
        If localImage Is Nothing Then
            Return
        End If

        ' A zero-sized copy is logged, disposed and skipped, because stretching it into the target
        ' rectangle is meaningless.
        If localImage.Width = 0 OrElse localImage.Height = 0 Then
            Logger.WriteDebug("MAP: localImage invalid size", LogLevel.State)
            localImage.Dispose()
            Return
        End If

        Try
            Dim paintStopwatch As New Stopwatch()
            paintStopwatch.Start()

            ' Main image
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:draw-base-image")
            Logger.WriteDebug("Map_Paint: BEGIN draw-base-image", LogLevel.DebugLevel)
            ' The base image is stretched to targetWidth by targetHeight at imageLocation. The
            ' zone, timezone, city and aurora overlays reuse exactly this rectangle so they stay
            ' aligned when zooming or panning.
            e.Graphics.DrawImage(localImage,
                                 New Rectangle(imageLocation, New Size(targetWidth, targetHeight)))
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:after-base-image")
            Logger.WriteDebug("Map_Paint: END draw-base-image", LogLevel.DebugLevel)

            ' Propagation

            If Not Form1.PropagationDisabled AndAlso PropagationGlobals.CurrentSettings.PropEnabled Then
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:draw-propagation")
                Logger.WriteDebug("Map_Paint: BEGIN draw-propagation", LogLevel.DebugLevel)
                ' Propagation is drawn right after the base image and before every overlay, so
                ' zones, greyline and spots remain visible above it.
                DrawPropagation(e.Graphics, PropagationGlobals.CurrentSettings.SelectedBand, PropagationGlobals.CurrentSettings.SelectedMode, False)
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:after-propagation")
                Logger.WriteDebug("Map_Paint: END draw-propagation", LogLevel.DebugLevel)
            End If

            ' ITU zone overlay
            If ShowITU Then
                ' The Using block disposes the resource image after it is drawn, so every paint
                ' releases the image it loaded.
                Using itu As Image = My.Resources.ituzones
                    e.Graphics.DrawImage(itu,
                                         New Rectangle(imageLocation, New Size(targetWidth, targetHeight)))
                End Using
            End If

            ' CQ overlay
            If ShowCQ Then
                Using cq As Image = My.Resources.cqzones
                    e.Graphics.DrawImage(cq,
                                         New Rectangle(imageLocation, New Size(targetWidth, targetHeight)))
                End Using
            End If

            If ShowTimezones AndAlso timezonesOverlayImage IsNot Nothing Then
                e.Graphics.DrawImage(timezonesOverlayImage,
                                     New Rectangle(imageLocation, New Size(targetWidth, targetHeight)))
            End If

            If ShowCities AndAlso citiesOverlayImage IsNot Nothing Then
                e.Graphics.DrawImage(citiesOverlayImage,
                                     New Rectangle(imageLocation, New Size(targetWidth, targetHeight)))
            End If

            ' Greyline overlay
            If greyline Then
                ' The greyline size comes from the unzoomed image size times the zoom factor, not
                ' from targetWidth and targetHeight. For example, a 2000×1000 image at zoom 1.5
                ' gives 3000×1500.
                Dim drawImageWidth As Integer = CInt(originalImageSize.Width * imageZoomFactor)
                Dim drawImageHeight As Integer = CInt(originalImageSize.Height * imageZoomFactor)
                Dim ClientRectangle As New RectangleF(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)
                ' The last two True arguments sit where DrawWebGreyline passes showTwilightLines
                ' and showLegend, so the desktop view always draws both.
                greylineDrawer.DrawGreyline2(e.Graphics, drawImageWidth, drawImageHeight, CType(imageLocation, PointF), greylineColor, ClientRectangle, True, True)
            End If

            If ShowAurora Then
                ' The overlay is loaded before the lock is taken, and the bitmap is then read
                ' under auroraOverlayLock. Drawing is skipped while it is still Nothing.
                EnsureAuroraOverlayLoaded()
                SyncLock auroraOverlayLock
                    If auroraOverlayBitmap IsNot Nothing Then
                        e.Graphics.DrawImage(
                            auroraOverlayBitmap,
                            New Rectangle(imageLocation, New Size(targetWidth, targetHeight)))
                    End If
                End SyncLock
            End If

            If qo100 IsNot Nothing Then
                ' The projection lambda captures the current zoom factor, so QO-100 positions
                ' match the zoomed map. The anchor point sits 12 pixels right of the left edge and
                ' 12 pixels below the menu strip.
                qo100.Draw(e.Graphics,
                           Function(lat As Double, lon As Double) ConvertLatLonToXY(lat, lon, originalImageSize.Width, originalImageSize.Height, imageZoomFactor),
                           originalImageSize.Width * imageZoomFactor,
                           Form1.homelocatorLat,
                           Form1.homelocatorLon,
                           New PointF(12, MenuStrip1.Bottom + 12))
            End If

            If greatCirclePoints IsNot Nothing AndAlso greatCirclePoints.Count > 1 Then
                DrawGreatCircleLine(e.Graphics, greatCirclePoints)
            End If

            ' Radar spots ------------------------------------------
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:draw-spots")
            Logger.WriteDebug("Map_Paint: BEGIN draw-spots", LogLevel.DebugLevel)
            ' This call rebuilds the cluster dictionaries, so the hover hit-tests in
            ' Form_MouseMove use the positions from the most recent paint.
            DrawAllSpotsFromTable(e.Graphics, True, Form1.spotTable, False)
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:after-spots")
            Logger.WriteDebug("Map_Paint: END draw-spots", LogLevel.DebugLevel)

            ' draw home marker if in range
            If homeImg IsNot Nothing Then
                ' The 12-pixel icon is centered on the projected point. For example, a home point
                ' at (400,300) gives a top-left corner of (394,294).
                homePoint = ConvertLatLonToXY(Form1.homelocatorLat, Form1.homelocatorLon,
                             originalImageSize.Width, originalImageSize.Height,
                             imageZoomFactor)
                Dim s As Integer = 12
                Dim topLeft = New Point(homePoint.X - s \ 2, homePoint.Y - s \ 2)
                If homeImg IsNot Nothing Then
                    e.Graphics.DrawImage(homeImg, New Rectangle(topLeft, New Size(s, s)))
                End If
            End If

            ' draw ISS----------------------------------
            If ShowISS And Form1.ISSManager.ISSOnline Then
                ' A value of 999 in either tuple item marks an unusable position, and then every
                ' ISS layer is skipped.
                Dim currentISSPosition = Form1.ISSManager.GetISSPosition()
                'check for data validity
                If currentISSPosition.Item1 <> 999 AndAlso currentISSPosition.Item2 <> 999 Then
                    If ShowISSVisibility Then
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:draw-iss-visibility")
                        Logger.WriteDebug("Map_Paint: BEGIN draw-iss-visibility", LogLevel.DebugLevel)
                        DrawISSVisibility(e.Graphics)
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:after-iss-visibility")
                        Logger.WriteDebug("Map_Paint: END draw-iss-visibility", LogLevel.DebugLevel)
                    End If
                    If ShowISSCourse Then
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:draw-iss-course")
                        Logger.WriteDebug("Map_Paint: BEGIN draw-iss-course", LogLevel.DebugLevel)
                        DrawISSPredictedCourse(e.Graphics)
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:after-iss-course")
                        Logger.WriteDebug("Map_Paint: END draw-iss-course", LogLevel.DebugLevel)
                    End If
                    If ShowISSLocation Then
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:draw-iss-position")
                        Logger.WriteDebug("Map_Paint: BEGIN draw-iss-position", LogLevel.DebugLevel)
                        DrawISSPosition(e.Graphics)
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:after-iss-position")
                        Logger.WriteDebug("Map_Paint: END draw-iss-position", LogLevel.DebugLevel)
                    End If
                    ' The predicted time along the course is drawn only while the cursor is inside
                    ' the client area, since it follows the mouse.
                    If ShowISSCourse Then
                        ' Get the current mouse position
                        Dim mousePosition As Point = Me.PointToClient(Cursor.Position)
                        If Me.ClientRectangle.Contains(mousePosition) Then
                            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:draw-iss-course-time")
                            Logger.WriteDebug("Map_Paint: BEGIN draw-iss-course-time", LogLevel.DebugLevel)
                            DrawPredictedTimeOnCourse(e.Graphics)
                            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:after-iss-course-time")
                            Logger.WriteDebug("Map_Paint: END draw-iss-course-time", LogLevel.DebugLevel)
                        End If
                    End If
                End If
            End If
            ' Sonne und Mond

            If greyline Then
                ' Sun and moon are tied to the greyline toggle, while the time is drawn on every
                ' paint.
                DrawSunPosition(e.Graphics)
                DrawMoonPosition(e.Graphics)
            End If
            DrawTime(e.Graphics)

            ' beam

            If ShowBeam AndAlso Form1.homelocatorLat <> 999 AndAlso Form1.homelocatorLon <> 999 Then
                ' The beam uses the form-level distance and steps together with width and azimuth
                ' from Form1. It requires both home coordinates to differ from 999.
                Dim distance As Integer = beamDistance
                Dim steps As Integer = beamSteps
                Dim width As Integer = Form1.beamWidth
                Dim azimuth As Integer = Form1.beamAzimuth
                ' Try to find the current map style config
                Dim styleConfig As MapStyleConfig = Nothing
                ' If the current map style has a configuration, its beam colors are used;
                ' otherwise the beam falls back to gray with a green center line.
                If Globals.MapStyleConfigs.TryGetValue(mapstyle, styleConfig) Then
                    DrawLinesFromLatLon(Form1.homelocatorLat, Form1.homelocatorLon,
                                distance, steps, width, azimuth,
                                e.Graphics, imageZoomFactor, imageLocation,
                                 styleConfig.BeamColor,
                                styleConfig.BeamCenterColor)
                Else
                    DrawLinesFromLatLon(Form1.homelocatorLat, Form1.homelocatorLon,
                                distance, steps, width, azimuth,
                                e.Graphics, imageZoomFactor, imageLocation,
                                Color.Gray,
                                Color.Green)
                End If
            End If
            ' The timing covers everything from the base image to the beam. It is reported only on
            ' a normal exit, not after an exception.
            paintStopwatch.Stop()
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:Paint:exit durationMs={paintStopwatch.ElapsedMilliseconds}")

        Catch ex As Exception
            ' Any exception in a layer is logged and swallowed, so the remaining layers are
            ' skipped for this paint but the form keeps running.
            Logger.WriteDebug("MAP PAINT EXCEPTION: " & ex.ToString(), LogLevel.State)
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:Paint:exception")
        End Try

        ' The clone is disposed on both the normal and the exception path because the Try catches
        ' everything.
        If localImage IsNot Nothing Then localImage.Dispose()
    End Sub

    ''' <summary>
    ''' Logs the propagation cache count, managed memory and working set in megabytes, then renders
    ''' while holding mapRenderLock, so concurrent web requests render one at a time.
    ''' </summary>
    Public Function GetMapBitmapForWeb(req As MapRenderRequest) As Bitmap
        ' --- Debug-Output für Memory ---
        Logger.WriteDebug($"GetMapBitmapForWeb: Propagation cache count = {propagationCaches.Count}", LogLevel.DebugLevel)
        Logger.WriteDebug($"GetMapBitmapForWeb: Managed memory: {System.GC.GetTotalMemory(False) / 1024 / 1024} MB", LogLevel.DebugLevel)
        Logger.WriteDebug($"GetMapBitmapForWeb WorkingSet: {Process.GetCurrentProcess().WorkingSet64 / 1024 / 1024} MB", LogLevel.DebugLevel)

        SyncLock mapRenderLock
            Return webRenderService.Render(req)
        End SyncLock
    End Function

    Friend Sub DrawWebGreyline(g As Graphics, overlayColor As Color, showTwilightLines As Boolean, showLegend As Boolean)
        ' The greyline drawer is created on demand here, because a web render can run before the
        ' form has drawn a greyline.
        If greylineDrawer Is Nothing Then greylineDrawer = New GreylineDrawer()
        Dim clientRect As New RectangleF(0, 0, originalImageSize.Width, originalImageSize.Height)
        ' Draws at the unzoomed image size with origin (0,0), and the clip rectangle covers the
        ' whole image rather than the form's client area.
        greylineDrawer.DrawGreyline2(g, originalImageSize.Width, originalImageSize.Height, New Point(0, 0), overlayColor, clientRect, showTwilightLines, showLegend)
    End Sub

    Friend Sub DrawWebSunAndMoon(g As Graphics)
        ' Uses the same sun and moon drawing as Map_Paint, so both follow the form's current zoom
        ' and location fields.
        DrawSunPosition(g)
        DrawMoonPosition(g)
    End Sub

    Friend Sub DrawWebBeam(homeLat As Double, homeLon As Double, beamDistance As Double, beamSteps As Integer, beamWidth As Double, beamAzimuth As Double, g As Graphics, beamColor As Color, beamCenterColor As Color)
        ' A fixed zoom of 1.0 and originalImageLocation keep the beam aligned with an unzoomed web
        ' image.
        DrawLinesFromLatLon(homeLat, homeLon, beamDistance, beamSteps, beamWidth, beamAzimuth, g, 1.0, originalImageLocation, beamColor, beamCenterColor)
    End Sub

    Friend Sub PrepareForWebRender()
        ' These are the same fields Map_Paint and the mouse handlers use, so afterwards the form
        ' itself also draws at zoom 1 with no offset until they are set again. Clearing
        ' greatCirclePoints keeps a desktop hover line out of the web image.
        imageZoomFactor = 1.0
        imageLocation = Point.Empty
        originalImageLocation = Point.Empty
        greatCirclePoints = Nothing
    End Sub


    ' Maus-Bewegung behandeln (für Pan und Tooltip)
    Private Sub Form_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        ' Panning works only when zoomed in past minZoomFactor. The image moves by the delta since
        ' the previous move event, and dragStartPoint is then updated so each delta is
        ' incremental. For example, moving from (100,100) to (112,95) shifts the image by
        ' (+12,-5).
        If isDragging AndAlso imageZoomFactor > minZoomFactor Then
            HideMoonTooltip()
            Dim deltaX As Integer = e.X - dragStartPoint.X
            Dim deltaY As Integer = e.Y - dragStartPoint.Y
            imageLocation.Offset(deltaX, deltaY)
            ' Re-projects the stored unzoomed cluster positions onto the moved image, so hover
            ' hit-tests match without redrawing the spots.
            UpdateClusterPositions(False)
            Me.Invalidate()
            dragStartPoint = e.Location
            Return
        End If

        ' Aktualisiere die Mausposition für das Beamraw
        currentMousePosition = e.Location

        ' The hit box is a 14×14 square centered on the circle. For a circle at (200,150) it
        ' covers x from 193 to 206 and y from 143 to 156, since Rectangle.Contains excludes the
        ' right and bottom edges.
        Dim circleSize As Integer = 7 ' Größe des Kreises
        Dim rectSize As Integer = circleSize * 2 ' Größe des Rechtecks, das den Kreis umgibt

        ' Überprüfen, ob die Maus über einem Kreis ist
        Dim clusterAtMouse As Cluster = Nothing

        ' Debug: Rechteck-Liste löschen
        debugRects.Clear()

        ' The first cluster whose box contains the mouse wins, in dictionary enumeration order.
        For Each kvp In drawnClusters
            Dim position As Point = kvp.Value.CirclePosition
            Dim circleRect As New Rectangle(position.X - circleSize, position.Y - circleSize, rectSize, rectSize)

            If circleRect.Contains(e.Location) Then
                clusterAtMouse = kvp.Value
                hoverPosition = position
                Exit For
            End If
        Next

        ' Away from any cluster, the moon gets a chance to show its tooltip. In both branches the
        ' detail window closes and the great-circle line is cleared.
        If clusterAtMouse Is Nothing Then
            If TryHandleMoonHover(e.Location) Then
                CloseCircleDetailForm()
                greatCirclePoints = Nothing
                Me.Invalidate()
                Return
            End If

            HideMoonTooltip()
            CloseCircleDetailForm()
            greatCirclePoints = Nothing
            Me.Invalidate()
            Return
        End If

        ' A cluster hover takes precedence over the moon tooltip.
        HideMoonTooltip()

        ' only if no circledetail window alredy open show circel details
        If activeCircleDetailForm Is Nothing OrElse Not activeCircleDetailForm.Visible Then
            ' Kopiere die neue Position des aktiven Kreises
            activeCirclePosition = hoverPosition
            ' Schließe das vorherige Detail-Fenster, falls es existiert
            CloseCircleDetailForm()


            ' Berechne die Großkreis-Linie
            If Form1.homelocatorLat = 999 Then
                ' Only the latitude is checked against the 999 marker for a missing home locator.
                greatCirclePoints = Nothing
            Else
                ' Home lat/lon ist in Aussendung, lat/lon im Cluster
                greatCirclePoints = CalculateGreatCirclePoints(Form1.homelocatorLat, Form1.homelocatorLon, clusterAtMouse.Lat, clusterAtMouse.Lon)
                ' The form is repainted here only when a new line was computed; the detail window
                ' below needs no repaint.
                Me.Invalidate() ' Neuzeichnen, um die Linie zu aktualisieren
            End If


            ' Erstelle das neue Detail-Formular
            activeCircleDetailForm = New CircleDetailData(clusterAtMouse)

            ' Fensterposition berechnen und begrenzen
            Dim screenSize As Rectangle = Screen.FromControl(Me).WorkingArea
            ' Centers the window horizontally over the circle and places its bottom edge 4 pixels
            ' (7 minus 3) above the circle center. For example, a hover at (300,200) with a
            ' 200×100 window gives a client point of (200,96) before conversion to screen
            ' coordinates.
            Dim desiredLocation As Point = Me.PointToScreen(New Point(
                                  hoverPosition.Value.X - (activeCircleDetailForm.Width \ 2),
                                  hoverPosition.Value.Y - circleSize + 3 - activeCircleDetailForm.Height))

            ' Seitliche Grenzen prüfen
            If desiredLocation.X < screenSize.Left Then
                ' The window is clamped to the working area of the screen showing the map,
                ' horizontally first and then vertically.
                desiredLocation.X = screenSize.Left
            ElseIf desiredLocation.X + activeCircleDetailForm.Width > screenSize.Right Then
                desiredLocation.X = screenSize.Right - activeCircleDetailForm.Width
            End If

            ' Oberen und unteren Rand prüfen
            If desiredLocation.Y < screenSize.Top Then
                desiredLocation.Y = screenSize.Top
            ElseIf desiredLocation.Y + activeCircleDetailForm.Height > screenSize.Bottom Then
                desiredLocation.Y = screenSize.Bottom - activeCircleDetailForm.Height
            End If

            ' Position setzen und Fenster anzeigen
            activeCircleDetailForm.Location = desiredLocation
            ' Shown modelessly. While it stays visible, hovering other clusters does not replace
            ' it, because of the visibility check above.
            activeCircleDetailForm.Show()
        End If

    End Sub

    ''' <summary>
    ''' With fullImage the stored unzoomed positions are used as they are. Otherwise each one is
    ''' scaled by the zoom factor and shifted by imageLocation. For example, an original (100,50) at
    ''' zoom 2 with location (-30,10) becomes (170,110). Each key is present in both dictionaries
    ''' because DrawCluster adds a cluster to drawnClusters before recording its original position,
    ''' and both are cleared together.
    ''' </summary>
    Public Sub UpdateClusterPositions(fullImage As Boolean)
        ' iterate thru clusterlist, compute and set the shifted positions
        If fullImage Then
            For Each key In originalClusterPositionsXY.Keys
                Dim origPosition = originalClusterPositionsXY(key)
                Dim newPosX = origPosition.X
                Dim newPosY = origPosition.Y
                drawnClusters(key).CirclePosition = New Point(newPosX, newPosY)
            Next
        Else
            For Each key In originalClusterPositionsXY.Keys
                Dim origPosition = originalClusterPositionsXY(key)
                Dim newPosX As Integer = CInt(origPosition.X * imageZoomFactor + imageLocation.X)
                Dim newPosY As Integer = CInt(origPosition.Y * imageZoomFactor + imageLocation.Y)
                drawnClusters(key).CirclePosition = New Point(newPosX, newPosY)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Also resets activeCirclePosition, so the next cluster hover opens a fresh window. Calling it
    ''' with no open window does nothing.
    ''' </summary>
    Private Sub CloseCircleDetailForm()
        If activeCircleDetailForm IsNot Nothing Then
            activeCircleDetailForm.Close()
            activeCircleDetailForm = Nothing
            activeCirclePosition = Nothing ' Reset der aktiven Position
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the moon has no recorded screen bounds or the mouse lies outside them.
    ''' The tooltip goes 10 pixels right of and below the moon's top-right corner, and a fixed
    ''' 190×120 size is used for edge checks. For example, with the moon's right edge at screen x
    ''' 900 and the screen ending at 1000, 910 plus 190 overflows, so the tooltip flips to 200
    ''' pixels left of the moon's left edge.
    ''' </summary>
    Private Function TryHandleMoonHover(mouseLocation As Point) As Boolean
        If moonScreenBounds = Rectangle.Empty OrElse Not moonScreenBounds.Contains(mouseLocation) Then
            Return False
        End If

        If moonHoverTooltip Is Nothing OrElse moonHoverTooltip.IsDisposed Then
            moonHoverTooltip = New CustomTooltipForm()
        End If

        ' A 10-pixel gap between the moon and the tooltip.
        Dim tooltipLocation As Point = Me.PointToScreen(New Point(moonScreenBounds.Right + 10,
                                                                  moonScreenBounds.Top + 10))
        Dim screenBounds As Rectangle = Screen.FromControl(Me).WorkingArea
        Dim tooltipSize As New Size(190, 120)

        If tooltipLocation.X + tooltipSize.Width > screenBounds.Right Then
            tooltipLocation.X = Me.PointToScreen(New Point(moonScreenBounds.Left - tooltipSize.Width - 10,
                                                          moonScreenBounds.Top + 10)).X
        End If

        If tooltipLocation.Y + tooltipSize.Height > screenBounds.Bottom Then
            tooltipLocation.Y = screenBounds.Bottom - tooltipSize.Height
        End If
        If tooltipLocation.Y < screenBounds.Top Then
            tooltipLocation.Y = screenBounds.Top
        End If

        moonHoverTooltip.ShowTooltip(BuildMoonTooltipText(), tooltipLocation)
        Return True
    End Function

    ''' <summary>
    ''' Azimuth and elevation appear only when observer data exists; otherwise a hint about the
    ''' missing home locator is shown. The illumination fraction is scaled to a percentage, so 0.873
    ''' shows as 87.3%.
    ''' </summary>
    Private Function BuildMoonTooltipText() As String
        Dim lines As New List(Of String) From {
            $"Moon @ {moonHoverData.UtcTime:HH:mm:ss} UTC",
            $"Distance: {moonHoverData.DistanceKm:N0} km"
        }

        If moonHoverData.HasObserverData Then
            lines.Add($"Az: {moonHoverData.AzimuthDeg:0.0}" & "°")
            lines.Add($"El: {moonHoverData.ElevationDeg:0.0}" & "°")
        Else
            lines.Add("Az/El: home locator missing")
        End If

        lines.Add($"Phase: {moonHoverData.PhaseName}")
        lines.Add($"Illumination: {moonHoverData.IlluminationFraction * 100:0.0}%")

        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Hides rather than closes, so TryHandleMoonHover can reuse the same window.
    ''' </summary>
    Private Sub HideMoonTooltip()
        If moonHoverTooltip IsNot Nothing AndAlso Not moonHoverTooltip.IsDisposed Then
            moonHoverTooltip.HideTooltip()
        End If
    End Sub

    Private Sub Map_MouseLeave(sender As Object, e As EventArgs) Handles Me.MouseLeave
        HideMoonTooltip()
    End Sub

    ''' <summary>
    ''' Clears all four dictionaries, then draws only the newest Globals.MapMaxSpotCount rows in
    ''' ascending timestamp order. For example, 250 rows with a limit of 200 skip the 50 oldest.
    ''' When the table is at or under the limit, nothing is skipped.
    ''' </summary>
    Public Sub DrawAllSpotsFromTable(ByVal g As Graphics, ByVal _drawCircles As Boolean, spotTable As DataTable, ByVal forWeb As Boolean)
        processedSpots.Clear()
        drawnClusters.Clear()
        processedSpotsCallsignFreq.Clear()
        originalClusterPositionsXY.Clear()

        Dim allRows As New List(Of DataRow)
        For Each row As DataRow In spotTable.Rows
            allRows.Add(row)
        Next
        ' Nach Zeit sortieren
        Dim sortedRows = allRows.OrderBy(Function(r) CDate(r("timestamp"))).ToList()
        Dim spotsToDraw = sortedRows.Skip(Math.Max(0, sortedRows.Count - Globals.MapMaxSpotCount)).ToList()

        For Each row In spotsToDraw
            Dim lat As Double = CDbl(row("latitude"))
            Dim lon As Double = CDbl(row("longitude"))
            Dim dxCallsign As String = row("dx").ToString()
            Dim bgColor As Integer = CInt(row("rgbBGColor"))
            Dim fgColor As Integer = CInt(row("rgbFGColor"))
            Dim spotter As String = row("spotter").ToString()
            Dim dxcountry As String = row("dxcountry").ToString()
            Dim dxcontinent As String = row("dxcontinent").ToString()
            Dim freq As Double = CDbl(row("freq"))
            Dim mode As String = row("mode").ToString()
            Dim time As String = row("time").ToString()
            Dim timestamp As DateTime = CDate(row("timestamp"))
            ' Eindeutiger Key für den Spot (aus Callsign, Frequenz und Zeit)
            Dim spotKey = $"{dxCallsign}_{freq}_{time}"
            ' Nur zeichnen, wenn der Spot noch nicht in processedSpots ist:
            If Not processedSpots.ContainsKey(spotKey) Then
                ' processedSpots was just cleared, so this check skips only rows repeating the
                ' same callsign, frequency and time text within this table.
                DrawCluster(g, lat, lon, dxCallsign, bgColor, fgColor, originalImageSize.Width, originalImageSize.Height, spotter, dxcountry, dxcontinent, freq, mode, time, timestamp, _drawCircles, forWeb)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws a spot only the first time its callsign and frequency appear since the dictionaries
    ''' were cleared. Called from DrawAllSpotsFromTable, rows arrive oldest first, so the oldest
    ''' kept row for each pair is the one drawn.
    ''' </summary>
    Public Sub DrawCluster(g As Graphics, latitude As Double, longitude As Double, callsign As String, bgColor As Integer, fgColor As Integer, mapWidth As Integer, mapHeight As Integer, spotter As String, dxcountry As String, dxcontinent As String, freq As Double, mode As String, time As String, timestamp As Date, _drawCircle As Boolean, ByVal forWeb As Boolean)
        ' The marker radius.
        Dim circleSize As Integer = 10
        Dim spotKeyCallsignFreq = $"{callsign}_{freq}"

        If Not processedSpotsCallsignFreq.ContainsKey(spotKeyCallsignFreq) Then
            processedSpotsCallsignFreq(spotKeyCallsignFreq) = True
            ' Add the spot to the cluster
            Dim clusterKey = New Point(CInt(longitude * 10000), CInt(latitude * 10000))
            If Not drawnClusters.ContainsKey(clusterKey) Then
                drawnClusters(clusterKey) = New Cluster(latitude, longitude, circleSize)
            End If

            drawnClusters(clusterKey).AddSpot(New SpotInfo(dxcountry, callsign, spotter, freq, dxcontinent, mode, time, latitude, longitude, timestamp))

            Dim spotKey = $"{callsign}_{freq}_{time}"
            processedSpots(spotKey) = New SpotInfo(dxcountry, callsign, spotter, freq, dxcontinent, mode, time, latitude, longitude, timestamp)

            ' The unzoomed position is stored only for the first spot of a cluster, and
            ' UpdateClusterPositions later derives panned positions from it.
            Dim originalPosition = ConvertLatLonToXY(latitude, longitude, originalImageSize.Width, originalImageSize.Height, 1)

            If Not originalClusterPositionsXY.ContainsKey(clusterKey) Then originalClusterPositionsXY(clusterKey) = originalPosition

            ' Compute target area in scaled image
            Dim position = ConvertLatLonToXY(latitude, longitude, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            ' The hit-test position is stored before the edge clamping below, so a clamped marker
            ' is drawn at a different point than the one Form_MouseMove tests.
            drawnClusters(clusterKey).CirclePosition = position
            Dim targetRect = New Rectangle(position.X - 10, position.Y - 10, 20, 20)

            ' Outside zooming, the 20×20 marker is pulled back inside mapWidth by mapHeight. For
            ' example, a position x of 4 gives a left edge of -6, so x becomes 10.
            If Not isZooming Then
                If targetRect.Left < 0 Then
                    position.X = 10
                End If
                If targetRect.Right > mapWidth Then
                    position.X = mapWidth - 10
                End If
                If targetRect.Top < 0 Then
                    position.Y = 10
                End If
                If targetRect.Bottom > mapHeight Then
                    position.Y = mapHeight - 10
                End If
            End If
            targetRect.Location = New Point(position.X - 10, position.Y - 10)

            ' limit number of spots on screen
            If processedSpots.Count >= Globals.MapMaxSpotCount Then
                ' Den ersten (ältesten) Key holen
                Dim oldestKey = processedSpots.Keys.First()
                ' Aus dem Dictionary entfernen
                processedSpots.Remove(oldestKey)
                ' Wenn der Buffer-Zähler eine Schwelle erreicht, Bild neu zeichnen
                spotsBufferedCount += 1   ' Zähler erhöhen
                If spotsBufferedCount >= bufferThreshold Then
                    If Not forWeb Then
                        Me.Invalidate()
                    End If
                    spotsBufferedCount = 0              ' und Zähler zurücksetzen
                End If
            End If



            ' The marker foreground is computed from the background color for contrast.
            Dim markerbg As Color = Color.FromArgb(bgColor)
            Dim markerfg As Color = helper.GetContrastcolorNew(markerbg)
            DrawSingleCluster(g, position, drawnClusters(clusterKey), markerbg, markerfg, _drawCircle)
        End If
    End Sub


End Class
