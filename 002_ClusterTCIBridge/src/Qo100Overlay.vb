' Adds an optional QO-100 layer to a map: three INI-backed switches, static spherical geometry,
' and two output paths. The constructor loads the switches from one INI section. CreateMenu lets
' the user change them, saves them back and then calls the caller's redraw callback. LookAngles
' and VisibilityRing compute the geometry. Draw paints it with GDI+ through a caller-supplied
' (lat, lon) to pixel projection. Payload returns the same data as a plain object for another
' renderer.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

''' <summary>
''' Geostationary QO-100 overlay for the map panels: footprint rings
''' (0/5/10 deg elevation), QTH direction line, and optional EL/AZ readout. All geometry is
''' pure spherical math; the drawn line is the great-circle between QTH and the sub-satellite
''' point.
''' </summary>
Public Class Qo100Overlay

#Region "Constants"
    ''' <summary>
    ''' Sub-satellite longitude in degrees east. It is the centre of every ring, the position of the
    ''' marker, and the start of the direction line's far end; the menu tooltip repeats the value as
    ''' text.
    ''' </summary>
    Public Const Longitude As Double = 25.9
    ''' <summary>
    ''' Both radii are in kilometres. VisibilityRing uses only their ratio, but LookAngles mixes
    ''' them in one Cartesian frame, so they must keep the same unit.
    ''' </summary>
    Private Const EarthRadius As Double = 6378.137
    Private Const OrbitRadius As Double = 42164.0
#End Region

#Region "Variables"
    ''' <summary>
    ''' Fixed at construction, so overlays created with different sections save their settings
    ''' independently.
    ''' </summary>
    Private ReadOnly section As String
#End Region

#Region "Properties"
    Public Property Enabled As Boolean
    Public Property Footprint As Boolean
    Public Property Direction As Boolean
#End Region

#Region "Subs and Functions"
    ''' <summary>
    ''' Only the exact value "1" turns a flag on; a missing key falls back to "0", and any other
    ''' text also means off.
    ''' </summary>
    Public Sub New(iniSection As String)
        section = iniSection
        Enabled = INI_ReadValueFromFile(section, "QO100", "0", Form1.inifile) = "1"
        Footprint = INI_ReadValueFromFile(section, "QO100Footprint", "0", Form1.inifile) = "1"
        Direction = INI_ReadValueFromFile(section, "QO100Direction", "0", Form1.inifile) = "1"
    End Sub

    ''' <summary>
    ''' Every checkbox toggle runs sync, which copies all three checks into the properties and greys
    ''' the two sub-items when the overlay is hidden. It then rewrites all three INI keys and calls
    ''' changed so the owner can repaint. Disabled sub-items keep their check state, so showing the
    ''' overlay again restores them.
    ''' </summary>
    Public Function CreateMenu(changed As Action) As ToolStripMenuItem
        Dim overlay As ToolStripMenuItem = New ToolStripMenuItem("QO-100")
        Dim showQo100 As New ToolStripMenuItem("Show QO-100") With {.Checked = Enabled, .CheckOnClick = True}
        Dim footprintVisibility As New ToolStripMenuItem("Visibility (0 / 5 / 10 deg)") With {.Checked = Footprint, .CheckOnClick = True}
        Dim directionItem As New ToolStripMenuItem("QTH direction / AZ / EL") With {.Checked = Me.Direction, .CheckOnClick = True}
        overlay.ToolTipText = "Nominal position: 25.9 E. Visibility assumes a clear horizon; no signal guarantee."
        Dim sync As Action = Sub()
                                 Enabled = showQo100.Checked
                                 Footprint = footprintVisibility.Checked
                                 Me.Direction = directionItem.Checked
                                 footprintVisibility.Enabled = Enabled
                                 directionItem.Enabled = Enabled
                                 INI_WriteValueToFile(section, "QO100", If(Enabled, "1", "0"), Form1.inifile)
                                 INI_WriteValueToFile(section, "QO100Footprint", If(Footprint, "1", "0"), Form1.inifile)
                                 INI_WriteValueToFile(section, "QO100Direction", If(Me.Direction, "1", "0"), Form1.inifile)
                                 changed()
                             End Sub
        AddHandler showQo100.CheckedChanged, Sub() sync()
        AddHandler footprintVisibility.CheckedChanged, Sub() sync()
        AddHandler directionItem.CheckedChanged, Sub() sync()
        ' The initial enabled state must be set here because sync only runs after the first click.
        footprintVisibility.Enabled = Enabled
        directionItem.Enabled = Enabled
        overlay.DropDownItems.AddRange(New ToolStripItem() {showQo100, footprintVisibility, directionItem})
        Return overlay
    End Function

    ''' <summary>
    ''' NaN marks a missing QTH; out-of-range values are also rejected, so (91, 0) returns False.
    ''' </summary>
    Public Shared Function HasHome(lat As Double, lon As Double) As Boolean
        Return Not Double.IsNaN(lat) AndAlso Not Double.IsNaN(lon) AndAlso Math.Abs(lat) <= 90 AndAlso Math.Abs(lon) <= 180
    End Function

    ''' <summary> Look angles (AZ deg from N clockwise, EL deg) from QTH to QO-100. </summary>
    Public Shared Function LookAngles(lat As Double, lon As Double) As (Az As Double, El As Double)

        ' Converts the QTH to Earth-centred Cartesian coordinates and subtracts it from the
        ' satellite, which lies on the equator (z = 0). The difference vector is then rotated into
        ' local east/north/up axes.
        Dim latRad As Double = lat * Math.PI / 180
        Dim lonRad As Double = lon * Math.PI / 180
        Dim satLongitude As Double = Qo100Overlay.Longitude * Math.PI / 180
        ' The radius depends on latitude. At latitude 0 it equals EarthRadius, and it grows
        ' slightly toward the poles as the denominator shrinks.
        Dim radius As Double = EarthRadius / Math.Sqrt(1 - 0.00669437999014 * Math.Sin(latRad) ^ 2)
        Dim dx As Double = OrbitRadius * Math.Cos(satLongitude) - radius * Math.Cos(latRad) * Math.Cos(lonRad)
        Dim dy As Double = OrbitRadius * Math.Sin(satLongitude) - radius * Math.Cos(latRad) * Math.Sin(lonRad)
        ' The satellite has no z component, so dz is only the negated, scaled z of the station.
        Dim dz As Double = -radius * 0.99330562000986 * Math.Sin(latRad)
        Dim east As Double = -Math.Sin(lonRad) * dx + Math.Cos(lonRad) * dy
        Dim north As Double = -Math.Sin(latRad) * Math.Cos(lonRad) * dx -
                        Math.Sin(latRad) * Math.Sin(lonRad) * dy + Math.Cos(latRad) * dz
        Dim up As Double = Math.Cos(latRad) * Math.Cos(lonRad) * dx +
                        Math.Cos(latRad) * Math.Sin(lonRad) * dy + Math.Sin(latRad) * dz
        ' Atan2 returns -180..180. Adding 360 and taking Mod 360 gives 0..360, so -90 (west)
        ' becomes 270.
        Dim az As Double = (Math.Atan2(east, north) * 180 / Math.PI + 360) Mod 360
        ' A negative elevation means the satellite is below the horizon; Info reports this from
        ' the sign.
        Dim el As Double = Math.Atan2(up, Math.Sqrt(east * east + north * north)) * 180 / Math.PI
        Return (az, el)
    End Function

    ''' <summary> Closed footprint ring where QO-100 is seen at the given elevation. </summary>
    Public Shared Function VisibilityRing(elevation As Double) As List(Of PointF)

        ' c is the central angle from the sub-satellite point to where elevation e is seen. For e
        ' = 0, EarthRadius/OrbitRadius ≈ 0.1513 and acos(0.1513) ≈ 81.3 deg, so the horizon ring
        ' lies about 81.3 deg from 25.9 E.
        Dim e As Double = elevation * Math.PI / 180
        Dim c As Double = Math.Acos(EarthRadius / OrbitRadius * Math.Cos(e)) - e
        Dim result As List(Of PointF) = New List(Of PointF)()
        ' 0 To 360 is inclusive, so 361 points are produced and the last repeats the first, which
        ' closes the ring.
        For azDeg As Integer = 0 To 360
            Dim azimuth As Double = azDeg * Math.PI / 180
            ' Destination-point formula with the start on the equator, where the latitude terms
            ' drop out. Azimuth 0 gives the northernmost point, latitude c, at the satellite
            ' longitude.
            Dim ringLat As Double = Math.Asin(Math.Sin(c) * Math.Cos(azimuth))
            Dim ringLon As Double = Qo100Overlay.Longitude + Math.Atan2(Math.Sin(azimuth) * Math.Sin(c), Math.Cos(c)) * 180 / Math.PI
            ' Wraps longitude into -180..180: 200 becomes (740 Mod 360) - 180 = -160.
            ringLon = (ringLon + 540) Mod 360 - 180
            ' X holds longitude and Y holds latitude, which is why callers pass .Y first to a
            ' projection.
            result.Add(New PointF(CSng(ringLon), CSng(ringLat * 180 / Math.PI)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Invariant culture keeps the decimal point independent of the user's locale.
    ''' </summary>
    Public Function Info(lat As Double, lon As Double) As String
        If Not HasHome(lat, lon) Then Return "QO-100: QTH unavailable"
        Dim look As (Az As Double, El As Double) = LookAngles(lat, lon)
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "QO-100  AZ {0:F1} deg  EL {1:F1} deg  |  {2}", look.Az, look.El, If(look.El >= 0, "Above horizon", "Below horizon"))
    End Function

    ''' <summary>
    ''' rings stays an empty list, not Nothing, unless both Enabled and Footprint are on. home is
    ''' Nothing without a valid QTH; info is always filled.
    ''' </summary>
    Public Function Payload(lat As Double, lon As Double) As Object
        Dim rings As List(Of Object) = New List(Of Object)()
        If Enabled AndAlso Footprint Then
            For Each elevation As Integer In {0, 5, 10}
                rings.Add(New With {.elevation = elevation, .points = VisibilityRing(elevation).[Select](Function(p) New With {.latitude = p.Y, .longitude = p.X}).ToArray()})
            Next
        End If
        Return New With {.enabled = Enabled, .rings = rings, .direction = Direction, .home =
                        If(HasHome(lat, lon), New With {.latitude = lat, .longitude = lon}, Nothing), .info = Info(lat, lon)}
    End Function

    ''' <summary>
    ''' Returns early when the overlay is hidden. project maps (lat, lon) to pixels, and
    ''' mapPixelWidth feeds the wrap test.
    ''' </summary>
    Public Sub Draw(g As Graphics, project As Func(Of Double, Double, Point), mapPixelWidth As Double, lat As Double, lon As Double, infoOrigin As PointF)
        If Not Enabled Then Return
        Dim colors() As Color = {Color.Gold, Color.Orange, Color.LightGreen}
        If Footprint Then
            Dim elevations() As Integer = {0, 5, 10}
            For ring As Integer = 0 To 2
                Dim points As List(Of PointF) = VisibilityRing(elevations(ring))
                Using ringPen As New Pen(colors(ring), 1.5F)
                    For index As Integer = 1 To points.Count - 1
                        Dim p1 As Point = project(points(index - 1).Y, points(index - 1).X)
                        Dim p2 As Point = project(points(index).Y, points(index).X)
                        ' A segment whose ends lie more than half the map width apart crosses the
                        ' ±180 seam; drawing it would stretch a line across the whole map.
                        If Math.Abs(p1.X - p2.X) < mapPixelWidth / 2 Then g.DrawLine(ringPen, p1, p2)
                    Next
                End Using
                ' The label sits at the ring's first point, its northernmost one.
                Dim labelPoint As Point = project(points(0).Y, points(0).X)
                Using brush As New SolidBrush(colors(ring))
                    g.DrawString(elevations(ring).ToString() & " deg", SystemFonts.MessageBoxFont, brush, labelPoint)
                End Using
            Next
        End If
        Dim satPoint As Point = project(0, Longitude)
        If Direction AndAlso HasHome(lat, lon) Then
            Dim qthLatR As Double = lat * Math.PI / 180
            Dim dLon As Double = (Longitude - lon) * Math.PI / 180
            ' b is the central angle QTH-to-sub-satellite; with the satellite at latitude 0, cos b
            ' = cos(lat)·cos(dLon). The clamp keeps rounding just past ±1 from making Acos return
            ' NaN.
            Dim b As Double = Math.Acos(Math.Max(-1.0, Math.Min(1.0, Math.Cos(qthLatR) * Math.Cos(dLon))))
            ' b near 0 (QTH under the satellite) or sin b near 0 would divide by zero below, so no
            ' line is drawn.
            If b > 0.000001 AndAlso Math.Abs(Math.Sin(b)) > 0.000001 Then
                Dim previous As Point = project(lat, lon)
                Using beamPen As New Pen(Color.Cyan, 1.5F)
                    beamPen.DashStyle = DashStyle.Dash
                    ' Spherical interpolation in a frame whose zero meridian is the QTH longitude;
                    ' adding lon back restores true longitude. At f = 1, a = 0 and c = 1 give
                    ' latitude 0 and longitude lon + dLon, the satellite.
                    For i As Integer = 1 To 100
                        Dim f As Double = i / 100.0
                        Dim a As Double = Math.Sin((1 - f) * b) / Math.Sin(b)
                        Dim c As Double = Math.Sin(f * b) / Math.Sin(b)
                        Dim x As Double = a * Math.Cos(qthLatR) + c * Math.Cos(dLon)
                        Dim y As Double = c * Math.Sin(dLon)
                        Dim z As Double = a * Math.Sin(qthLatR)
                        Dim [next] As Point = project(Math.Atan2(z, Math.Sqrt(x * x + y * y)) * 180 / Math.PI,
                                                   (lon + Math.Atan2(y, x) * 180 / Math.PI + 540) Mod 360 - 180)
                        ' previous advances even when a seam segment is skipped, so only that one
                        ' segment is lost.
                        If Math.Abs(previous.X - [next].X) < mapPixelWidth / 2 Then g.DrawLine(beamPen, previous, [next])
                        previous = [next]
                    Next
                End Using
            End If
        End If
        ' The marker is drawn whenever the overlay is enabled, even with both sub-options off.
        g.FillEllipse(Brushes.Gold, satPoint.X - 4, satPoint.Y - 4, 8, 8)
        g.DrawString("QO-100", SystemFonts.MessageBoxFont, Brushes.Gold, satPoint.X + 7, satPoint.Y - 8)
        ' The background box pads the measured text by 4 px horizontally and 3 px vertically.
        ' Without a QTH it shows the unavailable message.
        If Direction Then
            Dim text As String = Info(lat, lon)
            Dim size As SizeF = g.MeasureString(text, SystemFonts.MessageBoxFont)
            Using backBrush As New SolidBrush(Color.FromArgb(220, 12, 16, 22))
                g.FillRectangle(backBrush, infoOrigin.X - 4, infoOrigin.Y - 3, size.Width + 8, size.Height + 6)
            End Using
            g.DrawString(text, SystemFonts.MessageBoxFont, Brushes.WhiteSmoke, infoOrigin)
        End If

    End Sub
#End Region

End Class
