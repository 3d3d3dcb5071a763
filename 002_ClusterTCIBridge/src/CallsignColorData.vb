''' <summary>
''' Plain data records: a band and mode pair, live telnet connection status, a copy of that status
''' without change events, and a callsign or comment match rule. TelnetStatusInfo implements
''' INotifyPropertyChanged, but only StatusTxt, Status and SpotCount raise it, and each does so only
''' when the new value differs from the stored one. CallsignColorData takes its match settings
''' through its constructor and keeps counters that the constructor leaves at their defaults.
''' </summary>
Public Class IgnoreSpotBandMode

    Public Property Band As String
    Public Property Mode As String
End Class

Public Class TelnetStatusInfo
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _StatusTxt As String
    Public Property StatusTxt() As String
        Get
            Return Me._StatusTxt
        End Get
        Set(ByVal value As String)
            ' VB string <> treats Nothing and an empty string as equal, so assigning "" while the
            ' value is still unset raises no event.
            If Me._StatusTxt <> value Then
                Me._StatusTxt = value
                Me.OnPropertyChanged("StatusTxt")
            End If
        End Set
    End Property

    Private _status As Integer
    Public Property Status() As Integer
        Get
            Return Me._status
        End Get
        Set(ByVal value As Integer)
            If Me._status <> value Then
                Me._status = value
                Me.OnPropertyChanged("Status")
            End If
        End Set
    End Property

    Private _spotcount As Long
    Public Property SpotCount() As Long
        Get
            Return Me._spotcount
        End Get
        Set(ByVal value As Long)
            If Me._spotcount <> value Then
                Me._spotcount = value
                Me.OnPropertyChanged("SpotCount")
            End If
        End Set
    End Property
    ''' <summary>
    ''' These auto-properties raise no PropertyChanged when changed.
    ''' </summary>
    Public Property Id As Integer
    Public Property Host As String
    Public Property Port As Integer
    Public Property User As String

    ''' <summary>
    ''' Passes Me as the sender; Protected so derived classes can also notify for their own
    ''' properties.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

End Class
''' <summary>
''' Same status fields as TelnetStatusInfo minus User, with no change notification.
''' </summary>
Public Class ClusterStatusSnapshot
    Public Property Id As Integer
    Public Property Host As String
    Public Property Port As Integer
    Public Property Status As Integer
    Public Property StatusTxt As String
    Public Property SpotCount As Long
End Class
Public Class CallsignColorData
    Public Property CallsignOrComment As String
    Public Property Search As String
    Public Property Exact As Boolean
    Public Property ColorValue As Integer
    Public Property TextColorValue As String
    Public Property UDPOut As Boolean
    Public Property TTS As Boolean
    Public Property Hide As Boolean
    Public Property ID As String
    Public Property HitCount As Integer
    Public Property LastSeen As Date


    ''' <summary>
    ''' TTS, HitCount and LastSeen are not set here, so they start as False, 0 and the Date default.
    ''' </summary>
    Public Sub New(callsignorcomment As String, search As String, exact As Boolean, colorValue As Integer, udpout As Boolean, hide As Boolean, id As String)
        Me.CallsignOrComment = callsignorcomment
        Me.Search = search
        Me.Exact = exact
        Me.ColorValue = colorValue
        Me.UDPOut = udpout
        Me.Hide = hide
        Me.ID = id
        Me.TextColorValue = ""

    End Sub

End Class
