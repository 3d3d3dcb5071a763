Imports System.Drawing.Drawing2D

Partial Public Class Map
    Inherits System.Windows.Forms.Form



    Public Sub DrawSingleCluster(g As Graphics, spotPosition As Point, _cluster As Cluster, backgroundColor As Color, foregroundColor As Color,
                               _drawCircle As Boolean)
        If _drawCircle Then


            ' Radius of the count circle in pixels, so the circle is 20 × 20 centred on spotPosition.
            Dim circleRadius = 10

            ' Circle settings
            Dim diameter As Integer = circleRadius * 2 ' Diameter is twice the radius (circleRadius)
            Dim circleRectangle As New Rectangle(spotPosition.X - circleRadius, spotPosition.Y - circleRadius, diameter, diameter)

            ' Fill the circle with the background color
            Using brush As New SolidBrush(backgroundColor)
                Using foreBrush As New SolidBrush(foregroundColor)
                    Using numberFont As New Font("Arial", 10, FontStyle.Bold)

                        Using sf As New StringFormat()

                            g.FillEllipse(brush, circleRectangle)

                            sf.Alignment = StringAlignment.Center
                            sf.LineAlignment = StringAlignment.Center

                            g.DrawString(_cluster.SpotCount, numberFont, foreBrush, circleRectangle, sf)
                        End Using
                    End Using
                End Using
            End Using
        Else
            ' Spot rectangle settings
            If _cluster.Spots.Count > 0 Then


                ' Define text parameters
                Dim Callsigns As List(Of SpotInfo) = _cluster.Spots.AsEnumerable.Reverse.GroupBy(Function(spot) spot.Callsign) _
                                                    .Select(Function(group) group.First()) _
                                                    .Take(3) _
                                                    .Reverse.ToList

                ' Reversing before GroupBy makes each group's first element that callsign's latest
                ' spot, since groups and their elements follow source order. Take(3) keeps the
                ' three most recent distinct callsigns, and the final Reverse lists them oldest
                ' first. Height grows by 16 px per listed callsign, e.g. three callsigns at ratio
                ' 1 give 48 px.
                Dim rectWidth As Integer = 80 * Form1.MapSpotRectWidthRatio  ' Width of the rectangle
                Dim rectHeight As Integer = 16 * Callsigns.Count * Form1.MapSpotRectHeightRatio ' Height of the rectangle
                ' Centred on the spot using integer halves, e.g. width 80 puts the left edge 40 px
                ' left of the spot.
                Dim spotRectangle As New Rectangle(spotPosition.X - rectWidth \ 2, spotPosition.Y - rectHeight \ 2, rectWidth, rectHeight)

                Dim cornerRadius As Integer = 3
                Dim fontSize As Integer = 8 * Form1.MapSpotFontRatio


                Using path As New GraphicsPath()
                    ' Arcs are added clockwise from the top-left corner in GDI+ angles. The path
                    ' joins each arc's end to the next arc's start with a straight edge, and
                    ' CloseFigure adds the left edge. Each corner arc fits a 6 × 6 box.
                    path.AddArc(spotRectangle.X, spotRectangle.Y, cornerRadius * 2, cornerRadius * 2, 180, 90)
                    path.AddArc(spotRectangle.Right - cornerRadius * 2, spotRectangle.Y, cornerRadius * 2, cornerRadius * 2, 270, 90)
                    path.AddArc(spotRectangle.Right - cornerRadius * 2, spotRectangle.Bottom - cornerRadius * 2, cornerRadius * 2, cornerRadius * 2, 0, 90)
                    path.AddArc(spotRectangle.X, spotRectangle.Bottom - cornerRadius * 2, cornerRadius * 2, cornerRadius * 2, 90, 90)
                    path.CloseFigure()

                    Using brush As New SolidBrush(backgroundColor)
                        Using forBrush As New SolidBrush(foregroundColor)
                            Using numberFont As New Font("Arial", fontSize, FontStyle.Bold)
                                Using formatAmateur As New StringFormat()
                                    Using pen As New Pen(Color.Gray, 1)
                                        ' Fill before the outline so the grey border is not
                                        ' painted over.
                                        g.FillPath(brush, path)
                                        g.DrawPath(pen, path)

                                        formatAmateur.Alignment = StringAlignment.Center
                                        formatAmateur.LineAlignment = StringAlignment.Near

                                        For i As Integer = 0 To Callsigns.Count - 1
                                            ' Rows start 15 px apart from the top, each in an 18
                                            ' px layout box with text at its top edge, e.g. the
                                            ' third callsign starts at Top + 30.
                                            Dim lineY As Integer = spotRectangle.Top + (i * 15)
                                            g.DrawString(Callsigns(i).Callsign, numberFont, forBrush, New RectangleF(CSng(spotRectangle.Left), CSng(lineY), CSng(spotRectangle.Width), 18), formatAmateur)
                                        Next
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Equirectangular mapping: longitude -180..180 spans 0..mapWidth and latitude 90..-90 spans
    ''' 0..mapHeight, then zoom is applied and the pan offset added. Example: a 1000×500 map with
    ''' lat 0, lon 0 gives (500, 250), and with zoom 2 and imageLocation (10, 20) gives (1010, 520).
    ''' x and y are rounded to whole pixels before zooming, so the rounding error is multiplied by
    ''' the zoom factor.
    ''' </summary>
    Public Function ConvertLatLonToXY(latitude As Double, longitude As Double, mapWidth As Integer, mapHeight As Integer, zoomFactor As Double) As Point
        ' Convert latitude and longitude to pixel coordinates on the map
        Dim x As Integer = CInt((longitude + 180) / 360 * mapWidth)
        Dim y As Integer = CInt((90 - latitude) / 180 * mapHeight)


        Dim adjustedX As Double = x * zoomFactor
        Dim adjustedY As Double = y * zoomFactor

        adjustedX += imageLocation.X
        adjustedY += imageLocation.Y


        Return New Point(CInt(adjustedX), CInt(adjustedY))
    End Function


    ''' <summary>
    ''' Inverse of ConvertLatLonToXY, removing the offset and then the zoom in reverse order.
    ''' Results are not clamped, so pixels outside the image give latitudes beyond ±90 or longitudes
    ''' beyond ±180. A zero zoomFactor or map size yields infinity or NaN, not an exception.
    ''' </summary>
    Public Function ConvertXYToLatLon(x As Integer, y As Integer, mapWidth As Integer, mapHeight As Integer, zoomFactor As Double) As (latitude As Double, longitude As Double)
        ' Undo the panning by subtracting the imageLocation offset
        x -= imageLocation.X
        y -= imageLocation.Y

        ' Undo scaling to get the original x and y coordinates
        Dim originalX As Double = x / zoomFactor
        Dim originalY As Double = y / zoomFactor

        ' Convert x and y coordinates back to latitude and longitude
        Dim longitude = (originalX / mapWidth * 360) - 180
        Dim latitude = 90 - (originalY / mapHeight * 180)

        Return (latitude, longitude)
    End Function

    ''' <summary>
    ''' Same mapping as ConvertLatLonToXY but keeps fractional pixels until the final rounding, so
    ''' zoom does not magnify the rounding error.
    ''' </summary>
    Public Function ConvertLatLonToXY_Beam(latitude As Double, longitude As Double, mapWidth As Integer, mapHeight As Integer, zoomFactor As Double) As Point
        ' Convert latitude and longitude to pixel coordinates on the map
        Dim x As Double = (longitude + 180) / 360 * mapWidth
        Dim y As Double = (90 - latitude) / 180 * mapHeight

        Dim adjustedX As Double = x * zoomFactor
        Dim adjustedY As Double = y * zoomFactor

        adjustedX += imageLocation.X
        adjustedY += imageLocation.Y


        Return New Point(CInt(adjustedX), CInt(adjustedY))
    End Function

    Public Sub DrawGreatCircleLine(g As Graphics, points As List(Of PointF))
        ' Set the smoothing mode for the graphics object to make the line anti-aliased
        g.SmoothingMode = SmoothingMode.HighQuality

        ' A step wider than half the image width is taken as a crossing of the ±180° seam and
        ' split into two pieces that run to opposite edges. Example: width 1000, pt1.X 990 and
        ' pt2.X 10 give a gap of 980 > 500, so 990→1000 and 0→10 are drawn. Each edge point keeps
        ' its own point's Y, so the seam crossing is not interpolated. The test and the edges use
        ' originalImageSize, not the zoomed size.
        Using pen As New Pen(greatCircleLineColor, 2)
            ' Draw the original line
            For i As Integer = 1 To points.Count - 1
                Dim pt1 As PointF = points(i - 1)
                Dim pt2 As PointF = points(i)

                ' Check for a "jump" in the line
                If Math.Abs(pt1.X - pt2.X) > originalImageSize.Width / 2 Then
                    ' If there's a jump, draw from pt1 to the edge of the image and from the opposite edge to pt2
                    If pt1.X > pt2.X Then
                        Dim edgePt1 As New PointF(originalImageSize.Width, pt1.Y)
                        Dim edgePt2 As New PointF(0, pt2.Y)
                        g.DrawLine(pen, pt1, edgePt1)
                        g.DrawLine(pen, edgePt2, pt2)
                    Else
                        Dim edgePt1 As New PointF(0, pt1.Y)
                        Dim edgePt2 As New PointF(originalImageSize.Width, pt2.Y)
                        g.DrawLine(pen, pt1, edgePt1)
                        g.DrawLine(pen, edgePt2, pt2)
                    End If
                Else
                    ' If there's no jump, just draw between the two points
                    g.DrawLine(pen, pt1, pt2)
                End If
            Next
        End Using
    End Sub


    ' Helper method: DrawGreatCircleLinePropOverlayRegion
    Private Sub DrawGreatCircleLinePropOverlayRegion(mask As Bitmap, points As List(Of PointF), width As Integer)
        Dim swOverall As New Stopwatch()
        swOverall.Start()

        ' Only the great-circle lines are drawn with high contrast to capture the receiver overlay region.
        Using g As Graphics = Graphics.FromImage(mask)
            ' Use anti-aliasing to smooth the path edges
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' Ensure normal compositing (overdraw may occur if needed)
            g.CompositingMode = CompositingMode.SourceOver

            ' First, draw an outer (glow) stroke with a larger width and light translucency.
            ' This expands the opaque region slightly so that, when later contrast is applied,
            ' the color will have a margin outside the true line.
            Dim glowWidth As Integer = Math.Max(2, CInt(width * 0.15))
            ' The glow adds at least 2 px, e.g. width 40 gives 40 + 6 = 46 px at alpha 80. It is
            ' drawn before the opaque pen so the core covers its centre and only the margin stays
            ' translucent.
            Using glowPen As New Pen(Color.FromArgb(80, Color.White), width + glowWidth)
                glowPen.StartCap = LineCap.Round
                glowPen.EndCap = LineCap.Round
                glowPen.LineJoin = LineJoin.Round
                DrawPath(points, g, glowPen)
            End Using

            ' Then draw the true propagation path on top using an opaque pen.
            Using propPen As New Pen(Color.White, width)
                propPen.StartCap = LineCap.Round
                propPen.EndCap = LineCap.Round
                propPen.LineJoin = LineJoin.Round
                DrawPath(points, g, propPen)
            End Using
        End Using

        swOverall.Stop()
    End Sub

    ' Helper method: Draws an outline for one end cap of the propagation path.
    Private Sub DrawCapOutline(g As Graphics, center As PointF, neighbor As PointF, radius As Single, pen As Pen)
        ' Compute the direction from center to neighbor.
        Dim dx As Single = neighbor.X - center.X
        ' Atan2 on screen coordinates, where Y grows downward, gives clockwise degrees in
        ' -180..180, the same convention DrawArc uses. Starting at angle + 90 and sweeping 180
        ' centres the arc at angle + 180, opposite the neighbor. For example, a neighbor directly
        ' to the right gives an arc from 90 to 270, the left half.
        Dim angle As Single = CSng(Math.Atan2(neighbor.Y - center.Y, dx) * 180.0 / Math.PI)
        ' Define the bounding rectangle for the circle.
        Dim rect As New RectangleF(center.X - radius, center.Y - radius, radius * 2, radius * 2)
        ' Draw an arc that spans 180° (a semicircle) centered at 'center'
        ' The start angle is offset by 90° so the arc faces away from the neighbor.
        g.DrawArc(pen, rect, angle + 90, 180)
    End Sub

    Private Sub DrawPath(points As List(Of PointF), g As Graphics, pen As Pen)
        For i As Integer = 1 To points.Count - 1
            Dim pt1 As PointF = points(i - 1)
            Dim pt2 As PointF = points(i)
            ' Same seam split as DrawGreatCircleLine. Both the glow and the core strokes use it,
            ' so the two line up.
            If Math.Abs(pt1.X - pt2.X) > originalImageSize.Width / 2 Then
                ' Account for boundary jumps when drawing lines.
                If pt1.X > pt2.X Then
                    g.DrawLine(pen, pt1, New PointF(originalImageSize.Width, pt1.Y))
                    g.DrawLine(pen, New PointF(0, pt2.Y), pt2)
                Else
                    g.DrawLine(pen, pt1, New PointF(0, pt1.Y))
                    g.DrawLine(pen, New PointF(originalImageSize.Width, pt2.Y), pt2)
                End If
            Else
                g.DrawLine(pen, pt1, pt2)
            End If
        Next
    End Sub

    ' Note: This method draws the ionospheric path with a taper effect.
    Private Sub DrawPathTapered(points As List(Of PointF), g As Graphics, widthStart As Single, widthEnd As Single, color As Color)
        ' Null or single-point lists draw nothing, since a segment needs two points.
        If points Is Nothing OrElse points.Count < 2 Then Exit Sub

        Dim n As Integer = points.Count - 1

        Dim widthMidThick As Single = 50
        Dim widthMidThin As Single = 120

        ' For each segment, interpolate the width.
        For i As Integer = 1 To points.Count - 1
            Dim ptA As PointF = points(i - 1)
            Dim ptB As PointF = points(i)
            ' t runs from 0 to (n-1)/n and never reaches 1, so the width peaks mid-path. Example:
            ' 5 points give t = 0, 0.25, 0.5, 0.75 and widths 50, 85, 120, 85.
            Dim t As Single = CSng(i - 1) / CSng(n)
            ' Create a triangular profile: 1 - |2t - 1|
            Dim widthFactor As Single = 1 - Math.Abs(2 * t - 1)
            Dim segWidth As Single = widthMidThick + (widthMidThin - widthMidThick) * widthFactor

            ' Create the temporary pen once for this segment.
            Using propPen As New Pen(color, segWidth)
                propPen.StartCap = LineCap.Round
                propPen.EndCap = LineCap.Round
                propPen.LineJoin = LineJoin.Round

                ' For segments that cross horizontal boundaries, use the wrap-around logic.
                If Math.Abs(ptA.X - ptB.X) > originalImageSize.Width / 2 Then
                    If ptA.X > ptB.X Then
                        g.DrawLine(propPen, ptA, New PointF(originalImageSize.Width, ptA.Y))
                        g.DrawLine(propPen, New PointF(0, ptB.Y), ptB)
                    Else
                        g.DrawLine(propPen, ptA, New PointF(0, ptA.Y))
                        g.DrawLine(propPen, New PointF(originalImageSize.Width, ptB.Y), ptB)
                    End If
                Else
                    g.DrawLine(propPen, ptA, ptB)
                End If
            End Using
        Next
    End Sub

    Private Sub DrawGreatCircleLinePropOverlay(g As Graphics, points As List(Of PointF), band As String, modegroup As String)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.CompositingMode = CompositingMode.SourceOver

        ' Only the exact string "20 M" selects orange. Every other band, including Nothing, is
        ' grey.
        Dim propColor As Color = If(band = "20 M", Color.Orange, Color.Gray)

        ' Alpha 5 of 255 keeps a single stroke faint, so overlapping paths build up density under
        ' SourceOver. Each segment is drawn separately with round caps, so joints where the caps
        ' overlap come out slightly denser.
        Using propPen As New Pen(Color.FromArgb(5, propColor), 50)
            propPen.StartCap = LineCap.Round
            propPen.EndCap = LineCap.Round
            propPen.LineJoin = LineJoin.Round

            For i As Integer = 1 To points.Count - 1
                Dim pt1 As PointF = points(i - 1)
                Dim pt2 As PointF = points(i)

                If Math.Abs(pt1.X - pt2.X) > originalImageSize.Width / 2 Then
                    If pt1.X > pt2.X Then
                        g.DrawLine(propPen, pt1, New PointF(originalImageSize.Width, pt1.Y))
                        g.DrawLine(propPen, New PointF(0, pt2.Y), pt2)
                    Else
                        g.DrawLine(propPen, pt1, New PointF(0, pt1.Y))
                        g.DrawLine(propPen, New PointF(originalImageSize.Width, pt2.Y), pt2)
                    End If
                Else
                    g.DrawLine(propPen, pt1, pt2)
                End If
            Next
        End Using
    End Sub

    Public Sub DrawGreatCircleLineProp(g As Graphics, points As List(Of PointF), band As String, modegroup As String)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Dim col As Color = Color.Yellow
        Dim pencolor As Integer = 5
        Dim penThickness As Single = 50

        ' Only "20 M" changes the colour; all other bands stay yellow.
        Select Case band
            Case "20 M"
                col = Color.Orange
        End Select

        ' Use a yellow pen to draw the line
        Using pen As New Pen(Color.FromArgb(pencolor, col), penThickness)
            ' Draw the original line
            pen.StartCap = LineCap.Round
            pen.EndCap = LineCap.Round
            pen.LineJoin = LineJoin.Round

            For i As Integer = 1 To points.Count - 1
                Dim pt1 As PointF = points(i - 1)
                Dim pt2 As PointF = points(i)

                ' Check for a "jump" in the line
                If Math.Abs(pt1.X - pt2.X) > originalImageSize.Width / 2 Then
                    ' If there's a jump, draw from pt1 to the edge of the image and from the opposite edge to pt2
                    If pt1.X > pt2.X Then
                        Dim edgePt1 As New PointF(originalImageSize.Width, pt1.Y)
                        Dim edgePt2 As New PointF(0, pt2.Y)
                        g.DrawLine(pen, pt1, edgePt1)
                        g.DrawLine(pen, edgePt2, pt2)
                    Else
                        Dim edgePt1 As New PointF(0, pt1.Y)
                        Dim edgePt2 As New PointF(originalImageSize.Width, pt2.Y)
                        g.DrawLine(pen, pt1, edgePt1)
                        g.DrawLine(pen, edgePt2, pt2)
                    End If
                Else
                    ' If there's no jump, just draw between the two points
                    g.DrawLine(pen, pt1, pt2)
                End If
            Next

        End Using


    End Sub

    ''' <summary>
    ''' The step count is the straight-line pixel distance between the endpoints on screen, at least
    ''' 10. Example: endpoints 250 px apart give 250 steps and coincident
    ''' endpoints give 10, which also keeps the later division by steps away from zero. The distance
    ''' ignores the seam, so endpoints near opposite edges give a large count.
    ''' </summary>
    Private Function CalculateSteps(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Integer
        ' This function calculates the number of steps based on the distance between two spots
        ' Adjust this function according to your requirements
        Dim pt1 As PointF = ConvertLatLonToXY(lat1, lon1, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
        Dim pt2 As PointF = ConvertLatLonToXY(lat2, lon2, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
        Dim distance As Double = Math.Sqrt((pt2.X - pt1.X) ^ 2 + (pt2.Y - pt1.Y) ^ 2)
        Return Math.Max(10, CInt(distance))
    End Function


    Private Function CalculateGreatCirclePoints(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As List(Of PointF)

        Dim points As New List(Of PointF)
        Dim steps As Integer = CalculateSteps(lat1, lon1, lat2, lon2)

        Dim lat1Rad As Double = DegreesToRadians(lat1)
        Dim lon1Rad As Double = DegreesToRadians(lon1)
        Dim lat2Rad As Double = DegreesToRadians(lat2)
        Dim lon2Rad As Double = DegreesToRadians(lon2)

        ' Pre-calculate Cartesian coordinates of the points
        Dim x1 As Double = Math.Cos(lat1Rad) * Math.Cos(lon1Rad)
        Dim y1 As Double = Math.Cos(lat1Rad) * Math.Sin(lon1Rad)
        Dim z1 As Double = Math.Sin(lat1Rad)
        Dim x2 As Double = Math.Cos(lat2Rad) * Math.Cos(lon2Rad)
        Dim y2 As Double = Math.Cos(lat2Rad) * Math.Sin(lon2Rad)
        Dim z2 As Double = Math.Sin(lat2Rad)

        ' Runs steps + 1 times so both endpoints are included. Interpolating the unit vectors
        ' linearly and renormalizing keeps every point on the great circle, but the points are not
        ' evenly spaced along it. For exactly antipodal endpoints the vector at fraction 0.5 is
        ' zero, so norm is 0 and the division yields NaN.
        For i As Integer = 0 To steps
            Dim fraction As Double = CDbl(i) / CDbl(steps)

            ' Interpolate in 3D Cartesian space
            Dim x As Double = x1 * (1 - fraction) + x2 * fraction
            Dim y As Double = y1 * (1 - fraction) + y2 * fraction
            Dim z As Double = z1 * (1 - fraction) + z2 * fraction

            ' Normalize to get a point on the surface of the sphere
            Dim norm = Math.Sqrt(x * x + y * y + z * z)
            x /= norm
            y /= norm
            z /= norm

            Dim interpolatedLat As Double = Math.Asin(z)
            ' Atan2 keeps longitude in -180..180, so a path crossing the antimeridian jumps
            ' between image edges from one point to the next. The drawing routines split those
            ' steps.
            Dim interpolatedLon As Double = Math.Atan2(y, x)

            ' Convert back to degrees
            interpolatedLat = RadiansToDegrees(interpolatedLat)
            interpolatedLon = RadiansToDegrees(interpolatedLon)

            ' Calculate the pixel coordinates for the current interpolated point
            Dim linePoint As PointF = ConvertLatLonToXY(interpolatedLat, interpolatedLon, originalImageSize.Width, originalImageSize.Height, imageZoomFactor)
            points.Add(linePoint)
        Next
        Return points
    End Function

    ''' <summary>
    ''' The step count is the distance divided by 500, rounded up and clamped to 1..50, so short
    ''' paths still get one segment and long ones stay bounded. Example: 3200 gives 7 steps and 8
    ''' points, 0 gives 1, and 40000 gives 50.
    ''' </summary>
    Private Function CalculateGreatCirclePointsPropagation(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As List(Of PointF)
        ' Instead of using a steps count based on pixel distance, base it on geographic distance.
        ' Here we compute the geodesic distance in kilometers.
        Dim distanceKm = helper.CalculateDistance(lat1, lon1, lat2, lon2)
        ' Choose a resolution (e.g. one step per 500 km) and constrain within a sensible range.
        Dim steps As Integer = CInt(Math.Ceiling(distanceKm / 500))
        steps = Math.Max(1, Math.Min(steps, 50))
        Dim points As New List(Of PointF)

        ' Convert endpoints to radians.
        Dim lat1Rad As Double = DegreesToRadians(lat1)
        Dim lon1Rad As Double = DegreesToRadians(lon1)
        Dim lat2Rad As Double = DegreesToRadians(lat2)
        Dim lon2Rad As Double = DegreesToRadians(lon2)

        ' Compute Cartesian coordinates.
        Dim x1 As Double = Math.Cos(lat1Rad) * Math.Cos(lon1Rad)
        Dim y1 As Double = Math.Cos(lat1Rad) * Math.Sin(lon1Rad)
        Dim z1 As Double = Math.Sin(lat1Rad)
        Dim x2 As Double = Math.Cos(lat2Rad) * Math.Cos(lon2Rad)
        Dim y2 As Double = Math.Cos(lat2Rad) * Math.Sin(lon2Rad)
        Dim z2 As Double = Math.Sin(lat2Rad)

        ' Interpolate along the arc and project to screen coordinates.
        For i As Integer = 0 To steps
            Dim fraction As Double = CDbl(i) / CDbl(steps)
            Dim x = x1 * (1 - fraction) + x2 * fraction
            Dim y = y1 * (1 - fraction) + y2 * fraction
            Dim z = z1 * (1 - fraction) + z2 * fraction
            Dim norm = Math.Sqrt(x * x + y * y + z * z)
            x /= norm : y /= norm : z /= norm
            Dim interpolatedLat As Double = Math.Asin(z)
            Dim interpolatedLon As Double = Math.Atan2(y, x)
            interpolatedLat = RadiansToDegrees(interpolatedLat)
            interpolatedLon = RadiansToDegrees(interpolatedLon)
            ' Projects onto the unzoomed image with no pan offset and no rounding, unlike
            ' CalculateGreatCirclePoints, so these points are in originalImageSize coordinates.
            Dim screenX As Single = CSng(((interpolatedLon + 180) / 360.0) * originalImageSize.Width)
            Dim screenY As Single = CSng(((90 - interpolatedLat) / 180.0) * originalImageSize.Height)
            points.Add(New PointF(screenX, screenY))
        Next
        Return points
    End Function

    Public Function DegreesToRadians(degrees As Double) As Double
        Return degrees * Math.PI / 180.0
    End Function

    Public Function RadiansToDegrees(radians As Double) As Double
        Return radians * 180.0 / Math.PI
    End Function

    ''' <summary>
    ''' The setting is written before TopMost changes, with "1" meaning on top. BringToFront runs
    ''' only when turning it on, and the back colour shows the current state.
    ''' </summary>
    Private Sub TSMenuItemOnTop_Click(sender As Object, e As EventArgs) Handles TSMenuItemOnTop.Click
        If Me.TopMost Then
            helper.INI_WriteValueToFile("Map", "OnTop", "0", Form1.inifile)
            Me.TopMost = False
            TSMenuItemOnTop.BackColor = Color.FromArgb(255, 50, 65, 75)
        Else
            helper.INI_WriteValueToFile("Map", "OnTop", "1", Form1.inifile)
            Me.TopMost = True
            Me.BringToFront()
            TSMenuItemOnTop.BackColor = Color.CadetBlue
        End If
        ' Repaints the strip so the new back colour shows at once.
        If Not MenuStrip1 Is Nothing Then MenuStrip1.Invalidate()
    End Sub

    Private Sub TSMenuItemGreyline_Click(sender As Object, e As EventArgs) Handles TSMenuItemGreyline.Click

        ' Each branch saves the new value under the Map section, updates the flag and invalidates
        ' the form so the map repaints with the new greyline choice.
        If greyline Then
            helper.INI_WriteValueToFile("Map", "Greyline", "0", Form1.inifile)

            greyline = False
            Me.Invalidate()
            TSMenuItemGreyline.BackColor = Color.FromArgb(255, 50, 65, 75)
        Else
            helper.INI_WriteValueToFile("Map", "Greyline", "1", Form1.inifile)

            greyline = True
            Me.Invalidate()

            TSMenuItemGreyline.BackColor = Color.CadetBlue
        End If

    End Sub

End Class
