' Stand-in for the GMap.NET library (not served here): the WinForms map control with its overlays,
' markers and polygons. Web Mercator projection (256-px tiles, 256*2^Zoom px world), Position is the
' map centre; zoom by mouse wheel, pan by dragging. No tiles (no network): a plain background is painted.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace GMap.NET.WindowsForms

    Public MustInherit Class GMapMarker
        Private _position As PointLatLng
        Friend Property Overlay As GMapOverlay
        Public Property Size As Size
        ''' <summary>Pixel offset of the drawn box's top-left corner from the position's pixel.</summary>
        Public Property Offset As Point
        ''' <summary>
        ''' In this stub, changing IsVisible does not repaint anything until the control next
        ''' paints, unlike GMap.NET's marker, which invalidates its control when visibility changes.
        ''' </summary>
        Public Property IsVisible As Boolean = True

        Public Sub New(pos As PointLatLng)
            _position = pos
        End Sub

        Public Property Position As PointLatLng
            Get
                Return _position
            End Get
            Set(value As PointLatLng)
                _position = value
                Overlay?.Control?.Invalidate()
            End Set
        End Property

        ''' <summary>Top-left of the marker in control pixels (position pixel plus Offset).</summary>
        Public ReadOnly Property LocalPosition As Point
            Get
                Dim c = Overlay?.Control
                If c Is Nothing Then Return Offset
                Dim p = c.FromLatLngToLocal(_position)
                Return New Point(p.X + Offset.X, p.Y + Offset.Y)
            End Get
        End Property

        Public Overridable Sub OnRender(g As Graphics)
        End Sub
    End Class

    Public Class GMapPolygon
        Public Property Name As String
        Public Property Points As List(Of PointLatLng)
        Public Property Stroke As Pen = New Pen(Color.FromArgb(155, Color.MidnightBlue), 5)
        Public Property Fill As Brush = New SolidBrush(Color.FromArgb(155, Color.AliceBlue))
        Public Property IsVisible As Boolean = True

        Public Sub New(points As List(Of PointLatLng), name As String)
            Me.Points = points : Me.Name = name
        End Sub

        Friend Sub Render(g As Graphics, map As GMapControl)
            If Points Is Nothing OrElse Points.Count < 2 Then Return
            Dim pts = Points.Select(Function(p) map.FromLatLngToLocal(p)).ToArray()
            If Fill IsNot Nothing Then g.FillPolygon(Fill, pts)
            If Stroke IsNot Nothing Then g.DrawPolygon(Stroke, pts)
        End Sub
    End Class

    Public Class GMapOverlay
        Public Property Id As String
        Public ReadOnly Property Markers As New ObservableCollection(Of GMapMarker)
        Public ReadOnly Property Polygons As New ObservableCollection(Of GMapPolygon)
        Friend Property Control As GMapControl

        Public Sub New(id As String)
            Me.Id = id
            AddHandler Markers.CollectionChanged, AddressOf MarkersChanged
            AddHandler Polygons.CollectionChanged, Sub() Control?.Invalidate()
        End Sub

        Private Sub MarkersChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each m As GMapMarker In e.NewItems : m.Overlay = Me : Next
            End If
            Control?.Invalidate()
        End Sub

        Friend Sub Render(g As Graphics)
            For Each p In Polygons.ToList()
                If p.IsVisible Then p.Render(g, Control)
            Next
            For Each m In Markers.ToList()
                If m.IsVisible Then m.OnRender(g)
            Next
        End Sub
    End Class

    Public Class GMapControl
        Inherits UserControl

        Private Const MaxLat As Double = 85.05112878
        Private _position As PointLatLng
        Private _zoom As Double
        Private _dragging As Boolean
        Private _dragFrom As Point
        Private _dragCentre As (X As Double, Y As Double)

        Public Event OnMapZoomChanged()

        Public ReadOnly Property Overlays As New ObservableCollection(Of GMapOverlay)
        Public Property MinZoom As Integer = 0
        Public Property MaxZoom As Integer = 24
        Public Property DragButton As MouseButtons = MouseButtons.Right
        Public Property CanDragMap As Boolean = True
        Public Property MouseWheelZoomType As MouseWheelZoomType = MouseWheelZoomType.MousePositionAndCenter
        Public Property ShowCenter As Boolean = True
        Public Property MapProvider As MapProviders.GMapProvider = MapProviders.GMapProviders.EmptyProvider

        Public Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            BackColor = Color.FromArgb(170, 211, 223)
            AddHandler Overlays.CollectionChanged, AddressOf OverlaysChanged
        End Sub

        Private Sub OverlaysChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems IsNot Nothing Then
                For Each o As GMapOverlay In e.NewItems : o.Control = Me : Next
            End If
            Invalidate()
        End Sub

        ''' <summary>Map centre.</summary>
        Public Property Position As PointLatLng
            Get
                Return _position
            End Get
            Set(value As PointLatLng)
                _position = New PointLatLng(Math.Max(-MaxLat, Math.Min(MaxLat, value.Lat)), value.Lng)
                Invalidate()
            End Set
        End Property

        Public Property Zoom As Double
            Get
                Return _zoom
            End Get
            Set(value As Double)
                value = Math.Max(MinZoom, Math.Min(MaxZoom, value))
                If value = _zoom Then Return
                _zoom = value
                Invalidate()
                RaiseEvent OnMapZoomChanged()
            End Set
        End Property

        ' --- Web Mercator: world pixels at the current zoom ---
        Private Function ToWorld(p As PointLatLng) As (X As Double, Y As Double)
            Dim size = 256.0 * Math.Pow(2, _zoom)
            Dim s = Math.Sin(Math.Max(-MaxLat, Math.Min(MaxLat, p.Lat)) * Math.PI / 180)
            Return ((p.Lng + 180) / 360 * size, (0.5 - Math.Log((1 + s) / (1 - s)) / (4 * Math.PI)) * size)
        End Function

        Private Function FromWorld(x As Double, y As Double) As PointLatLng
            Dim size = 256.0 * Math.Pow(2, _zoom)
            Dim n = Math.PI * (1 - 2 * y / size)
            Return New PointLatLng(Math.Atan(Math.Sinh(n)) * 180 / Math.PI, x / size * 360 - 180)
        End Function

        Public Function FromLocalToLatLng(x As Integer, y As Integer) As PointLatLng
            Dim c = ToWorld(_position)
            Return FromWorld(c.X + x - Width / 2.0, c.Y + y - Height / 2.0)
        End Function

        Friend Function FromLatLngToLocal(p As PointLatLng) As Point
            Dim w = ToWorld(p), c = ToWorld(_position)
            Return New Point(CInt(Math.Round(w.X - c.X + Width / 2.0)), CInt(Math.Round(w.Y - c.Y + Height / 2.0)))
        End Function

        ' --- Painting ---
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim g = e.Graphics
            ' GMap.NET's control draws map tiles from its MapProvider before the overlays. This
            ' stub only fills BackColor, so polygons and markers appear on a plain background and
            ' MapProvider is never read here.
            g.Clear(BackColor)
            g.SmoothingMode = SmoothingMode.AntiAlias
            For Each o In Overlays.ToList()
                o.Render(g)
            Next
            If ShowCenter Then
                Dim cx = Width \ 2, cy = Height \ 2
                g.DrawLine(Pens.Red, cx - 5, cy, cx + 5, cy)
                g.DrawLine(Pens.Red, cx, cy - 5, cx, cy + 5)
            End If
            MyBase.OnPaint(e)
        End Sub

        ' --- Mouse: wheel zoom, drag to pan ---
        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            Focus()
            MyBase.OnMouseEnter(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            Dim under = FromLocalToLatLng(e.X, e.Y)
            If MouseWheelZoomType = MouseWheelZoomType.MousePositionAndCenter Then Position = under
            Zoom = Math.Round(_zoom) + Math.Sign(e.Delta)
            If MouseWheelZoomType = MouseWheelZoomType.MousePositionWithoutCenter Then
                ' keep the point under the mouse where it was
                Dim w = ToWorld(under)
                Position = FromWorld(w.X - e.X + Width / 2.0, w.Y - e.Y + Height / 2.0)
            End If
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            If CanDragMap AndAlso e.Button = DragButton Then
                _dragging = True : _dragFrom = e.Location : _dragCentre = ToWorld(_position)
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            If _dragging Then
                Position = FromWorld(_dragCentre.X - (e.X - _dragFrom.X), _dragCentre.Y - (e.Y - _dragFrom.Y))
                Cursor = Cursors.SizeAll
            End If
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            If _dragging AndAlso e.Button = DragButton Then _dragging = False : Cursor = Cursors.Default
            MyBase.OnMouseUp(e)
        End Sub

    End Class

End Namespace
