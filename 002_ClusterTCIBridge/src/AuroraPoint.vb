''' <summary>
''' Plain data holder pairing a map position with an aurora probability.
''' </summary>
Public Class AuroraPoint
    Property Latitude As Double   ' -90 ... +90
    Property Longitude As Double   ' -180 ... +180
    Property Probability As Integer   ' 0 - 100 %
End Class
