Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

'This Class is to draw the Night/Day line and area in the PropagationMap
Public Class NiteOverlay
    Private mapWidth As Integer
    Private mapHeight As Integer
    Private twilightAngle As Double = 90

    Private nightAngle As Double = 87

    Private shadowRadius As Double = 10007543.398010286

    ' Holds the position of the Sub Solar point
    Private sunPosition As PointF

    Private color As Color = Color.FromArgb(64, 0, 0, 0)

    Sub New(mapWidth As Integer, mapHeight As Integer)
        Me.mapWidth = mapWidth
        Me.mapHeight = mapHeight
    End Sub

    ''' <summary>
    ''' Recomputes sunPosition first. GetShadowPosition reads that field, so the order of these two
    ''' calls matters.
    ''' </summary>
    Public Sub DrawNightOverlay(g As Graphics, dateTime As Date)

        sunPosition = CalculateSunPosition(dateTime)
        Dim shadowCenter As PointF = GetShadowPosition()

        ' Draw twilights
        If True Then
            ' Both layers are semi-transparent. Where they overlap, the alpha compounds and that
            ' area gets darker.
            DrawTwilightCircle(g, shadowCenter, twilightAngle, Color.FromArgb(64, 0, 0, 0))
            DrawTwilightCircle(g, shadowCenter, nightAngle, Color.FromArgb(128, 0, 0, 0))
        End If

    End Sub

    Private Function CalculateSunPosition(dateTime As Date) As PointF

        Dim days As Double = dateTime.DayOfYear + (dateTime.Hour - 12) / 24
        Dim decl As Single = CSng(-23.44 * Math.Cos(2 * Math.PI * (days + 10) / 365.25))
        ' Converts time to degrees at 15 per hour and 1 per 4 minutes, so 18:30 gives 277.5 and
        ' [long] = -97.5. Hour is never negative, so the 180 - timeDegrees branch always runs, giving 180
        ' down to -179.75.
        Dim timeDegrees As Double = dateTime.Hour * 15 + dateTime.Minute / 4
        Dim [long] As Single = CSng(If(timeDegrees < 0, timeDegrees + 180, 180 - timeDegrees))

        Return New PointF([long], decl)

    End Function

    ' Returns the center point of the shadow.
    Private Function GetShadowPosition() As PointF

        Return New PointF(((sunPosition.X + 360) Mod 360 - 180), -sunPosition.Y)

    End Function

    ' Draws a twilight area.
    Private Sub DrawTwilightCircle(g As Graphics, shadowCenter As PointF, twilightAngle As Double, fillColor As Color)

        ' Get the shadow radius, given the current twilight angle
        Dim shadowSize As Double = GetShadowRadiusFromAngle(twilightAngle)

        ' Fill with specified color
        Dim fillBrush As New SolidBrush(fillColor)

        ' Shadow top left position
        Dim shadowX As Single = CSng((shadowCenter.X + 180) * (mapWidth / 360))
        ' Equirectangular mapping: longitude -180..180 spans 0..mapWidth and latitude 90..-90
        ' spans 0..mapHeight. On a 720x360 map, (0, 0) lands at (360, 180).
        Dim shadowY As Single = CSng(((90 - shadowCenter.Y) * (mapHeight / 180)))

        ' FillEllipse takes the top-left corner, so the center is shifted by the radius on both
        ' axes.
        g.FillEllipse(fillBrush, CInt(shadowX - shadowSize), CInt(shadowY - shadowSize), CInt(shadowSize * 2), CInt(shadowSize * 2))
        fillBrush.Dispose()

    End Sub

    ' Returns the radius of the shadow for a specified viewing angle, in map pixels.
    Private Function GetShadowRadiusFromAngle(angle As Double) As Double

        ' shadowRadius is a quarter of the Earth's circumference in metres, so a degree of arc is
        ' shadowRadius / 90 metres.
        Dim arcLength As Double = shadowRadius / 90 * angle

        ' The map's width spans the whole circumference, four times shadowRadius.
        Return (shadowRadius - arcLength) * mapWidth / (shadowRadius * 4)

    End Function

End Class
