''' <summary>
''' Holds a UDPComm flag; its setter calls OnUDPCommChanged only when the new value differs, so
''' repeated equal assignments trigger nothing.
''' </summary>
Public Class myUDPClass
    Private _UDPComm As Boolean
    Public Property UDPComm As Boolean
        Get
            Return _UDPComm
        End Get
        Set(ByVal value As Boolean)
            If (_UDPComm <> value) Then
                _UDPComm = value
                OnUDPCommChanged()
            End If
        End Set
    End Property
    Private Sub OnUDPCommChanged()
    End Sub
End Class
