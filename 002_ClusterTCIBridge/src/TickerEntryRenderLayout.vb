''' <summary>
''' Pairs a TickerEntry with an integer horizontal offset and width, storing both without checks.
''' </summary>
Public Class TickerEntryRenderLayout
    Public Property Entry As TickerEntry
    Public Property OffsetX As Integer
    Public Property Width As Integer
End Class
