' Draws three kinds of overlay for the Map form onto a Graphics: beam lines projected from
' great-circle destination points, propagation paths rendered into bitmaps that are tinted per
' mode group, and an aurora probability overlay rasterized from a one-degree grid. Beam point
' lists are cached in BeamPointCache, keyed on every geometry input, so repeated paints only
' redraw them. Propagation bitmaps are read from propagationCaches under propagationLock. The
' aurora bitmap is reused under auroraOverlayLock until the image size changes. originalImageSize
' is shared by most methods, and DrawPreviewBeam swaps it temporarily so the beam code projects
' into a preview rectangle.
Imports Cluster_TCI_Bridge.PropagationGlobals

Partial Public Class Map
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Destination size and top-left corner for the on-screen propagation overlay in
    ''' DrawPropagation; the web branch ignores them and draws at originalImageSize instead.
    ''' </summary>
    Private targetWidth As Integer
    Private targetHeight As Integer
    Private imageLocation As Point
    ''' <summary>
    ''' Last built aurora overlay, reused by DrawWebAurora while its size matches originalImageSize;
    ''' it is replaced and disposed only under auroraOverlayLock.
    ''' </summary>
    Private auroraOverlayBitmap As Bitmap
    ''' <summary>
    ''' Aurora points whose absolute latitude is below this are dropped before gridding, so nothing
    ''' is drawn between 20°S and 20°N.
    ''' </summary>
    Private Const AuroraMinimumAbsoluteLatitude As Double = 20.0

    ''' <summary>
    ''' Draws a beam as three polylines: edges at azimuth ± angleBetween/2 and a centre line at
    ''' azimuth, each sampled at steps points out to distanceKm. For example, azimuth 270 with
    ''' angleBetween 30 gives edges at 255 and 285. Each line is split into a main list and a wrap
    ''' list, and all six lists are cached, so a later call with the same geometry skips the
    ''' trigonometry.
    ''' </summary>
    Public Sub DrawLinesFromLatLon(originLat As Double, originLon As Double, distanceKm As Double, steps As Integer, angleBetween As Double, azimuth As Double, g As Graphics, imageZoomFactor As Double, imageLocation As PointF, beamColor As Color, beamColorCenter As Color)
        ' The key has no colour inputs, so cached points are redrawn with whatever colours the
        ' current call passes.
        Dim key = BeamGenerateCacheKey(originLat, originLon, distanceKm, steps, angleBetween, azimuth, imageLocation, imageZoomFactor)
        Dim cached As (List(Of PointF), List(Of PointF), List(Of PointF), List(Of PointF), List(Of PointF), List(Of PointF))
        ' A cache hit draws in the same order and with the same colours as the fresh path below,
        ' with edges in beamColor and centre lines in beamColorCenter.
        If BeamPointCache.TryGetValue(key, cached) Then
            If cached.Item1.Count > 0 Then DrawLine(cached.Item1, beamColor, g)
            If cached.Item2.Count > 0 Then DrawLine(cached.Item2, beamColor, g)
            If cached.Item3.Count > 0 Then DrawLine(cached.Item3, beamColorCenter, g)
            If cached.Item4.Count > 0 Then DrawLine(cached.Item4, beamColor, g)
            If cached.Item5.Count > 0 Then DrawLine(cached.Item5, beamColor, g)
            If cached.Item6.Count > 0 Then DrawLine(cached.Item6, beamColorCenter, g)
            Exit Sub
        End If

        ' Sampling starts at i = 1, so the origin itself is never a point. For example, 20000 km
        ' over 50 steps gives points 400 km apart. With steps of zero the loop never runs, and six
        ' empty lists are cached.
        Dim stepDistance = distanceKm / steps
        Dim angleLeft = azimuth - angleBetween / 2
        Dim angleRight = azimuth + angleBetween / 2
        Dim leftPoints As New List(Of PointF)
        Dim rightPoints As New List(Of PointF)
        Dim centerPoints As New List(Of PointF)
        Dim leftWrapPoints As New List(Of PointF)
        Dim rightWrapPoints As New List(Of PointF)
        Dim centerWrapPoints As New List(Of PointF)

        Dim imageWidth = originalImageSize.Width * imageZoomFactor
        ' A candidate whose X lies more than 100 pixels from the last point already accepted into
        ' the same list is dropped. This keeps a list from drawing a segment across the whole map.
        Dim jumpThreshold = 100 ' Maximal erlaubte Pixeldifferenz zwischen Punkten
        For i = 1 To steps
            Dim currentDistance = i * stepDistance
            ' CalculateDestination returns raw coordinates (Item1, Item2), where longitude may
            ' pass ±180, and normalized ones (Item3, Item4). The raw pair is projected with
            ' ConvertLatLonToXY_Beam and the normalized pair with ConvertLatLonToXY; comparing the
            ' two X values reveals wrapping.
            Dim rightPoint = CalculateDestination(originLat, originLon, currentDistance, angleRight)
            Dim leftPoint = CalculateDestination(originLat, originLon, currentDistance, angleLeft)
            Dim centerPoint = CalculateDestination(originLat, originLon, currentDistance, azimuth)
            Dim pixelLeft = ConvertLatLonToXY_Beam(leftPoint.Item1, leftPoint.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            Dim pixelLeftREAL = ConvertLatLonToXY(leftPoint.Item3, leftPoint.Item4, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            Dim pixelRight = ConvertLatLonToXY_Beam(rightPoint.Item1, rightPoint.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            Dim pixelRightREAL = ConvertLatLonToXY(rightPoint.Item3, rightPoint.Item4, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            Dim pixelCenter = ConvertLatLonToXY_Beam(centerPoint.Item1, centerPoint.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            Dim pixelCenterREAL = ConvertLatLonToXY(centerPoint.Item3, centerPoint.Item4, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

            ' A point is treated as wrapped when its raw X falls outside 0..imageWidth, or lies
            ' more than half the image width right of the normalized X. For example, with
            ' imageWidth 1000 a raw X of 1200 goes to the wrap list. Both lists store the
            ' normalized pixel, so the wrap list forms a second polyline on the opposite side of
            ' the map.
            If pixelLeft.X < 0 OrElse pixelLeft.X > imageWidth OrElse pixelLeft.X - pixelLeftREAL.X > (imageWidth / 2) Then
                If leftWrapPoints.Count = 0 OrElse Math.Abs(leftWrapPoints.Last.X - pixelLeftREAL.X) <= jumpThreshold Then
                    leftWrapPoints.Add(pixelLeftREAL)
                End If
            Else
                If leftPoints.Count = 0 OrElse Math.Abs(leftPoints.Last.X - pixelLeftREAL.X) <= jumpThreshold Then
                    leftPoints.Add(pixelLeftREAL)
                End If
            End If

            If pixelRight.X < 0 OrElse pixelRight.X > imageWidth OrElse pixelRight.X - pixelRightREAL.X > (imageWidth / 2) Then
                If rightWrapPoints.Count = 0 OrElse Math.Abs(rightWrapPoints.Last.X - pixelRightREAL.X) <= jumpThreshold Then
                    rightWrapPoints.Add(pixelRightREAL)
                End If
            Else
                If rightPoints.Count = 0 OrElse Math.Abs(rightPoints.Last.X - pixelRightREAL.X) <= jumpThreshold Then
                    rightPoints.Add(pixelRightREAL)
                End If
            End If

            If pixelCenter.X < 0 OrElse pixelCenter.X > imageWidth OrElse pixelCenter.X - pixelCenterREAL.X > (imageWidth / 2) Then
                If centerWrapPoints.Count = 0 OrElse Math.Abs(centerWrapPoints.Last.X - pixelCenterREAL.X) <= jumpThreshold Then
                    centerWrapPoints.Add(pixelCenterREAL)
                End If
            Else
                If centerPoints.Count = 0 OrElse Math.Abs(centerPoints.Last.X - pixelCenterREAL.X) <= jumpThreshold Then
                    centerPoints.Add(pixelCenterREAL)
                End If
            End If
        Next
        ' TryAdd leaves any entry already stored under this key unchanged.
        BeamPointCache.TryAdd(key, (leftPoints, rightPoints, centerPoints, leftWrapPoints, rightWrapPoints, centerWrapPoints))

        If leftPoints.Count > 0 Then DrawLine(leftPoints, beamColor, g)
        If rightPoints.Count > 0 Then DrawLine(rightPoints, beamColor, g)
        If centerPoints.Count > 0 Then DrawLine(centerPoints, beamColorCenter, g)
        If leftWrapPoints.Count > 0 Then DrawLine(leftWrapPoints, beamColor, g)
        If rightWrapPoints.Count > 0 Then DrawLine(rightWrapPoints, beamColor, g)
        If centerWrapPoints.Count > 0 Then DrawLine(centerWrapPoints, beamColorCenter, g)

    End Sub

    ''' <summary>
    ''' Draws each spot from the last minutesBack minutes as a great-circle line straight onto g.
    ''' Passing Nothing for band and mode requests spots without those filters, and Item5 and Item6
    ''' go to the overlay drawer.
    ''' </summary>
    Public Sub DrawPropagation_LINES_WORKING_ALPHA_PROBLEM(g As Graphics, Optional minutesBack As Integer = 60)
        If Form1.PropStore Is Nothing Then Exit Sub

        ' ------ 1) Spots holen -----------------------------------------------
        Dim spots = Form1.PropStore.GetPropagationSpots(minutesBack, Nothing, Nothing)
        If spots Is Nothing OrElse spots.Count = 0 Then Exit Sub

        ' ------ 1b) Bildgröße holen ------------------------------------------
        Dim sizeW = originalImageSize.Width
        Dim sizeH = originalImageSize.Height
        ' Guards the zero-size case only; negative sizes pass this check.
        If sizeW = 0 OrElse sizeH = 0 Then Exit Sub

        ' ------ 2) Durchlaufen -----------------------------------------------
        For Each spot In spots
            ' spot: (TXLat, TXLon, Lat_, Lon_, Band, Mode)

            If Double.IsNaN(spot.Item1) OrElse Double.IsNaN(spot.Item2) OrElse
               Double.IsNaN(spot.Item3) OrElse Double.IsNaN(spot.Item4) Then
                Continue For
            End If

            Dim dLinePoints = CalculateGreatCirclePoints(spot.Item1, spot.Item2, spot.Item3, spot.Item4)
            ' A line needs at least two points; shorter or missing point lists are skipped.
            If dLinePoints Is Nothing OrElse dLinePoints.Count <= 1 Then Continue For

            ' ------ 4a) Linie zeichnen -------------------------------------
            DrawGreatCircleLinePropOverlay(g, dLinePoints, spot.Item5, spot.Item6)
        Next
    End Sub

    ''' <summary>
    ''' Does nothing while propagation is disabled. Otherwise it starts the cache update and
    ''' requests a repaint as soon as the call returns, without waiting on the update.
    ''' </summary>
    Private Sub propagationTimer_Tick(sender As Object, e As EventArgs) Handles propagationTimer.Tick
        If PropagationGlobals.CurrentSettings.PropEnabled = False Then Exit Sub

        UpdatePropagationCacheAsync(PropagationGlobals.CurrentSettings.PropMinutesBack,
                                    PropagationGlobals.CurrentSettings.SelectedBand,
                                    PropagationGlobals.CurrentSettings.SelectedMode,
                                    PropagationGlobals.CurrentSettings.Width,
                                    False)
        Me.Invalidate()
    End Sub


    ' Build Bitmap to draw Prop to and deliver to Web
    Private Function BuildPropagationBitmap(minutesBack As Integer, band As String, modegroup As String, width As Integer) As Bitmap
        Dim sw As New Stopwatch()
        sw.Start()

        Logger.WriteDebug($"Map - BuildPropagationBitmap() ENTER minutesBack={minutesBack} band={band} modegroup={modegroup} width={width}", LogLevel.DebugLevel)

        If Form1.PropStore Is Nothing Then
            Logger.WriteDebug("Map - BuildPropagationBitmap(): PropStore is Nothing", LogLevel.Warn)
            Return Nothing
        End If

        ' --- Nur abbrechen, wenn Bildgröße komplett ungültig ist
        If originalImageSize.Width <= 0 OrElse originalImageSize.Height <= 0 Then
            Logger.WriteDebug($"Map - BuildPropagationBitmap(): invalid originalImageSize {originalImageSize.Width}x{originalImageSize.Height}", LogLevel.Error)
            Return Nothing
        End If

        ' The cap bounds memory: a 4000x4000 bitmap at 4 bytes per pixel already takes 64 MB.
        If originalImageSize.Width > 4000 OrElse originalImageSize.Height > 4000 Then
            Logger.WriteDebug($"Map - BuildPropagationBitmap(): image size too large {originalImageSize.Width}x{originalImageSize.Height}", LogLevel.Warn)
            Return Nothing
        End If

        ' --- Spots holen
        Dim spots = Form1.PropStore.GetPropagationSpots(minutesBack, band, modegroup)
        Logger.WriteDebug($"Map - BuildPropagationBitmap() spots={If(spots?.Count, 0)}", LogLevel.DebugLevel)
        If spots Is Nothing OrElse spots.Count = 0 Then
            ' Leeres Bild zurückgeben, statt Mist zu zeichnen
            sw.Stop()
            Logger.WriteDebug($"Map - BuildPropagationBitmap() EXIT durationMs={sw.ElapsedMilliseconds} spots=0", LogLevel.DebugLevel)
            Return New Bitmap(originalImageSize.Width, originalImageSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        End If

        ' --- Bild zeichnen
        Dim bmp As Bitmap = Nothing
        Try
            ' Allocation sits in its own Try so an out-of-memory or argument failure is logged and
            ' turned into Nothing rather than thrown.
            bmp = New Bitmap(originalImageSize.Width, originalImageSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        Catch ex As Exception
            Logger.WriteDebug($"Map - BuildPropagationBitmap(): Bitmap creation failed ({originalImageSize.Width}x{originalImageSize.Height}): {ex.Message}", LogLevel.Error)
            Return Nothing
        End Try

        Using g = Graphics.FromImage(bmp)

            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            For Each spot In spots
                If Double.IsNaN(spot.Item1) OrElse Double.IsNaN(spot.Item2) OrElse Double.IsNaN(spot.Item3) OrElse Double.IsNaN(spot.Item4) Then Continue For

                ' Uses CalculateGreatCirclePointsPropagation, unlike the screen path above. The
                ' width parameter is passed through to the region drawer.
                Dim dLinePoints = CalculateGreatCirclePointsPropagation(spot.Item1, spot.Item2, spot.Item3, spot.Item4)
                If dLinePoints Is Nothing OrElse dLinePoints.Count <= 1 Then Continue For
                DrawGreatCircleLinePropOverlayRegion(bmp, dLinePoints, width)
            Next
        End Using

        sw.Stop()
        Logger.WriteDebug($"Map - BuildPropagationBitmap() Returning Bitmap. Calc took {sw.ElapsedMilliseconds} ms for {spots.Count} spots", LogLevel.DebugLevel)
        Logger.WriteDebug($"Map - BuildPropagationBitmap() EXIT durationMs={sw.ElapsedMilliseconds} spots={spots.Count}", LogLevel.DebugLevel)

        Return bmp
    End Function

    ''' <summary>
    ''' Draws the cached propagation bitmap for the (band, modegroup) pair, tinted with the mode
    ''' group's colour and alpha. Nothing is drawn when no bitmap is cached for that pair.
    ''' </summary>
    Public Sub DrawPropagation(g As Graphics, band As String, modegroup As String, Optional forWeb As Boolean = False)
        Dim key As (String, String) = (band, modegroup)
        Dim cached As Bitmap = Nothing

        Dim tintColor As Color
        Dim tintAlpha As Single

        SyncLock propagationLock
            If propagationCaches.ContainsKey(key) AndAlso propagationCaches(key) IsNot Nothing Then
                ' Only the clone happens under the lock; drawing uses the private copy, so another
                ' thread can replace the cache entry meanwhile. The copy is disposed after
                ' drawing.
                cached = DirectCast(propagationCaches(key).Clone(), Bitmap)
            End If
        End SyncLock

        ' Zeichnen nur, wenn was da ist!
        If cached IsNot Nothing Then
            ' Anwenden der entsprechenden Farbe für mode
            tintColor = Color.Gray    ' fallback if mode not known?
            tintAlpha = 0.3F
            ' Only "PHONE", "CW" and "DIGI" match, and the comparison is case-sensitive. Any other
            ' value gets gray at 30% opacity. Settings alphas in 0..255 become factors in 0..1.
            Select Case modegroup
                Case "PHONE"
                    tintColor = CurrentSettings.PhoneColor
                    tintAlpha = CurrentSettings.PhoneAlpha / 255.0F
                Case "CW"
                    tintColor = CurrentSettings.CWColor
                    tintAlpha = CurrentSettings.CWAlpha / 255.0F
                Case "DIGI"
                    tintColor = CurrentSettings.DigiColor
                    tintAlpha = CurrentSettings.DigiAlpha / 255.0F

                Case Else
                    tintColor = System.Drawing.Color.Gray
                    tintAlpha = 0.3F
            End Select

            Using imgAttr As New Imaging.ImageAttributes()
                ' Starts from the identity matrix and scales only the diagonal, so each channel is
                ' multiplied by the tint component. For example, tint (255,128,0) at alpha 128
                ' keeps R, multiplies G by about 0.50, zeroes B and halves alpha. A white source
                ' pixel therefore takes the tint colour.
                Dim colorMatrix As New Imaging.ColorMatrix() With {
                    .Matrix00 = tintColor.R / 255.0F,
                    .Matrix11 = tintColor.G / 255.0F,
                    .Matrix22 = tintColor.B / 255.0F,
                    .Matrix33 = tintAlpha
                }
                imgAttr.SetColorMatrix(colorMatrix)
                Dim drawRect As Rectangle
                ' On screen the bitmap is scaled into targetWidth x targetHeight at imageLocation;
                ' for the web it is drawn 1:1 at the origin.
                If Not forWeb Then
                    ' For Map Use
                    drawRect = New Rectangle(imageLocation, New Size(targetWidth, targetHeight))
                Else
                    ' For WebMap use
                    drawRect = New Rectangle(0, 0, originalImageSize.Width, originalImageSize.Height)
                End If
                g.DrawImage(cached, drawRect, 0, 0, cached.Width, cached.Height, GraphicsUnit.Pixel, imgAttr)
            End Using
            cached.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Draws a fixed sample beam from the home location into previewRect: 30 degrees wide, pointing
    ''' west (270), 20000 km in 50 steps at zoom 1. A home coordinate equal to 999 is replaced by 0.
    ''' </summary>
    Public Sub DrawPreviewBeam(g As Graphics, previewRect As Rectangle, beamColor As Color, beamColorCenter As Color)
        ' 2. Übergebe den Graphics-Context und "tricke" einige Werte aus!
        Dim homeLat = If(Form1.homelocatorLat <> 999, Form1.homelocatorLat, 0) ' Default: 0
        Dim homeLon = If(Form1.homelocatorLon <> 999, Form1.homelocatorLon, 0)
        Dim distanceKm = 20000
        Dim steps = 50
        Dim angleBetween = 30
        Dim azimuth = 270
        Dim imageZoomFactor = 1.0
        Dim imageLocation = PointF.Empty     ' Vorschau-Rechteck fängt oben links an

        ' 3. Setze originalImageSize temporär auf previewRect.Size
        Dim oldSize = originalImageSize
        Try
            ' DrawLinesFromLatLon projects through originalImageSize, so swapping it makes the
            ' beam fit previewRect. Finally restores the map size even if drawing throws.
            originalImageSize = previewRect.Size
            DrawLinesFromLatLon(homeLat, homeLon, distanceKm, steps, angleBetween, azimuth, g, imageZoomFactor, imageLocation, beamColor, beamColorCenter)
        Finally
            originalImageSize = oldSize
        End Try
    End Sub


    ''' <summary>
    ''' Builds a closed outline that runs along line1 and back along line2 reversed, then fills it.
    ''' The closing segment joins the first point of line2 to the first of line1.
    ''' </summary>
    Private Sub FillAreaBetweenLines(line1 As List(Of PointF), line2 As List(Of PointF), fillColor As Color, g As Graphics)
        Dim path As New Drawing2D.GraphicsPath()
        path.AddLines(line1.ToArray()) ' Fügt Linie 1 hinzu
        path.AddLines(line2.AsEnumerable().Reverse().ToArray()) ' Fügt Linie 2 hinzu (in umgekehrter Reihenfolge, um eine Schleife zu bilden)
        path.CloseFigure()
        Using brush As New SolidBrush(fillColor)
            g.FillPath(brush, path)
        End Using
    End Sub

    ''' <summary>
    ''' Only longitude changes: it is shifted by whole turns of 360 into [-180, 180], with both ends
    ''' kept as they are. For example, 190 becomes -170 and -540 becomes -180. Latitude is returned
    ''' unchanged.
    ''' </summary>
    Private Function NormalizeLatLon(latLon As (Double, Double)) As (Double, Double)
        Dim latitude As Double = latLon.Item1
        Dim longitude As Double = latLon.Item2

        ' Longitude auf maximal [-180, 180] begrenzen
        Do While longitude > 180
            longitude -= 360
        Loop
        Do While longitude < -180
            longitude += 360
        Loop

        Return (latitude, longitude)
    End Function

    Private Function ConvertLatLonListToXY(latLonList As List(Of (Double, Double))) As List(Of PointF)
        Dim pointsXY As New List(Of PointF)

        For Each latLon In latLonList
            ' Uses the class-level imageZoomFactor and originalImageSize, not values passed in, so
            ' results follow the form's current zoom.
            Dim xy = ConvertLatLonToXY_Beam(latLon.Item1, latLon.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            pointsXY.Add(xy)
        Next

        Return pointsXY
    End Function

    ''' <summary>
    ''' Outlines the area between two point lists, joining their last points and then their first
    ''' points, and fills it at fixed alpha 100, overriding fillColor's alpha. Both lists must be
    ''' non-empty, because Last and First throw on an empty sequence.
    ''' </summary>
    Private Sub DrawPathAndFill(points1 As List(Of PointF), points2 As List(Of PointF), fillColor As Color, g As Graphics)
        Dim path As New Drawing2D.GraphicsPath()

        path.AddLines(points1.ToArray())
        path.AddLine(points1.Last(), points2.Last())
        path.AddLines(points2.AsEnumerable().Reverse().ToArray())
        path.AddLine(points2.First(), points1.First())

        Using brush As New SolidBrush(Color.FromArgb(100, fillColor))
            g.FillPath(brush, path)
        End Using
    End Sub

    Private Sub DrawLine(points As List(Of PointF), lineColor As Color, g As Graphics)
        ' DrawLines needs at least two points, so shorter lists draw nothing.
        If points.Count < 2 Then Exit Sub

        Using pen As New Pen(lineColor, 2)
            g.DrawLines(pen, points.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Spherical destination formula on a 6371 km sphere. For example, from (0, 170) going 2000 km
    ''' at azimuth 90 the angular distance is about 17.99°. The raw longitude is then about 187.99,
    ''' normalized to about -172.01. Both pairs are returned, because DrawLinesFromLatLon compares
    ''' them to detect wrapping.
    ''' </summary>
    Public Function CalculateDestination(lat As Double, lon As Double, distance As Double, azimuth As Double) As (Double, Double, Double, Double)
        Const EarthRadiusKm As Double = 6371.0

        Dim latRad = lat * Math.PI / 180.0
        Dim lonRad = lon * Math.PI / 180.0
        Dim azimuthRad = azimuth * Math.PI / 180.0
        Dim angularDistance = distance / EarthRadiusKm

        Dim destLatRad = Math.Asin(Math.Sin(latRad) * Math.Cos(angularDistance) + Math.Cos(latRad) * Math.Sin(angularDistance) * Math.Cos(azimuthRad))
        Dim destLonRad = lonRad + Math.Atan2(Math.Sin(azimuthRad) * Math.Sin(angularDistance) * Math.Cos(latRad),
                                             Math.Cos(angularDistance) - Math.Sin(latRad) * Math.Sin(destLatRad))

        Dim destLat = destLatRad * 180.0 / Math.PI
        Dim destLon = destLonRad * 180.0 / Math.PI

        ' Longitude und Latitude normalisieren
        Dim normalized = NormalizeLatLon((destLat, destLon))

        ' Originalwerte und normalisierte Werte zurückgeben
        Return (destLat, destLon, normalized.Item1, normalized.Item2)
    End Function

    ''' <summary>
    ''' Reuses the cached overlay while its size matches the image. Otherwise it waits for aurora
    ''' data, builds a new overlay, swaps it in and draws it. Any failure is logged and nothing is
    ''' drawn. Here a rebuild happens only when the size changes.
    ''' </summary>
    Public Sub DrawWebAurora(g As Graphics)
        If g Is Nothing Then Return
        If originalImageSize.Width <= 0 OrElse originalImageSize.Height <= 0 Then Return

        SyncLock auroraOverlayLock
            If auroraOverlayBitmap IsNot Nothing AndAlso
               auroraOverlayBitmap.Width = originalImageSize.Width AndAlso
               auroraOverlayBitmap.Height = originalImageSize.Height Then
                g.DrawImage(auroraOverlayBitmap, New Rectangle(0, 0, originalImageSize.Width, originalImageSize.Height))
                Return
            End If
        End SyncLock

        Try
            ' GetAwaiter().GetResult() blocks the calling thread until loading finishes and
            ' rethrows a load failure directly into the Catch below.
            auroraData.EnsureLoadedAsync(5).GetAwaiter().GetResult()
            Dim auroraPoints = auroraData.GetPoints()
            Dim overlay = BuildAuroraOverlayBitmap(auroraPoints, originalImageSize.Width, originalImageSize.Height)

            SyncLock auroraOverlayLock
                ' The old overlay is disposed inside the same lock that guards reads, so no other
                ' caller can be drawing it at that moment.
                If auroraOverlayBitmap IsNot Nothing Then
                    auroraOverlayBitmap.Dispose()
                End If
                auroraOverlayBitmap = overlay
                auroraOverlayLastBuildUtc = DateTime.UtcNow
                g.DrawImage(auroraOverlayBitmap, New Rectangle(0, 0, originalImageSize.Width, originalImageSize.Height))
            End SyncLock
        Catch ex As Exception
            Logger.WriteDebug("Map DrawWebAurora failed: " & ex.Message, LogLevel.State)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the highest probability per one-degree cell in a 360x181 grid (65160 cells, index
    ''' latIndex * 360 + lonIndex). It then blurs the grid and samples it bilinearly for each pixel
    ''' into a premultiplied ARGB bitmap. A size that is not positive yields a 1x1 bitmap.
    ''' </summary>
    Private Function BuildAuroraOverlayBitmap(points As List(Of AuroraPoint), width As Integer, height As Integer) As Bitmap
        If width <= 0 OrElse height <= 0 Then Return New Bitmap(1, 1, Imaging.PixelFormat.Format32bppPArgb)

        Dim rawGrid(65159) As Single
        For Each entry In points
            If entry Is Nothing Then Continue For
            If Math.Abs(entry.Latitude) < AuroraMinimumAbsoluteLatitude Then Continue For

            ' The double Mod maps negative longitudes into 0..359, and the +180 shift puts -180°
            ' in column 0. For example, -75.4 rounds to -75, becomes 285, then column 105. 179.6
            ' rounds to 180 and lands in column 0, the same meridian as -180.
            Dim lonIndex = ((CInt(Math.Round(entry.Longitude, MidpointRounding.AwayFromZero)) Mod 360) + 360) Mod 360
            lonIndex = (lonIndex + 180) Mod 360

            ' Row 0 is 90°N and row 180 is 90°S. For example, latitude 65.3 gives 24.7, which
            ' rounds to row 25. Out-of-range values are clamped to those rows.
            Dim latIndex = CInt(Math.Round(90.0 - entry.Latitude, MidpointRounding.AwayFromZero))
            If latIndex < 0 Then latIndex = 0
            If latIndex > 180 Then latIndex = 180

            Dim idx = latIndex * 360 + lonIndex
            ' Probability is clamped to 0..100. When several points share a cell, the largest
            ' value wins.
            Dim p = CSng(Math.Max(0, Math.Min(100, entry.Probability)))
            If p > rawGrid(idx) Then rawGrid(idx) = p
        Next

        Dim smoothGrid = SmoothAuroraProbabilityGrid(rawGrid, 360, 181)
        Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format32bppPArgb)
        Dim rect = New Rectangle(0, 0, width, height)
        ' The pixel format stores colour premultiplied by alpha, which is why the channel writes
        ' below multiply by alpha.
        Dim data = bmp.LockBits(rect, Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppPArgb)

        Try
            Dim stride = data.Stride
            ' The new byte array is zero-filled, so every pixel skipped by Continue For stays
            ' fully transparent. The whole buffer is then copied into the bitmap in one call.
            Dim buffer(stride * height - 1) As Byte

            For y = 0 To height - 1
                Dim row = y * stride
                ' Maps pixel rows linearly onto grid rows 0..180, and latW is the fraction toward
                ' the next row. For example, at height 721 row 360 maps to grid row 90, the
                ' equator.
                Dim latNorth = If(height > 1, (y * 180.0 / (height - 1)), 0.0)
                Dim latLower = CInt(Math.Floor(latNorth))
                Dim latUpper = Math.Min(180, latLower + 1)
                Dim latW = latNorth - latLower

                For x = 0 To width - 1
                    ' Maps pixel columns onto 0..360. lonRight wraps from 359 to 0, so the
                    ' antimeridian seam is interpolated too. For example, at width 1440 pixel 720
                    ' samples column 180, which is longitude 0.
                    Dim lon = (x * 360.0) / width
                    Dim lonLeft = CInt(Math.Floor(lon)) Mod 360
                    Dim lonRight = (lonLeft + 1) Mod 360
                    Dim lonW = lon - Math.Floor(lon)

                    Dim p00 = smoothGrid(latLower * 360 + lonLeft)
                    Dim p01 = smoothGrid(latLower * 360 + lonRight)
                    Dim p10 = smoothGrid(latUpper * 360 + lonLeft)
                    Dim p11 = smoothGrid(latUpper * 360 + lonRight)

                    ' Bilinear blend: interpolate along longitude in both rows, then between the
                    ' rows by latW.
                    Dim topRaw = p00 * (1.0 - lonW) + p01 * lonW
                    Dim bottomRaw = p10 * (1.0 - lonW) + p11 * lonW
                    Dim probability = topRaw * (1.0 - latW) + bottomRaw * latW

                    ' Probabilities of 3 or less stay transparent and 7 or more get full colour
                    ' alpha. For example, 5 gives a factor of 0.5.
                    Dim alphaFactor = SmoothStep(3.0, 7.0, probability)
                    If alphaFactor <= 0 Then Continue For

                    Dim auroraColor = GetAuroraColorFromProbability(probability)
                    Dim alpha = CInt(auroraColor.A * alphaFactor)
                    If alpha <= 0 Then Continue For

                    Dim p = row + x * 4
                    ' Premultiplies with rounding, (c * alpha + 127) \ 255. For example, R 255 at
                    ' alpha 120 gives 30727 \ 255 = 120. Bytes are written in B, G, R, A order,
                    ' matching the in-memory layout of 32bpp pixels.
                    buffer(p) = CByte((auroraColor.B * alpha + 127) \ 255)
                    buffer(p + 1) = CByte((auroraColor.G * alpha + 127) \ 255)
                    buffer(p + 2) = CByte((auroraColor.R * alpha + 127) \ 255)
                    buffer(p + 3) = CByte(alpha)
                Next
            Next

            Runtime.InteropServices.Marshal.Copy(buffer, 0, data.Scan0, buffer.Length)
        Finally
            bmp.UnlockBits(data)
        End Try

        Return bmp
    End Function

    ''' <summary>
    ''' Separable blur with the binomial kernel 1-4-6-4-1 over 16. The horizontal pass wraps around
    ''' longitude, and the vertical pass repeats the edge rows at the poles. The weights sum to 16,
    ''' so flat areas keep their value. An isolated cell of 100 drops to 100 × 6/16 × 6/16 = 14.0625
    ''' at its centre.
    ''' </summary>
    Private Function SmoothAuroraProbabilityGrid(source() As Single, width As Integer, height As Integer) As Single()
        Dim kernel() As Single = {1.0F, 4.0F, 6.0F, 4.0F, 1.0F}
        Dim intermediate(source.Length - 1) As Single
        Dim smoothed(source.Length - 1) As Single

        For y = 0 To height - 1
            Dim row = y * width
            For x = 0 To width - 1
                Dim sum = 0.0F
                For k = -2 To 2
                    ' Adding width before Mod keeps the index non-negative. For example, x = 0 and
                    ' k = -2 sample column 358.
                    Dim sampleX = (x + k + width) Mod width
                    sum += source(row + sampleX) * kernel(k + 2)
                Next
                intermediate(row + x) = sum / 16.0F
            Next
        Next

        For y = 0 To height - 1
            Dim row = y * width
            For x = 0 To width - 1
                Dim sum = 0.0F
                For k = -2 To 2
                    ' Rows beyond the top or bottom are clamped to the nearest edge row, not
                    ' wrapped, since the poles do not join.
                    Dim sampleY = Math.Max(0, Math.Min(height - 1, y + k))
                    sum += intermediate(sampleY * width + x) * kernel(k + 2)
                Next
                smoothed(row + x) = sum / 16.0F
            Next
        Next

        Return smoothed
    End Function

    ''' <summary>
    ''' Hermite smoothstep, 3t² − 2t³, with t clamped to 0..1 between the edges. If edge1 is not
    ''' above edge0, it becomes a hard step at edge1.
    ''' </summary>
    Private Function SmoothStep(edge0 As Double, edge1 As Double, value As Double) As Double
        If edge1 <= edge0 Then
            Return If(value >= edge1, 1.0, 0.0)
        End If
        Dim t = Math.Max(0.0, Math.Min(1.0, (value - edge0) / (edge1 - edge0)))
        Return t * t * (3.0 - (2.0 * t))
    End Function

    ''' <summary>
    ''' Maps probability 5..100 onto 0..1. Below 0.55 the colour moves from (40,255,30) to yellow
    ''' (255,255,0); above it, yellow moves to red. Alpha rises from 95 to 240. For example, 60
    ''' gives normalized 0.579, G 239 and alpha 179.
    ''' </summary>
    Private Function GetAuroraColorFromProbability(probability As Double) As Color
        Dim normalized = Math.Max(0.0, Math.Min(1.0, (probability - 5.0) / 95.0))

        Dim r As Integer
        Dim g As Integer
        Dim b As Integer
        If normalized < 0.55 Then
            Dim t = normalized / 0.55
            r = CInt(40 + (215 * t))
            g = 255
            b = CInt(30 * (1.0 - t))
        Else
            Dim t = (normalized - 0.55) / 0.45
            r = 255
            g = CInt(255 - (255 * t))
            b = 0
        End If

        Dim alpha = CInt(95 + (145 * normalized))
        ' Because normalized is already clamped to 0..1, alpha stays within 95..240 before these
        ' checks.
        If alpha < 0 Then alpha = 0
        If alpha > 255 Then alpha = 255

        Return Color.FromArgb(alpha, r, g, b)
    End Function

End Class
