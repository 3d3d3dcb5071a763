''' <summary>
''' Pairs a TickerEntry with a Rectangle, storing its bounds without any checks or logic.
''' </summary>
Public Class TickerHitRegion
    Public Property Entry As TickerEntry
    Public Property Bounds As Rectangle
End Class
