' Stand-in for the GMap.NET library (not served here): GMarkerGoogle, a marker drawn as a simple
' coloured pin whose tip sits on its position (colour and size taken from the GMarkerGoogleType name).
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace GMap.NET.WindowsForms.Markers

    Public Enum GMarkerGoogleType
        red
        red_small
        green
        green_small
        blue
        blue_small
    End Enum

    Public Class GMarkerGoogle
        Inherits GMapMarker

        Private ReadOnly _color As Color

        Public Sub New(p As PointLatLng, type As GMarkerGoogleType)
            MyBase.New(p)
            Dim name = type.ToString()
            _color = Color.FromName(name.Split("_"c)(0))
            Size = If(name.EndsWith("_small"), New Size(12, 20), New Size(20, 34))
            Offset = New Point(-Size.Width \ 2, -Size.Height)
        End Sub

        ''' <summary>
        ''' GMap.NET's GMarkerGoogle draws a bitmap pin image; this stub paints a filled circle over
        ''' a triangle in the named colour instead.
        ''' </summary>
        Public Overrides Sub OnRender(g As Graphics)
            Dim p = LocalPosition
            Dim w = Size.Width, h = Size.Height
            Dim oldMode = g.SmoothingMode
            g.SmoothingMode = SmoothingMode.AntiAlias
            Using b As New SolidBrush(_color), pen As New Pen(Color.FromArgb(160, Color.Black))
                Dim tip() As PointF = {New PointF(p.X + w * 0.1F, p.Y + w * 0.65F), New PointF(p.X + w * 0.9F, p.Y + w * 0.65F), New PointF(p.X + w / 2.0F, p.Y + h)}
                g.FillPolygon(b, tip)
                g.FillEllipse(b, p.X, p.Y, w - 1, w - 1)
                g.DrawEllipse(pen, p.X, p.Y, w - 1, w - 1)
                g.FillEllipse(Brushes.White, p.X + w * 0.33F, p.Y + w * 0.33F, w * 0.33F, w * 0.33F)
            End Using
            g.SmoothingMode = oldMode
        End Sub
    End Class

End Namespace
