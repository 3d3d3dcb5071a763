''' <summary>
''' One spot drawn on the map. Map.DrawCluster fills it; Cluster and CircleDetailData read it.
''' </summary>
Public Class SpotInfo
    Public Property Country As String
    Public Property Callsign As String
    Public Property Spotter As String
    Public Property Frequency As Double
    Public Property Continent As String
    Public Property Mode As String
    ''' <summary>
    ''' Time holds the spot time as text, next to the Date in Timestamp; nothing in this class keeps
    ''' the two in step.
    ''' </summary>
    Public Property Time As String
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property Timestamp As Date

    ''' <summary>
    ''' Copies each argument into the property of the same name without checks, so null strings and
    ''' out-of-range latitude or longitude are kept as given.
    ''' </summary>
    Public Sub New(country As String, callsign As String, spotter As String, frequency As Double, continent As String, mode As String, time As String, latitude As Double, longitude As Double, timestamp As Date)
        Me.Country = country
        Me.Callsign = callsign
        Me.Spotter = spotter
        Me.Frequency = frequency
        Me.Continent = continent
        Me.Mode = mode
        Me.Time = time
        Me.Latitude = latitude
        Me.Longitude = longitude
        Me.Timestamp = timestamp
    End Sub
End Class
