''' <summary>
''' One band of the SWL tuning scale: name, range in kHz, unit label and scale colours.
''' </summary>
Public Class BandInfo
    Public Property Name As String
    Public Property LowKhz As Integer
    Public Property HighKhz As Integer
    Public Property Units As String
    Public Property ScaleColor As Color
    Public Property IndicatorColor As Color

    Public Sub New(name As String, lowKhz As Integer, highKhz As Integer, units As String, scaleColor As Color, indicatorColor As Color)
        Me.Name = name
        Me.LowKhz = lowKhz
        Me.HighKhz = highKhz
        Me.Units = units
        Me.ScaleColor = scaleColor
        Me.IndicatorColor = indicatorColor
    End Sub
End Class
