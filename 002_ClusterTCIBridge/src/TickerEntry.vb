''' <summary>
''' Holds a callsign, country, text and flag image as plain settable properties, with no logic.
''' </summary>
Public Class TickerEntry
    Public Property Callsign As String
    Public Property Country As String
    Public Property Text As String
    Public Property FlagImage As Image
End Class
