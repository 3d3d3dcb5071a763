''' <summary>
''' Data for one globe map spot. Spotter coordinates are nullable so a missing spotter position
''' differs from 0,0.
''' </summary>
Public Class GlobeMapSpot
#Region "Properties"
    Public Property Callsign As String
    Public Property Country As String
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property PositionKey As String
    Public Property SpotterLatitude As Double?
    Public Property SpotterLongitude As Double?
    Public Property BandText As String
    Public Property ModeGroup As String
    Public Property FrequencyText As String
    Public Property Mode As String
    Public Property Spotter As String
    Public Property TimeText As String
    Public Property Comment As String
    Public Property FlagDataUri As String
#End Region
End Class
