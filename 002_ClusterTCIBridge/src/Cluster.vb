Public Class Cluster
    Public Property Spots As New List(Of SpotInfo)
    Public Property Lat As Double
    Public Property Lon As Double
    Public Property SpotCount As Integer
    Public Property CircleRadius As Integer
    Public Property CirclePosition As Point
    Public Property Heading As Integer

    Public Sub New(ByVal latitude As Double, ByVal longitude As Double, ByVal circleRadius As Integer)
        Lat = latitude
        Lon = longitude
        SpotCount = 0
        Me.CircleRadius = circleRadius
        CirclePosition = New Point()

        ' A home latitude of 999 means no locator is set; Heading then stays 0.
        If Form1.homelocatorLat <> 999 Then
            ' Calculate heading from origin to this cluster
            Heading = CalculateAzimuth(Form1.homelocatorLat, Form1.homelocatorLon, Lat, Lon)
        End If
    End Sub
    ''' <summary>
    ''' Add and remove spots through these methods so SpotCount moves with every change to Spots.
    ''' </summary>
    Public Sub AddSpot(spot As SpotInfo)
        Spots.Add(spot)
        SpotCount += 1
    End Sub
    Public Sub RemoveSpot(spot As SpotInfo)
        Spots.Remove(spot)
        SpotCount -= 1
    End Sub
    ''' <summary>
    ''' Squared distances avoid a square root. With CircleRadius 10, a click hits when dx² + dy² ≤
    ''' 100, e.g. an offset of (6, 8).
    ''' </summary>
    Public Function ContainsPoint(point As Point, zoomFactor As Double, imageLocation As Point) As Boolean
        ' Get the screen position of the cluster center

        Dim screenCenter = Map.ConvertLatLonToXY(Lat, Lon, Map.originalImageSize.Width, Map.originalImageSize.Height, Map.imageZoomFactor)

        ' Calculate the squared distance from the point to the cluster center
        Dim distanceSquared As Double = (point.X - (screenCenter.X + imageLocation.X)) ^ 2 + (point.Y - (screenCenter.Y + imageLocation.Y)) ^ 2

        ' Compare the squared distance to the squared CircleRadius
        Return distanceSquared <= CircleRadius ^ 2 * 1
    End Function
End Class
