' Draws the map overlays for the ISS, sun, moon and clock onto a Graphics passed in by the form's
' paint code, and handles the menu items that switch the ISS layers and autostart.
' DrawISSPredictedCourse writes the forecast into predictedPositionsWithTime, and DrawISSPosition,
' DrawISSForWebServer and DrawPredictedTimeOnCourse read whatever an earlier call stored there;
' until a forecast exists they fall back to plain latitude/longitude text or return early.
' Geographic positions become pixels through ConvertLatLonToXY with originalImageSize and
' imageZoomFactor, except in DrawISSForWebServer, which fixes the zoom at 1.0. The timer handlers
' only invalidate the form and leave the drawing to the paint pass.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Partial Public Class Map
    Inherits System.Windows.Forms.Form




    ''' <summary>
    ''' Set True by the simulation menu item; while True, DrawSunPosition and DrawMoonPosition take
    ''' their time from GreylineSim.currentUtcTimeSim instead of the system clock.
    ''' </summary>
    Public simulation As Boolean

    ''' <summary>
    ''' Latest list from ISSManager.PredictFuturePositions; it stays Nothing until a prediction with
    ''' at least two points is stored. The label code reads element 0 as the current look angles and
    ''' distance.
    ''' </summary>
    Private predictedPositionsWithTime As List(Of (Latitude As Double, Longitude As Double, Time As DateTime, IsVisible As Boolean, Azimuth As Double, Elevation As Double, Distance As Double))



    ''' <summary>
    ''' Flips the Map/Autostart INI value between "1" and "0" and keeps the menu colour and the
    ''' autostart field in step. Any stored value other than "1", including an empty read, counts as
    ''' off, so the next click turns it on.
    ''' </summary>
    Private Sub TSMenuItemAutostart_Click(sender As Object, e As EventArgs) Handles TSMenuItemAutostart.Click
        If INI_ReadValueFromFile("Map", "Autostart", "", Form1.inifile) = "1" Then
            INI_WriteValueToFile("Map", "Autostart", "0", Form1.inifile)
            TSMenuItemAutostart.BackColor = Color.FromArgb(50, 65, 75)
            autostart = False
        Else
            INI_WriteValueToFile("Map", "Autostart", "1", Form1.inifile)
            TSMenuItemAutostart.BackColor = Color.CadetBlue
            autostart = True
        End If
    End Sub

    ''' <summary>
    ''' Works as a master switch: a click turns all three layers off only when all three are on. Any
    ''' mixed state, for example location on and course off, turns all three on.
    ''' </summary>
    Private Sub TSMenuISSAll_Click(sender As Object, e As EventArgs) Handles TSMenuISSAll.Click
        If ShowISSLocation AndAlso ShowISSCourse AndAlso ShowISSVisibility Then
            ShowISSLocation = False
            ShowISSCourse = False
            ShowISSVisibility = False

        Else
            ShowISSLocation = True
            ShowISSCourse = True
            ShowISSVisibility = True

        End If
    End Sub

    Private Sub TSMenuISSLocation_Click(sender As Object, e As EventArgs) Handles TSMenuISSLocation.Click
        ShowISSLocation = Not ShowISSLocation
    End Sub

    Private Sub TSMenuISSCourse_Click(sender As Object, e As EventArgs) Handles TSMenuISSCourse.Click
        ShowISSCourse = Not ShowISSCourse
    End Sub

    Private Sub TSMenuISSVisibility_Click(sender As Object, e As EventArgs) Handles TSMenuISSVisibility.Click
        ShowISSVisibility = Not ShowISSVisibility
    End Sub


    ''' <summary>
    ''' Turns on simulated time and opens GreylineSim. The sun and moon then follow its clock, while
    ''' DrawTime still shows the real time.
    ''' </summary>
    Private Sub TSMenuItemSim_Click(sender As Object, e As EventArgs) Handles TSMenuItemSim.Click
        simulation = True
        GreylineSim.Show()

    End Sub
    Private Sub lblResetzoom_Click(sender As Object, e As EventArgs) Handles lblResetzoom.Click
        ResetZoom()
    End Sub

    ''' <summary>
    ''' Returns to the minimum zoom and hides the reset label. It then runs the form's resize
    ''' handling with the new zoom before Invalidate queues a repaint.
    ''' </summary>
    Private Sub ResetZoom()
        imageZoomFactor = minZoomFactor
        lblResetzoom.Visible = False
        OnResize(EventArgs.Empty)
        Invalidate()
    End Sub
    ''' <summary>
    ''' Only queues a repaint. Positions and labels are recomputed inside the paint pass.
    ''' </summary>
    Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles TimerRefresh.Tick
        Invalidate()
    End Sub
    ''' <summary>
    ''' Draws the ISS icon over a shadow copy offset 5 px down and right, then a silver label below
    ''' it with a 1 px black shadow. With a forecast of more than one point the label shows
    ''' distance, position, look angles, altitude and speed; otherwise it shows only latitude and
    ''' longitude.
    ''' </summary>
    Public Sub DrawISSPosition(g As Graphics)
        Dim ISSCoord = Form1.ISSManager.GetISSPosition()
        If ISSCoord.Latitude <> 999 OrElse ISSCoord.Longitude <> 999 Then
            Dim imageWidth As Integer = ISSImage.Width

            Dim imageHeight As Integer = ISSImage.Height
            Dim ISSScrCenter As Point = ConvertLatLonToXY(ISSCoord.Latitude, ISSCoord.Longitude, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            ' Centres the icon on the projected point. For example, an icon 40 px wide and tall at
            ' screen point (300,200) gets its top-left corner at (280,180).
            Dim ISSBoundingBox As New Point(ISSScrCenter.X - imageWidth \ 2, ISSScrCenter.Y - imageHeight \ 2)
            Dim ISSBoundingBoxShadow As New Point(ISSScrCenter.X - imageWidth \ 2 + 5, ISSScrCenter.Y - imageHeight \ 2 + 5)     ' draw shadow of ISS

            g.DrawImage(ISSImageShadow, New Rectangle(ISSBoundingBoxShadow, New Size(imageWidth, imageHeight)))
            g.DrawImage(ISSImage, New Rectangle(ISSBoundingBox, New Size(imageWidth, imageHeight)))

            Dim trackingText As String

            Dim predictedPositions = predictedPositionsWithTime
            ' Needs more than one entry here, while DrawISSForWebServer accepts one. Element 0
            ' supplies AZ, EL and distance, and the position comes from GetISSPosition.
            If predictedPositions IsNot Nothing AndAlso predictedPositions.Count > 1 Then
                Dim latitude As String = String.Format(CultureInfo.InvariantCulture, "{0:F2}", ISSCoord.Latitude)
                Dim longitude As String = String.Format(CultureInfo.InvariantCulture, "{0:F2}", ISSCoord.Longitude)
                Dim az As String = String.Format(CultureInfo.InvariantCulture, "{0:F1}", predictedPositions(0).Azimuth)
                Dim el As String = String.Format(CultureInfo.InvariantCulture, "{0:F1}", predictedPositions(0).Elevation)
                Dim distance As String = String.Format(CultureInfo.InvariantCulture, "{0:F0}", predictedPositions(0).Distance)

                ' Item1 is shown as speed and Item2 as altitude. CInt uses banker's rounding, so
                ' an altitude of 420.5 displays as 420.
                Dim velocityData = Form1.ISSManager.CalculateVelocityFromTle()
                Dim speed As Double = velocityData.Item1
                Dim altitudeRounded As Integer = CInt(velocityData.Item2)

                Dim distanceLine As String = $"ISS (Dist: {distance} km)" & vbNewLine
                Dim posLine As String = $"Lat: {latitude} Lon: {longitude}" & vbNewLine
                Dim lookLine As String = $"AZ: {az} EL: {el}" & vbNewLine

                Dim altitudeLine = $"Altitude: {altitudeRounded} km" & vbNewLine

                Dim speedLine As String = $"Speed: {speed} km/h"
                trackingText = distanceLine & posLine & lookLine & altitudeLine & speedLine
            Else
                Dim lat As Double = ISSCoord.Latitude
                Dim lon As Double = ISSCoord.Longitude
                trackingText = String.Format(CultureInfo.InvariantCulture, "ISS " & vbNewLine & "Lat: {0:F2} " & vbNewLine & "Lon: {1:F2}", lat, lon)
            End If
            ' Calculate text size to keep it within view
            Dim font As New Font("Arial", 8, FontStyle.Bold)
            Dim textBrush As New SolidBrush(Color.Silver)
            Dim textSize As SizeF = g.MeasureString(trackingText, font)
            ' The label starts at the icon's left edge, 5 px below its bottom.
            Dim textPosition As New PointF(CSng(ISSBoundingBox.X), CSng(ISSBoundingBox.Y + imageHeight + 5))

            ' Ensure the text stays within the visible screen area
            Dim screenWidth As Single = ClientSize.Width
            ' Only the right edge is clamped. For example, client width 800 with text 150 px wide
            ' starting at X 700 would end at 850, so X becomes 800 - 150 - 5 = 645.
            If textPosition.X + textSize.Width > screenWidth Then
                textPosition.X = screenWidth - textSize.Width - 5
            End If
            Dim shadowOffset As Integer = 1
            Dim shadowBrush As New SolidBrush(Color.Black)
            Dim shadowPosition As New PointF(textPosition.X + shadowOffset, textPosition.Y + shadowOffset)
            g.DrawString(trackingText, font, shadowBrush, shadowPosition)
            shadowBrush.Dispose()

            ' Draw main text
            textBrush.Dispose()
            textBrush = New SolidBrush(Color.Silver)
            g.DrawString(trackingText, font, textBrush, textPosition)
            textBrush.Dispose()
            font.Dispose()
        End If

    End Sub


    ''' <summary>
    ''' Draws the ISS icon and a shorter label at zoom 1.0, so positions depend only on
    ''' originalImageSize and not on the on-screen zoom. It loads the ISS40 images itself when
    ''' ISSImage is still Nothing, and it applies no edge clamp to the text.
    ''' </summary>
    Public Sub DrawISSForWebServer(g As Graphics)

        ' Just draws the ISS styling and icon
        Dim ISSCoord = Form1.ISSManager.GetISSPosition()

        ' Returns without drawing when either coordinate is 999.
        If ISSCoord.Latitude = 999 OrElse ISSCoord.Longitude = 999 Then
            Exit Sub
        End If

        If ISSImage Is Nothing Then
            ISSImage = My.Resources.ISS40
            ISSImageShadow = My.Resources.ISS40_shadow
        End If

        Dim imageWidth As Integer = ISSImage.Width
        Dim imageHeight As Integer = ISSImage.Height

        Dim ISSCenter As Point = ConvertLatLonToXY(ISSCoord.Latitude, ISSCoord.Longitude,
                                                   originalImageSize.Width, originalImageSize.Height, 1.0)
        Dim ISSBoundingBox As New Point(ISSCenter.X - imageWidth \ 2, ISSCenter.Y - imageHeight \ 2)
        Dim ISSBoundingBoxShadow As New Point(ISSCenter.X - imageWidth \ 2 + 5, ISSCenter.Y - imageHeight \ 2 + 5)

        ' Draw shadow   of ISS
        g.DrawImage(ISSImageShadow, New Rectangle(ISSBoundingBoxShadow, New Size(imageWidth, imageHeight)))
        g.DrawImage(ISSImage, New Rectangle(ISSBoundingBox, New Size(imageWidth, imageHeight)))


        Dim trackingText As String
        Dim predictedPositions = predictedPositionsWithTime

        ' Accepts a single-entry forecast. The label has three lines and leaves out altitude and
        ' speed.
        If predictedPositions IsNot Nothing AndAlso predictedPositions.Count > 0 Then
            Dim latStr = String.Format(CultureInfo.InvariantCulture, "{0:F2}", ISSCoord.Latitude)
            Dim lonStr = String.Format(CultureInfo.InvariantCulture, "{0:F2}", ISSCoord.Longitude)
            Dim azStr = String.Format(CultureInfo.InvariantCulture, "{0:F1}", predictedPositions(0).Azimuth)
            Dim elStr = String.Format(CultureInfo.InvariantCulture, "{0:F1}", predictedPositions(0).Elevation)
            Dim distStr = String.Format(CultureInfo.InvariantCulture, "{0:F0}", predictedPositions(0).Distance)

            trackingText =
            $"ISS ({distStr} km)" & vbNewLine &
            $"Lat:{latStr} Lon:{lonStr}" & vbNewLine &
            $"AZ: {azStr} EL: {elStr}"
        Else
            trackingText = String.Format(CultureInfo.InvariantCulture, "ISS " & vbNewLine & "Lat: {0:F2} " & vbNewLine & "Lon: {1:F2}", ISSCoord.Latitude, ISSCoord.Longitude)
        End If

        Dim textPosition As New PointF(CSng(ISSBoundingBox.X), CSng(ISSBoundingBox.Y + imageHeight + 5))

        ' Using disposes the font and brush even if DrawString throws.
        Using font As New Font("Arial", 7.5F, FontStyle.Bold),
            textBrush As New SolidBrush(Color.Silver)
            g.DrawString(trackingText, font, textBrush, textPosition)
        End Using

    End Sub
    ''' <summary>
    ''' Requests a fresh forecast on each call. When the forecast has at least two points, it is
    ''' stored in predictedPositionsWithTime before drawing, so the hover and label code read the
    ''' same list that was drawn. A shorter forecast leaves the previous list in place.
    ''' </summary>
    Public Sub DrawISSPredictedCourse(g As Graphics)


        ' Calculates and draws the future course of the ISS
        Dim ISSCoord = Form1.ISSManager.GetISSPosition()

        If ISSCoord.Latitude <> 999 AndAlso ISSCoord.Longitude <> 999 Then

            If Form1.ISSManager.TLEDataAvailable Then

                ' Calculate predicted ISS positions
                Dim futurePositions = Form1.ISSManager.PredictFuturePositions(92, 1) ' 92 minutes, 1-minute intervals

                If futurePositions.Count >= 2 Then ' Ensure there are at least two points to draw
                    predictedPositionsWithTime = futurePositions

                    ' The check below treats a negative coordinate as having no previous point. As
                    ' a result, the first position draws nothing and only seeds lastPoint.
                    Dim lastPoint As Point = New Point(-1, -1) ' Initialize outside the screen
                    Dim lastLongitude As Double = Double.NaN

                    For Each pos In predictedPositionsWithTime
                        Dim currentPoint As Point = ConvertLatLonToXY(pos.Latitude, pos.Longitude, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

                        ' Skip drawing lines across the international date line
                        If Not Double.IsNaN(lastLongitude) AndAlso Math.Abs(pos.Longitude - lastLongitude) > 180 Then
                            ' Skip line drawing but update the last point and longitude
                            lastPoint = currentPoint
                            lastLongitude = pos.Longitude
                        Else
                            ' Choose the line style and color based on visibility
                            Dim linePen As Pen
                            ' Each segment takes the style of its end point, so a segment entering
                            ' the visible part is already drawn green.
                            If pos.IsVisible Then
                                linePen = New Pen(Color.LimeGreen, 3) With {.DashStyle = Drawing2D.DashStyle.Solid} ' Green solid line for daylight
                            Else
                                linePen = New Pen(Color.Silver, 2) With {.DashStyle = Drawing2D.DashStyle.DashDotDot} ' Darker dotted line for night
                            End If

                            ' Draw the line segment
                            If lastPoint.X >= 0 AndAlso lastPoint.Y >= 0 Then ' Only draw if lastPoint is valid
                                g.DrawLine(linePen, lastPoint, currentPoint)
                            End If
                            ' A new pen is created and disposed for each segment, because the
                            ' style can change from one point to the next.
                            linePen.Dispose()

                            ' Update lastPoint and lastLongitude for the next iteration
                            lastPoint = currentPoint
                            lastLongitude = pos.Longitude
                        End If
                    Next
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Finds the forecast point nearest the mouse, then draws that point's visibility outline, a
    ''' four-line label with time, distance and look angles, and the red tick. Returns early before
    ''' a forecast exists or while the mouse position equals Point.Empty, which is also (0,0).
    ''' </summary>
    Public Sub DrawPredictedTimeOnCourse(g As Graphics)


        If predictedPositionsWithTime Is Nothing OrElse predictedPositionsWithTime.Count = 0 Then Exit Sub
        If currentMousePosition = Point.Empty Then Exit Sub

        Dim closestPrediction = predictedPositionsWithTime(0)
        Dim initialPointOnMap As Point = ConvertLatLonToXY(closestPrediction.Latitude, closestPrediction.Longitude,
                                                           originalImageSize.Width, originalImageSize.Height,
                                                           imageZoomFactor)

        ' Distances are compared squared, since the square root does not change the order. Seeding
        ' with element 0 and using strict less-than means that on a tie the earlier forecast point
        ' wins.
        Dim minDistance As Double = Math.Pow(currentMousePosition.X - initialPointOnMap.X, 2) + Math.Pow(currentMousePosition.Y - initialPointOnMap.Y, 2)

        For Each prediction In predictedPositionsWithTime
            Dim pointOnMap As Point = ConvertLatLonToXY(prediction.Latitude, prediction.Longitude,
                                                        originalImageSize.Width, originalImageSize.Height,
                                                        imageZoomFactor)
            Dim currentDistance As Double = Math.Pow(currentMousePosition.X - pointOnMap.X, 2) + Math.Pow(currentMousePosition.Y - pointOnMap.Y, 2)

            If currentDistance < minDistance Then
                closestPrediction = prediction
                minDistance = currentDistance
            End If
        Next

        Dim font As New Font("Arial", 8.25, FontStyle.Bold)
        Dim textBrush As Brush
        ' Light green marks a point flagged visible, and yellow marks any other point.
        If closestPrediction.IsVisible Then
            textBrush = New SolidBrush(Color.LightGreen)
        Else
            textBrush = New SolidBrush(Color.Yellow)
        End If
        Dim closestPointOnMap As Point = ConvertLatLonToXY(closestPrediction.Latitude, closestPrediction.Longitude,
                                                         originalImageSize.Width, originalImageSize.Height,
                                                         imageZoomFactor)
        DrawPredictedISSVisibilityOutline(g, closestPrediction.Latitude, closestPrediction.Longitude)

        Dim distance As Double = closestPrediction.Distance
        Dim azimuth As Double = closestPrediction.Azimuth
        Dim elevation As Double = closestPrediction.Elevation


        ' U, T and C are not date format specifiers, so " UTC" is copied literally after the
        ' formatted time.
        Dim PredTimeTextLine As String = "Predicted Time: " & closestPrediction.Time.ToString("HH:mm:ss UTC")
        Dim distanceTextLine As String = "Distance: " & distance.ToString("F0") & " km"
        ' Rounds to two decimals and then formats to one, so 123.456 shows as 123.5. These
        ' ToString calls use the current culture, so the decimal separator may differ from the
        ' invariant labels elsewhere.
        Dim azimuthTextLine As String = "Azimuth: " & Math.Round(azimuth, 2).ToString("F1") & "°"
        Dim elevationTextLine As String = "Elevation: " & Math.Round(elevation, 2).ToString("F1") & "°"

        Dim predictionText As String = PredTimeTextLine & vbNewLine &
                                  distanceTextLine & vbNewLine &
                                  azimuthTextLine & vbNewLine &
                                  elevationTextLine

        Dim textSize As SizeF = g.MeasureString(predictionText, font)
        Dim textPositionX As Integer = closestPointOnMap.X
        Dim textPosition As PointF

        ' Clamped against the form's Width with a 10 px margin. The text is placed 45 px above the
        ' chosen point.
        If textPositionX + textSize.Width > Width Then
            textPositionX = Width - textSize.Width - 10 ' Adjust if text exceeds the right edge
        End If

        textPosition = New PointF(textPositionX, closestPointOnMap.Y - 45)
        Dim shadowBrush As New SolidBrush(Color.Black)
        Dim shadowPosition As PointF = New PointF(textPosition.X + 1, textPosition.Y + 1)
        g.DrawString(predictionText, font, shadowBrush, shadowPosition)
        shadowBrush.Dispose()

        g.DrawString(predictionText, font, textBrush, textPosition)

        Dim pen As New Pen(Color.Red, 1)
        ' A red tick 20 px tall marks the chosen point.
        g.DrawLine(pen, closestPointOnMap.X, closestPointOnMap.Y - 10, closestPointOnMap.X, closestPointOnMap.Y + 10)

        font.Dispose()
        textBrush.Dispose()
        pen.Dispose()

    End Sub

    ''' <summary>
    ''' Draws a dashed gold outline of the area around a forecast point, using the same 2250 km
    ''' radius and 80 points as DrawISSVisibility. Each projected X is shifted by whole world widths
    ''' until it lies within half a world width of the projected centre, so an area straddling the
    ''' ±180 edge stays one connected ring. The ring is then drawn three times, one world width
    ''' left, in place and one right, so any part past an edge also appears on the far side.
    ''' </summary>
    Private Sub DrawPredictedISSVisibilityOutline(g As Graphics, latitude As Double, longitude As Double)
        ' Get the visibility points (in lon/lat space around the point)
        Dim visibilityRadius As Double = 2250 ' Visibility radius in kilometers
        Dim visibilityPoints = Form1.ISSManager.GetISSVisibilityPoints(visibilityRadius, latitude, longitude, 80)
        If visibilityPoints Is Nothing OrElse visibilityPoints.Count < 3 Then Exit Sub

        ' Width of the world in screen pixels (depends on your zoom!)
        Dim worldWidthPx As Single = CSng(originalImageSize.Width * imageZoomFactor)
        ' A zero or negative width would make the unwrapping loops below never finish, so the
        ' method returns here.
        If worldWidthPx <= 0 Then Exit Sub

        ' Project the center once; this is our anchor
        Dim centerPt = ConvertLatLonToXY(latitude, longitude, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

        ' Build the local polygon **anchored to the center**
        Dim shifted As New List(Of PointF)(visibilityPoints.Count + 1)

        For Each pt In visibilityPoints
            Dim raw = ConvertLatLonToXY(pt.Item1, pt.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

            ' Minimal unwrapping relative to the center (no fixed bias)
            Dim X As Single = raw.X
            ' For example, with a world width of 2000 px and centre X 1950, a raw point at X 30 is
            ' 1920 px left of the centre, more than 1000. The second loop therefore moves it to
            ' 2030, just right of the centre.
            While X - centerPt.X > worldWidthPx / 2
                X -= worldWidthPx
            End While
            While centerPt.X - X > worldWidthPx / 2
                X += worldWidthPx
            End While

            shifted.Add(New PointF(X, raw.Y))
        Next

        ' Close the polygon
        shifted.Add(shifted(0))

        ' Draw at three offsets around the sphere: negPad, base, posPad
        Using visibilityPen As New Pen(Color.Gold, 2) With {.DashStyle = Drawing2D.DashStyle.Dash}
            For Each off In {-worldWidthPx, 0, worldWidthPx}
                ' Each pass builds a new shifted array. DrawLines joins the points in order, and
                ' the repeated first point closes the ring.
                Dim drawPts As PointF() = shifted.Select(Function(p) New PointF(p.X + off, p.Y)).ToArray()
                g.DrawLines(visibilityPen, drawPts)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Tells whether the mouse lies within tolerance pixels of the segment p1–p2, not of the
    ''' infinite line. The mouse is projected onto the segment as parameter t, and t is clamped to
    ''' [0,1] so points beyond an end measure to that end. For example, p1 (0,0), p2 (10,0) and
    ''' mouse (15,3) give t = 150/100 = 1.5, clamped to 1; the closest point is (10,0) and the
    ''' distance is √34 ≈ 5.83.
    ''' </summary>
    Private Function IsMouseNearLine(p1 As Point, p2 As Point, mouse As Point, tolerance As Integer) As Boolean

        Dim dx As Double = p2.X - p1.X
        Dim dy As Double = p2.Y - p1.Y
        Dim lengthSquared As Double = dx * dx + dy * dy
        ' A zero-length segment would divide by zero below, so this case falls back to the plain
        ' distance to p1.
        If lengthSquared = 0 Then
            Return Math.Sqrt(Math.Pow(mouse.X - p1.X, 2) + Math.Pow(mouse.Y - p1.Y, 2)) <= tolerance
        End If

        Dim t As Double = ((mouse.X - p1.X) * dx + (mouse.Y - p1.Y) * dy) / lengthSquared
        t = Math.Max(0, Math.Min(1, t))
        Dim closestX As Double = p1.X + t * dx
        Dim closestY As Double = p1.Y + t * dy
        Dim distance As Double = Math.Sqrt((mouse.X - closestX) ^ 2 + (mouse.Y - closestY) ^ 2)
        Return distance <= tolerance
    End Function

    ''' <summary>
    ''' Draws the sun icon at the position GetSunGeographicPosition returns for the real or
    ''' simulated UTC time, reading Item1 as latitude and Item2 as longitude. When MySunWeather has
    ''' data, it prints the SFI, A, K and forecast values in orange beside the icon.
    ''' </summary>
    Private Sub DrawSunPosition(g As Graphics)

        Dim datetimeUTC As DateTime = DateTime.UtcNow
        If simulation Then datetimeUTC = GreylineSim.currentUtcTimeSim

        Dim sunPosition = SunPositionModule.GetSunGeographicPosition(datetimeUTC)

        ' Draw the sun at the calculated position
        Dim posOnMap As Point = ConvertLatLonToXY(sunPosition.Item1, sunPosition.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
        Dim sunImageWidth As Integer = sunImg.Width
        Dim sunImageHeight As Integer = sunImg.Height
        Dim sunBoundingBox As New Point(posOnMap.X - sunImageWidth \ 2, posOnMap.Y - sunImageHeight \ 2)

        ' Draw the sun image at the calculated position
        g.DrawImage(sunImg, sunBoundingBox)

        Dim w As SunWeather = Form1.Current.MySunWeather
        If w IsNot Nothing AndAlso w.HasData Then


            Dim infoText As String =
         $"SFI: {w.SFI}" & vbNewLine &
         $"A: {w.A}" & vbNewLine &
         $"K: {w.K}" & vbNewLine &
         $"FC: {w.Forecast}"

            ' Font & colors
            Using font As New Font("Arial", 8.5, FontStyle.Bold)

                Dim shadowBrush As Brush = Brushes.Black

                Dim textBrush As Brush = Brushes.Orange

                Dim textSize As SizeF = g.MeasureString(infoText, font)
                Dim textPosition As PointF

                ' Check available space on the right
                If posOnMap.X + sunImageWidth \ 2 + textSize.Width < originalImageSize.Width Then
                    textPosition = New PointF(
                                     posOnMap.X + sunImageWidth \ 2 + 10,
                                       posOnMap.Y - CLng(textSize.Height) \ 2)

                Else

                    textPosition = New PointF(posOnMap.X - sunImageWidth \ 2 - textSize.Width - 10, posOnMap.Y - CLng(textSize.Height) \ 2)
                End If

                ' Draw shadow
                Dim shadowPosition As New PointF(textPosition.X + 1, textPosition.Y + 1)

                ' Draw main text
                g.DrawString(infoText, font, shadowBrush, shadowPosition)
                g.DrawString(infoText, font, textBrush, textPosition)
            End Using
        End If



    End Sub

    ''' <summary>
    ''' Draws the moon icon and, on every call, stores its centre, its screen rectangle and the
    ''' GetMoonObserverData result in form fields. Those fields therefore always match the most
    ''' recently drawn position.
    ''' </summary>
    Private Sub DrawMoonPosition(g As Graphics)

        Dim datetimeUTC As DateTime = DateTime.UtcNow
        If simulation Then datetimeUTC = GreylineSim.currentUtcTimeSim

        Dim moonPosition = MoonPositionModule.GetMoonGeographicPosition(datetimeUTC)

        ' Draw the moon at the calculated position

        Dim posOnMap As Point = ConvertLatLonToXY(moonPosition.Item1, moonPosition.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

        ' Use the images from the form
        Dim moonImageWidth As Integer = moonImg.Width
        Dim moonImageHeight As Integer = moonImg.Height

        Dim moonBoundingBox As New Point(posOnMap.X - moonImageWidth \ 2, posOnMap.Y - moonImageHeight \ 2)

        ' Draw the moon image at the calculated position
        moonDrawCenter = posOnMap
        moonScreenBounds = New Rectangle(moonBoundingBox.X, moonBoundingBox.Y, moonImageWidth, moonImageHeight)
        ' Uses the home location as the observer when neither home coordinate is 999; otherwise it
        ' calls the overload without coordinates.
        If Form1.homelocatorLat <> 999 AndAlso Form1.homelocatorLon <> 999 Then moonHoverData = GetMoonObserverData(datetimeUTC, Form1.homelocatorLat, Form1.homelocatorLon) Else moonHoverData = GetMoonObserverData(datetimeUTC)

        g.DrawImage(moonImg, moonBoundingBox)


    End Sub

    ''' <summary>
    ''' Draws the local and UTC clocks from the system clock, even in simulation mode, each with a 1
    ''' px black shadow.
    ''' </summary>
    Private Sub DrawTime(g As Graphics)
        Dim localTime As String = DateTime.Now.ToString("HH:mm:ss")
        Dim utcTime As String = DateTime.UtcNow.ToString("HH:mm:ss")
        Dim font As New Font("Arial", 12, FontStyle.Bold)
        Dim shadowBrush As New SolidBrush(Color.Black)
        Dim localTimeBrush As New SolidBrush(Color.Lime)
        Dim utcTimeBrush As New SolidBrush(Color.Yellow)
        Dim startX As Integer = 10
        ' Places the clocks 50 px above the bottom edge. For example, a client height of 600 puts
        ' the local line at Y 550 and the UTC line at 570.
        Dim startY As Integer = ClientSize.Height - startX - 40  ' Position at the bottom left
        g.DrawString($"Local Time: {localTime}", font, shadowBrush, startX + 1, startY + 1) ' Shadow effect
        g.DrawString($"Local Time: {localTime}", font, localTimeBrush, startX, startY)
        g.DrawString($"UTC Time:   {utcTime}", font, shadowBrush, startX + 1, startY + 21) ' Shadow effect
        g.DrawString($"UTC Time:   {utcTime}", font, utcTimeBrush, startX, startY + 20)
        font.Dispose()
        shadowBrush.Dispose()
        localTimeBrush.Dispose()
        utcTimeBrush.Dispose()
    End Sub


    ' Timer event handler to update the clock display
    Private Sub UpdateClock(sender As Object, e As EventArgs)
        ' Redraw the area where the clock is displayed
        Invalidate(New Rectangle(0, ClientSize.Height - 50, ClientSize.Width, 50)) ' Adjust the rectangle to your clock's position and size
    End Sub
    ''' <summary>
    ''' Fills the area within 2250 km of the current ISS position in translucent grey. It walks the
    ''' ring and shifts a point by one world width whenever it jumps more than half a world width
    ''' from the previous adjusted point. The polygon therefore stays continuous but can extend past
    ''' a map edge, and it is filled only once.
    ''' </summary>
    Public Sub DrawISSVisibility(g As System.Drawing.Graphics)


        If Form1.ISSManager.TLEDataAvailable Then
            Dim visibilityRadius As Double = 2250 ' Visibility radius in kilometers
            Dim outlinePointCount = 80
            Dim ISSCoord = Form1.ISSManager.GetISSPosition()
            Dim visibilityPoints = Form1.ISSManager.GetISSVisibilityPoints(visibilityRadius, ISSCoord.Latitude, ISSCoord.Longitude, outlinePointCount)

            If visibilityPoints IsNot Nothing AndAlso visibilityPoints.Count >= 3 Then
                ' Create a GraphicsPath for the polygon
                Dim path As New GraphicsPath()

                ' Convert the first point to see where we should start
                Dim firstPoint = ConvertLatLonToXY(visibilityPoints(0).Item1, visibilityPoints(0).Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

                ' Start the figure
                path.StartFigure()

                ' The loop starts again at element 0, so its first line has zero length and only
                ' sets up prevPoint.
                Dim prevPoint = firstPoint

                ' Connect subsequent points while handling wrap-around
                For Each visibilityPoint In visibilityPoints
                    Dim currentPoint = ConvertLatLonToXY(visibilityPoint.Item1, visibilityPoint.Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

                    ' Check if there's a wrap-around (sudden jump in x due to the date line)
                    If Math.Abs(currentPoint.X - prevPoint.X) > CLng(originalImageSize.Width * imageZoomFactor) \ 2 Then
                        ' Adjust the current point to wrap correctly
                        If currentPoint.X > prevPoint.X Then
                            currentPoint.X -= originalImageSize.Width * imageZoomFactor
                        Else
                            currentPoint.X += originalImageSize.Width * imageZoomFactor
                        End If
                    End If

                    ' Add a line from the previous point to the current point
                    path.AddLine(prevPoint, currentPoint)
                    prevPoint = currentPoint
                Next

                ' Now handle the closing part (connect last point to first point)
                Dim closeConnection = ConvertLatLonToXY(visibilityPoints(0).Item1, visibilityPoints(0).Item2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)

                ' Adjust the connection if necessary (wrap-around for the close)
                If Math.Abs(closeConnection.X - prevPoint.X) > CLng(originalImageSize.Width * imageZoomFactor) \ 2 Then
                    If closeConnection.X > prevPoint.X Then
                        closeConnection.X -= originalImageSize.Width * imageZoomFactor
                    Else
                        closeConnection.X += originalImageSize.Width * imageZoomFactor
                    End If
                End If

                path.AddLine(prevPoint, closeConnection) ' Close the polygon
                path.CloseFigure()

                ' Draw the full polygon (with wrap handled)
                Using visibilityBrush As New SolidBrush(Color.FromArgb(80, Color.DarkGray))
                    g.FillPath(visibilityBrush, path)
                End Using
                path.Dispose()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Builds an invariant-culture key from every input, with fixed decimals per field, so inputs
    ''' that agree at that precision share a key. For example, 52.123456, 4.5, 1000, 36, 10, 90,
    ''' (12.34, 56.78) and 1.5 give "52.1235_4.5000_1000.0_36_10.0_90.0_12.3_56.8_1.50". The
    ''' imageZoomFactor parameter hides the form field of the same name, so the key uses the value
    ''' passed in.
    ''' </summary>
    Private Function BeamGenerateCacheKey(originLat As Double, originLon As Double, distanceKm As Double,
                                  steps As Integer, angleBetween As Double, azimuth As Double,
                                  imageLocation As PointF, imageZoomFactor As Double) As String
        Return $"{originLat.ToString("F4", CultureInfo.InvariantCulture)}_" &
               $"{originLon.ToString("F4", CultureInfo.InvariantCulture)}_" &
               $"{distanceKm.ToString("F1", CultureInfo.InvariantCulture)}_" &
               $"{steps}_" &
               $"{angleBetween.ToString("F1", CultureInfo.InvariantCulture)}_" &
               $"{azimuth.ToString("F1", CultureInfo.InvariantCulture)}_" &
               $"{imageLocation.X.ToString("F1", CultureInfo.InvariantCulture)}_" &
               $"{imageLocation.Y.ToString("F1", CultureInfo.InvariantCulture)}_" &
               $"{imageZoomFactor.ToString("F2", CultureInfo.InvariantCulture)}"

    End Function

End Class
