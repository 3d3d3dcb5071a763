''' <summary>
''' Plain container for one sun-weather reading keyed by date and hour; HasData flags filled values.
''' </summary>
Public Class SunWeather
    Public Property [Date] As String
    Public Property Hour As Integer
    Public Property SFI As Integer
    Public Property A As Integer
    Public Property K As Integer
    Public Property Forecast As String
    Public Property HasData As Boolean
End Class
