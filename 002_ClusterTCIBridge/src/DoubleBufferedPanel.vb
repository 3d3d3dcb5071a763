''' <summary>
''' A Panel that paints double buffered, so the SWL scale and the ticker draw without flicker.
''' </summary>
Public Class DoubleBufferedPanel
    Inherits Panel

    Public Sub New()
        DoubleBuffered = True
    End Sub
End Class
