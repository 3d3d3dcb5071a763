' Renders a day/night greyline overlay onto a GDI+ map: a shaded raster of twilight darkness,
' optional dashed lines at solar elevations 0°, −6°, −12° and −18°, and a corner legend.
' DrawGreyline2 takes the real or simulated UTC time, truncates it to the minute, and reuses two
' cached 1440×720 bitmaps until the minute or the colour changes. Both bitmaps are built from the
' subsolar point returned by CalculateSolarData. The mask shades each pixel by
' CalculateTwilightFactor, while the contour bitmap traces circles of constant solar elevation
' around that point. The cache is shared state behind one lock, and the bitmaps are stretched
' linearly over the map rectangle (longitude −180..180 left to right, latitude 90..−90 top to
' bottom).
Imports System.Runtime.InteropServices

Public Class GreylineDrawer
    ''' <summary>
    ''' Mask resolution gives 1440 columns over 360° and 720 rows over 180°, about a quarter degree
    ''' per pixel. CreateSolarElevationContourPath also uses the width as its number of steps around
    ''' each circle.
    ''' </summary>
    Private Const GreylineMaskWidth As Integer = 1440
    Private Const GreylineMaskHeight As Integer = 720

    ''' <summary>
    ''' Guards the key and both cached bitmaps. DrawGreyline2 holds it across both the rebuild and
    ''' the DrawImage calls, so a concurrent rebuild cannot dispose a bitmap that is being drawn.
    ''' </summary>
    Private ReadOnly greylineCacheLock As New Object()
    ''' <summary>
    ''' Holds "minute ticks|ARGB" of the last build. The Nothing mask check, not this empty value,
    ''' is what forces the first build.
    ''' </summary>
    Private cachedGreylineKey As String = String.Empty
    Private cachedGreylineMask As Bitmap
    ''' <summary>
    ''' Depends only on the time, but it is rebuilt together with the mask whenever the key changes,
    ''' including on a colour-only change.
    ''' </summary>
    Private cachedTwilightContours As Bitmap

    ''' <summary>
    ''' Draws the cached mask stretched to imageLocation with size mapWidth×mapHeight, then
    ''' optionally the contours and the legend. viewportBounds only positions the legend. Any
    ''' exception is logged and swallowed, so the caller's paint continues without the overlay.
    ''' </summary>
    Public Sub DrawGreyline2(g As Graphics, mapWidth As Integer, mapHeight As Integer, imageLocation As PointF, greylineColor As Color, Optional viewportBounds As RectangleF = Nothing, Optional showTwilightLines As Boolean = True, Optional showLegend As Boolean = True)
        Try
            Dim currentTime As DateTime
            If Map.simulation Then
                currentTime = GreylineSim.currentUtcTimeSim
            Else
                currentTime = DateTime.UtcNow
            End If

            ' Color.Empty falls back to a translucent default with alpha 128.
            If greylineColor.IsEmpty Then
                greylineColor = Color.FromArgb(128, 61, 59, 92)
            End If

            ' A zero-size map or a fully transparent colour draws nothing and leaves the cache
            ' untouched.
            If mapWidth <= 0 OrElse mapHeight <= 0 OrElse greylineColor.A <= 0 Then
                Exit Sub
            End If

            ' Dropping the seconds means the overlay changes at most once a minute; for example,
            ' 12:34:01 and 12:34:59 share one key and one cached pair.
            Dim currentMinute As New DateTime(currentTime.Year, currentTime.Month, currentTime.Day, currentTime.Hour, currentTime.Minute, 0, DateTimeKind.Utc)
            Dim greylineKey As String = $"{currentMinute.Ticks.ToString(Globalization.CultureInfo.InvariantCulture)}|{greylineColor.ToArgb().ToString(Globalization.CultureInfo.InvariantCulture)}"

            SyncLock greylineCacheLock
                If cachedGreylineMask Is Nothing OrElse Not cachedGreylineKey = greylineKey Then
                    ' Both new bitmaps are built before the old ones are disposed. If either build
                    ' throws, the previous pair and key stay in place and consistent.
                    Dim newGreylineMask = CreateGreylineMask(currentMinute, greylineColor)
                    Dim newTwilightContours = CreateTwilightContourMask(currentMinute)
                    cachedGreylineMask?.Dispose()
                    cachedTwilightContours?.Dispose()
                    cachedGreylineMask = newGreylineMask
                    cachedTwilightContours = newTwilightContours
                    cachedGreylineKey = greylineKey
                End If

                ' The caller's interpolation mode is saved and restored in Finally. Bilinear
                ' filtering smooths the upscaled 1440×720 raster.
                Dim interpolationMode = g.InterpolationMode
                Try
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                    g.DrawImage(cachedGreylineMask, New RectangleF(imageLocation.X, imageLocation.Y, mapWidth, mapHeight))
                    If showTwilightLines AndAlso Not cachedTwilightContours Is Nothing Then
                        g.DrawImage(cachedTwilightContours, New RectangleF(imageLocation.X, imageLocation.Y, mapWidth, mapHeight))
                    End If
                Finally
                    g.InterpolationMode = interpolationMode
                End Try
            End SyncLock

            ' A default RectangleF (the Nothing argument) has zero size, so the legend falls back
            ' to the map rectangle.
            If viewportBounds.Width <= 0 OrElse viewportBounds.Height <= 0 Then
                viewportBounds = New RectangleF(imageLocation.X, imageLocation.Y, mapWidth, mapHeight)
            End If
            If showTwilightLines AndAlso showLegend Then
                DrawGreylineLegend(g, viewportBounds)
            End If
        Catch ex As Exception
            Logger.WriteDebug("GreylineDrawer - DrawGreyline2: Error ex=" & ex.Message, LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Older approach: it samples 360 terminator points, fills a polygon from the curve to one map
    ''' edge, then strokes a 19.9-pixel translucent band along the curve. The time used is 15
    ''' minutes after now.
    ''' </summary>
    Private Sub DrawGreyline2Legacy(g As Graphics, mapWidth As Integer, mapHeight As Integer, imageLocation As PointF, greylineColor As Color)
        Try
            Dim antialias As Boolean = True
            Dim currentTime As DateTime
            If Map.simulation Then
                currentTime = GreylineSim.currentUtcTimeSim
            Else
                currentTime = DateTime.UtcNow
            End If
            currentTime = currentTime.AddMinutes(15)
            If greylineColor = Nothing Then greylineColor = Color.FromArgb(128, 61, 59, 92)
            Dim strongGreyline As Color = Color.FromArgb(70, greylineColor.R, greylineColor.G, greylineColor.B)
            Dim points As Integer = 360
            ' Sized points+1, which is 361 elements. The loop fills indexes 0..359, and the extra
            ' slot is set before DrawCurve.
            Dim controlPoints(points) As PointF
            Dim dayOfYear As Double = currentTime.DayOfYear + (currentTime.Hour - 12) / 24.0
            Dim solarDeclination As Double = 23.44 * Math.Cos((2 * Math.PI) * (dayOfYear + 10) / 365.25)

            For i As Integer = 0 To points - 1
                Dim longitude As Double = (-180.0 + (360.0 / points) * i)
                Dim solarHourAngle As Double = (currentTime.Hour + (currentTime.Minute / 60.0) + (longitude / 15.0) - 12) * 15.0
                ' Solves tan(latitude) = −cos(hourAngle) / tan(declination) for the latitude where
                ' the sun is on the horizon at this longitude.
                Dim terminatorLatitude As Double = -Math.Atan(-Math.Cos(solarHourAngle * Math.PI / 180) / Math.Tan(solarDeclination * Math.PI / 180)) * 180.0 / Math.PI
                ' Linear projection: longitude −180 maps to imageLocation.X, and 0 maps to the
                ' middle; for example, x = 720 on a 1440-wide map.
                Dim x As Single = CSng((longitude + 180) * (mapWidth / 360)) + imageLocation.X
                Dim y As Single = CSng((90.0 - terminatorLatitude) * (mapHeight / 180)) + imageLocation.Y
                controlPoints(i) = New PointF(x, y)
            Next
            If antialias = True Then
                Dim darkBrush As Brush = New SolidBrush(greylineColor)
                ' The polygon has two leading corners, 360 curve points and two trailing corners,
                ' which is 364 vertices.
                Dim vertices((points + 2) + 1) As PointF
                ' The sign of the declination picks which map edge closes the polygon: the top (y
                ' = 0) with a −10 offset, or the bottom with +10.
                If solarDeclination >= 0 Then
                    ' Passing Length−1 (360) keeps the still-unset final slot out of the inflated
                    ' curve.
                    Dim inflatedCurve() As PointF = InflateCurve(controlPoints, -10, controlPoints.Length - 1)
                    vertices(0) = New PointF(0, 0)
                    vertices(1) = New PointF(0, inflatedCurve(0).Y)
                    For i As Integer = 0 To points - 1
                        vertices(i + 2) = New PointF(inflatedCurve(i).X, inflatedCurve(i).Y)
                    Next
                    vertices(points + 2) = New PointF(mapWidth, vertices((points - 1) + 2).Y)
                    vertices((points + 2) + 1) = New PointF(mapWidth, 0)
                Else
                    Dim inflatedCurve() As PointF = InflateCurve(controlPoints, 10, controlPoints.Length - 1)
                    vertices(0) = New PointF(0, mapHeight)
                    vertices(1) = New PointF(0, inflatedCurve(0).Y)
                    For i As Integer = 0 To points - 1
                        vertices(i + 2) = New PointF(inflatedCurve(i).X, inflatedCurve(i).Y)
                    Next
                    vertices(points + 2) = New PointF(mapWidth, vertices((points - 1) + 2).Y)
                    vertices((points + 2) + 1) = New PointF(mapWidth, mapHeight)
                End If
                g.FillPolygon(darkBrush, vertices)
            End If
            Dim strongerPen As Pen = New Pen(strongGreyline, 19.9F)
            ' The last slot extends the curve to the right map edge at the same Y as the last
            ' sample.
            controlPoints(points) = New PointF(mapWidth, controlPoints(points - 1).Y)
            g.DrawCurve(strongerPen, controlPoints)
            strongerPen.Dispose()
        Catch ex As Exception
            Logger.WriteDebug("GreylineDrawer - DrawGreyline2: Error ex=" & ex.Message, LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' For each pixel, computes sin(solar elevation) = sin(lat)·sin(δ) + cos(lat)·cos(δ)·cos(H).
    ''' Here δ is the subsolar latitude and H is the longitude difference from the subsolar point.
    ''' </summary>
    Private Function CreateGreylineMask(utcTime As DateTime, overlayColor As Color) As Bitmap
        Dim solarData = CalculateSolarData(utcTime)
        Dim sinSubsolarLatitude As Double = Math.Sin(solarData.latitude)
        Dim cosSubsolarLatitude As Double = Math.Cos(solarData.latitude)
        ' The hour angle depends only on the column, so its cosine is computed once per column
        ' instead of once per pixel.
        Dim hourAngleCosines(GreylineMaskWidth - 1) As Double

        For x As Integer = 0 To GreylineMaskWidth - 1
            ' Dividing by Width−1 makes x = 0 map to exactly −180° and x = 1439 to +180°.
            ' NormalizeLongitude wraps the difference into −180..180, and cos is even, so the sign
            ' of H does not matter.
            Dim hourAngle As Double = DegreesToRadians(NormalizeLongitude(-180.0 + (x * 360.0 / (GreylineMaskWidth - 1)) - solarData.longitude))
            hourAngleCosines(x) = Math.Cos(hourAngle)
        Next

        Dim mask As New Bitmap(GreylineMaskWidth, GreylineMaskHeight, Imaging.PixelFormat.Format32bppArgb)
        Dim rect As New Rectangle(0, 0, GreylineMaskWidth, GreylineMaskHeight)
        Dim maskData As Imaging.BitmapData = mask.LockBits(rect, Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)

        Try
            ' A new managed array is zero-filled, so pixels skipped by Continue For stay fully
            ' transparent after the copy.
            Dim pixels(Math.Abs(maskData.Stride) * GreylineMaskHeight - 1) As Byte

            For y As Integer = 0 To GreylineMaskHeight - 1
                ' Row 0 is latitude 90° and row 719 is −90°, again spanning the full range with
                ' Height−1.
                Dim latitude As Double = DegreesToRadians(90.0 - (y * 180.0 / (GreylineMaskHeight - 1)))
                Dim sinLatitude As Double = Math.Sin(latitude)
                Dim cosLatitude As Double = Math.Cos(latitude)
                Dim rowOffset As Integer = y * maskData.Stride

                For x As Integer = 0 To GreylineMaskWidth - 1
                    Dim sinSolarElevation As Double = sinLatitude * sinSubsolarLatitude + cosLatitude * cosSubsolarLatitude * hourAngleCosines(x)
                    Dim twilightFactor As Double = CalculateTwilightFactor(sinSolarElevation)
                    ' Scales the colour's own alpha; for example, alpha 128 × factor 0.35 = 44.8,
                    ' which rounds to 45.
                    Dim alpha As Integer = CInt(overlayColor.A * twilightFactor)
                    If alpha <= 0 Then Continue For

                    ' Format32bppArgb stores each pixel in memory as B, G, R, A, which is the
                    ' order written below.
                    Dim pixelOffset As Integer = rowOffset + x * 4
                    pixels(pixelOffset) = overlayColor.B
                    pixels(pixelOffset + 1) = overlayColor.G
                    pixels(pixelOffset + 2) = overlayColor.R
                    pixels(pixelOffset + 3) = CByte(Math.Min(255, alpha))
                Next
            Next

            ' One bulk copy into the locked bits. UnlockBits runs in Finally even if the copy
            ' throws.
            Marshal.Copy(pixels, 0, maskData.Scan0, pixels.Length)
        Finally
            mask.UnlockBits(maskData)
        End Try

        ' The caller owns the returned bitmap. DrawGreyline2 disposes it when it is replaced.
        Return mask
    End Function

    ''' <summary>
    ''' Starts from a fully transparent bitmap, so only the contour strokes show when it is drawn
    ''' over the mask.
    ''' </summary>
    Private Function CreateTwilightContourMask(utcTime As DateTime) As Bitmap
        Dim solarData = CalculateSolarData(utcTime)
        Dim mask As New Bitmap(GreylineMaskWidth, GreylineMaskHeight, Imaging.PixelFormat.Format32bppArgb)
        DrawTwilightContours(mask, solarData.latitude, solarData.longitude)
        Return mask
    End Function

    Private Sub DrawTwilightContours(bitmap As Bitmap, subsolarLatitudeRadians As Double, subsolarLongitudeDegrees As Double)
        ' Angles and dash styles pair up by index. Index 0, the terminator, gets the heavier pen
        ' in DrawContourPath.
        Dim contourAngles() As Double = {0.0, -6.0, -12.0, -18.0}
        Dim contourDashStyles() As Drawing2D.DashStyle = {Drawing2D.DashStyle.Solid, Drawing2D.DashStyle.Dash, Drawing2D.DashStyle.DashDot, Drawing2D.DashStyle.Dot}

        Using graphics As Graphics = Graphics.FromImage(bitmap)
            graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

            For i As Integer = 0 To contourAngles.Length - 1
                Using contourPath As Drawing2D.GraphicsPath = CreateSolarElevationContourPath(contourAngles(i), subsolarLatitudeRadians, subsolarLongitudeDegrees, bitmap.Width, bitmap.Height)
                    DrawContourPath(graphics, contourPath, contourDashStyles(i), i = 0)
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Points where the sun stands at a given elevation lie on a circle of angular radius 90° −
    ''' elevation around the subsolar point. The loop walks the azimuth from 0 to 2π inclusive (1441
    ''' samples), so the circle closes on itself.
    ''' </summary>
    Private Function CreateSolarElevationContourPath(solarElevationDegrees As Double, subsolarLatitudeRadians As Double, subsolarLongitudeDegrees As Double, width As Integer, height As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim targetColatitudeRadians As Double = DegreesToRadians(90.0 - solarElevationDegrees)
        Dim sinSubsolarLatitude As Double = Math.Sin(subsolarLatitudeRadians)
        Dim cosSubsolarLatitude As Double = Math.Cos(subsolarLatitudeRadians)
        Dim sinTargetColatitude As Double = Math.Sin(targetColatitudeRadians)
        Dim cosTargetColatitude As Double = Math.Cos(targetColatitudeRadians)
        Dim subsolarLongitudeRadians As Double = DegreesToRadians(subsolarLongitudeDegrees)
        Dim previousPoint As PointF = Nothing
        Dim previousPointAvailable As Boolean = False

        For i As Integer = 0 To GreylineMaskWidth
            Dim azimuthAngle As Double = (2.0 * Math.PI * i) / GreylineMaskWidth
            ' Spherical destination formula for latitude: sin φ = sin φs·cos r + cos φs·sin
            ' r·cos(azimuth), where r is the target colatitude.
            Dim latitudeRadians As Double = Math.Asin(sinSubsolarLatitude * cosTargetColatitude + cosSubsolarLatitude * sinTargetColatitude * Math.Cos(azimuthAngle))
            ' Atan2 gives the longitude offset from the subsolar meridian with the correct
            ' quadrant. The result is normalised below.
            Dim longitudeRadians As Double = subsolarLongitudeRadians + Math.Atan2(Math.Sin(azimuthAngle) * sinTargetColatitude * cosSubsolarLatitude, cosTargetColatitude - sinSubsolarLatitude * Math.Sin(latitudeRadians))
            Dim latitudeDegrees As Double = latitudeRadians * 180.0 / Math.PI
            Dim longitudeDegrees As Double = NormalizeLongitude(longitudeRadians * 180.0 / Math.PI)
            ' Uses the same (width−1)/(height−1) scaling as the mask, so the lines align with the
            ' shading.
            Dim point As New PointF(CSng((longitudeDegrees + 180.0) / 360.0 * (width - 1)), CSng((90.0 - latitudeDegrees) / 180.0 * (height - 1)))

            ' A jump of more than half the width means the circle crossed the ±180° seam. A new
            ' figure starts instead of a line across the whole map, and the first point also only
            ' starts a figure.
            If previousPointAvailable AndAlso Math.Abs(point.X - previousPoint.X) <= width / 2.0F Then
                path.AddLine(previousPoint, point)
            Else
                path.StartFigure()
            End If

            previousPoint = point
            previousPointAvailable = True
        Next

        Return path
    End Function

    Private Sub DrawContourPath(graphics As Graphics, path As Drawing2D.GraphicsPath, dashStyle As Drawing2D.DashStyle, isTerminator As Boolean)
        Dim isDotted As Boolean = dashStyle = Drawing2D.DashStyle.Dot
        Dim penWidth As Single = If(isTerminator, 1.4F, If(isDotted, 1.2F, 1.0F))
        Dim lineAlpha As Integer = If(isTerminator, 175, If(isDotted, 210, 150))

        Using shadowPen As New Pen(Color.FromArgb(If(isDotted, 125, 90), 0, 0, 0), penWidth + 1.0F)
            Using contourPen As New Pen(Color.FromArgb(lineAlpha, 245, 245, 235), penWidth)
                ConfigureContourPen(shadowPen, dashStyle)
                ConfigureContourPen(contourPen, dashStyle)
                graphics.DrawPath(shadowPen, path)
                graphics.DrawPath(contourPen, path)
            End Using
        End Using
    End Sub

    Private Sub ConfigureContourPen(pen As Pen, dashStyle As Drawing2D.DashStyle)
        pen.DashStyle = dashStyle
        pen.DashCap = Drawing2D.DashCap.Round
        pen.StartCap = Drawing2D.LineCap.Round
        pen.EndCap = Drawing2D.LineCap.Round
        pen.LineJoin = Drawing2D.LineJoin.Round
    End Sub

    ''' <summary>
    ''' Scale is the viewport width over 1440, clamped to 0.9..1.5; for example, 1920 gives 1.333
    ''' and 800 gives 0.9. The panel sits in the bottom-right corner, inset by the margin. Pen
    ''' widths follow DrawContourPath, with slightly higher alphas.
    ''' </summary>
    Private Sub DrawGreylineLegend(graphics As Graphics, viewportBounds As RectangleF)
        Dim dashStyles() As Drawing2D.DashStyle = {Drawing2D.DashStyle.Solid, Drawing2D.DashStyle.Dash, Drawing2D.DashStyle.DashDot, Drawing2D.DashStyle.Dot}
        Dim scale As Single = CSng(Math.Max(0.9, Math.Min(1.5, viewportBounds.Width / 1440.0)))
        Dim panelWidth As Single = 244 * scale
        Dim panelHeight As Single = 132 * scale
        Dim margin As Single = 12 * scale
        Dim rowHeight As Single = 22 * scale
        Dim panelX As Single = viewportBounds.Right - panelWidth - margin
        Dim panelY As Single = viewportBounds.Bottom - panelHeight - margin
        Dim panelRect As New RectangleF(panelX, panelY, panelWidth, panelHeight)
        Dim labels() As String = {"Day/Night   0°", "Civil twilight   -6°", "Nautical twilight   -12°", "Astronomical twilight   -18°"}
        Dim textHint = graphics.TextRenderingHint

        ' The previous text hint is restored in Finally even if drawing throws.
        graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Try
            Using backgroundBrush As New SolidBrush(Color.FromArgb(205, 18, 23, 28))
                Using borderPen As New Pen(Color.FromArgb(175, 225, 225, 220), 1.0F)
                    Using titleFont As New Font("Segoe UI", 10.5F * scale, FontStyle.Bold, GraphicsUnit.Point)
                        Using labelFont As New Font("Segoe UI", 9.5F * scale, FontStyle.Regular, GraphicsUnit.Point)
                            Using textBrush As New SolidBrush(Color.FromArgb(250, 250, 250, 246))
                                graphics.FillRectangle(backgroundBrush, panelRect)
                                graphics.DrawRectangle(borderPen, panelRect.X, panelRect.Y, panelRect.Width, panelRect.Height)
                                graphics.DrawString("Greyline", titleFont, textBrush, panelX + 10 * scale, panelY + 6 * scale)

                                For i As Integer = 0 To labels.Length - 1
                                    ' Rows start 34 scaled units below the panel top, 22 apart.
                                    ' Each sample line runs from x+10 to x+64 at 8 units below the
                                    ' row top, and the label starts at x+74.
                                    Dim rowY As Single = panelY + 34 * scale + i * rowHeight
                                    Dim sampleY As Single = rowY + 8 * scale
                                    Dim isDay As Boolean = i = 0
                                    Dim isAstronomicalTwilight As Boolean = i = dashStyles.Length - 1
                                    Dim penWidth As Single = (If(isDay, 1.4F, If(isAstronomicalTwilight, 1.2F, 1.0F))) * scale
                                    Dim lineAlpha As Integer = If(isDay, 190, If(isAstronomicalTwilight, 220, 165))
                                    Dim shadowAlpha As Integer = If(isAstronomicalTwilight, 135, 100)

                                    Using shadowPen As New Pen(Color.FromArgb(shadowAlpha, 0, 0, 0), penWidth + scale)
                                        Using contourPen As New Pen(Color.FromArgb(lineAlpha, 245, 245, 235), penWidth)
                                            ConfigureContourPen(shadowPen, dashStyles(i))
                                            ConfigureContourPen(contourPen, dashStyles(i))
                                            graphics.DrawLine(shadowPen, panelX + 10 * scale, sampleY, panelX + 64 * scale, sampleY)
                                            graphics.DrawLine(contourPen, panelX + 10 * scale, sampleY, panelX + 64 * scale, sampleY)
                                        End Using
                                    End Using

                                    graphics.DrawString(labels(i), labelFont, textBrush, panelX + 74 * scale, rowY)
                                Next
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        Finally
            graphics.TextRenderingHint = textHint
        End Try
    End Sub

    ''' <summary>
    ''' Returns the subsolar latitude (the declination) in radians but the longitude in degrees;
    ''' callers depend on this mixed pairing. The fractional year is an angle in radians, and
    ''' Fourier series in it give the equation of time in minutes and the declination in radians.
    ''' </summary>
    Private Shared Function CalculateSolarData(utcTime As DateTime) As (latitude As Double, longitude As Double)
        Dim daysInYear As Double = If(DateTime.IsLeapYear(utcTime.Year), 366.0, 365.0)
        Dim fractionalHour As Double = utcTime.Hour + utcTime.Minute / 60.0 + utcTime.Second / 3600.0
        Dim fractionalYear As Double = (2.0 * Math.PI / daysInYear) * ((utcTime.DayOfYear - 1) + (fractionalHour - 12.0) / 24.0)
        Dim equationOfTime As Double = 229.18 * (0.000075 +
                0.001868 * Math.Cos(fractionalYear) -
                0.032077 * Math.Sin(fractionalYear) -
                0.014615 * Math.Cos(2.0 * fractionalYear) -
                0.040849 * Math.Sin(2.0 * fractionalYear))
        Dim declination As Double = 0.006918 -
                0.399912 * Math.Cos(fractionalYear) +
                0.070257 * Math.Sin(fractionalYear) -
                0.006758 * Math.Cos(2.0 * fractionalYear) +
                0.000907 * Math.Sin(2.0 * fractionalYear) -
                0.002697 * Math.Cos(3.0 * fractionalYear) +
                0.00148 * Math.Sin(3.0 * fractionalYear)
        Dim minutesOfDay As Double = utcTime.Hour * 60.0 + utcTime.Minute + utcTime.Second / 60.0
        ' The sun moves 0.25° per minute. With a zero equation of time, 12:00 UTC gives (720 −
        ' 720)/4 = 0°, and 18:00 UTC gives (720 − 1080)/4 = −90°.
        Dim subsolarLongitude As Double = NormalizeLongitude((720.0 - minutesOfDay - equationOfTime) / 4.0)

        Return (declination, subsolarLongitude)
    End Function

    ''' <summary>
    ''' Piecewise darkness: 0 in daylight, rising to 0.35 at −6°, to 0.65 at −12°, and to 1.0 at
    ''' −18° and below. Each band is eased with SmoothStep and meets the next at its boundary. Sines
    ''' can be compared directly because sine increases over −90..90.
    ''' </summary>
    Private Shared Function CalculateTwilightFactor(sinSolarElevation As Double) As Double
        Dim civilTwilight As Double = Math.Sin(DegreesToRadians(-6.0))
        Dim nauticalTwilight As Double = Math.Sin(DegreesToRadians(-12.0))
        Dim astronomicalTwilight As Double = Math.Sin(DegreesToRadians(-18.0))

        If sinSolarElevation >= 0.0 Then
            Return 0.0
        ElseIf sinSolarElevation >= civilTwilight Then
            Return 0.35 * SmoothStep((0.0 - sinSolarElevation) / (0.0 - civilTwilight))
        ElseIf sinSolarElevation >= nauticalTwilight Then
            Return 0.35 + 0.3 * SmoothStep((civilTwilight - sinSolarElevation) / (civilTwilight - nauticalTwilight))
        ElseIf sinSolarElevation >= astronomicalTwilight Then
            Return 0.65 + 0.35 * SmoothStep((nauticalTwilight - sinSolarElevation) / (nauticalTwilight - astronomicalTwilight))
        Else
            Return 1.0
        End If
    End Function

    ''' <summary>
    ''' Clamps to 0..1 and applies 3t² − 2t³; for example, 0.5 gives 0.5 and 0.25 gives 0.15625.
    ''' </summary>
    Private Shared Function SmoothStep(value As Double) As Double
        Dim clamped As Double = Math.Max(0.0, Math.Min(1.0, value))
        Return clamped * clamped * (3.0 - 2.0 * clamped)
    End Function

    Private Shared Function DegreesToRadians(degrees As Double) As Double
        Return degrees * Math.PI / 180.0
    End Function

    ''' <summary>
    ''' VB Mod keeps the dividend's sign, so negatives are lifted by 360. For example, −190 gives
    ''' −10, then 350, then 170. An input of +180 comes back as −180.
    ''' </summary>
    Private Shared Function NormalizeLongitude(longitude As Double) As Double
        Dim normalized As Double = (longitude + 180.0) Mod 360.0

        If normalized < 0.0 Then
            normalized += 360.0
        End If

        Return normalized - 180.0
    End Function

    ''' <summary>
    ''' Shifts each segment by offset along its normal (−dy, dx). Each later segment overwrites its
    ''' shared start point, so every point except the last takes the normal of the segment beginning
    ''' at it. Zero-length segments copy points unshifted. A count below 2 returns the input array
    ''' itself, and an error is logged and returns Nothing.
    ''' </summary>
    Public Function InflateCurve(points As PointF(), offset As Single, count As Integer) As PointF()
        Try
            If count < 2 Then
                Return points
            End If

            Dim shiftedPoints(count - 1) As PointF
            Dim dx As Single
            Dim dy As Single
            Dim distance As Single
            Dim normalX As Single
            Dim normalY As Single
            For i As Integer = 0 To count - 2
                dx = points(i + 1).X - points(i).X
                dy = points(i + 1).Y - points(i).Y
                distance = CSng(Math.Sqrt(dx * dx + dy * dy))
                If distance = 0.0F Then
                    shiftedPoints(i) = points(i)
                    shiftedPoints(i + 1) = points(i + 1)
                    Continue For
                End If
                dx /= distance
                dy /= distance
                normalX = -dy * offset
                normalY = dx * offset
                shiftedPoints(i) = New PointF(points(i).X + normalX, points(i).Y + normalY)
                shiftedPoints(i + 1) = New PointF(points(i + 1).X + normalX, points(i + 1).Y + normalY)
            Next
            Return shiftedPoints
        Catch ex As Exception
            Logger.WriteDebug("GreylineDrawer - InflateCurve: Error ex=" & ex.Message, LogLevel.Error)
            Return Nothing
        End Try
    End Function
End Class
