' Holds the radio's current and previous band and mode group for the whole program, and announces
' changes through events. Each setter ignores an unchanged value, moves the old value into the
' previous field, stores the new one, raises its own change event and then BandModeChanged with
' the current pair.
Partial Module RadioState
    ''' <summary>
    ''' Both bands start empty, so the first real band raises CurrentBandChanged with an empty
    ''' previous value.
    ''' </summary>
    Private _previousBand As String = ""
    Private _currentBand As String = ""
    Public ReadOnly Property PreviousBand As String
        Get
            Return _previousBand
        End Get
    End Property
    Private _previousModeGroup As String = ""
    Private _currentModeGroup As String = ""
    Public ReadOnly Property PreviousModeGroup As String
        Get
            Return _previousModeGroup
        End Get
    End Property
    Public Property CurrentModeGroup As String
        Get
            Return _currentModeGroup
        End Get
        Set(value As String)
            ' Setting the same value again raises nothing and keeps the previous value unchanged.
            If _currentModeGroup <> value Then
                _previousModeGroup = _currentModeGroup
                _currentModeGroup = value

                ' Handlers of the specific event run before BandModeChanged, and both see the
                ' already updated fields.
                RaiseEvent CurrentModeGroupChanged(_previousModeGroup, _currentModeGroup)
                RaiseEvent BandModeChanged(_currentBand, _currentModeGroup)
            End If
        End Set
    End Property

    Public Property CurrentBand As String
        Get
            Return _currentBand
        End Get
        Set(value As String)
            If _currentBand <> value Then
                _previousBand = _currentBand
                _currentBand = value

                RaiseEvent CurrentBandChanged(_previousBand, _currentBand)
                ' Passes the stored mode group together with the new band, so listeners always get
                ' a complete current pair.
                RaiseEvent BandModeChanged(_currentBand, _currentModeGroup) ' Band oder Modegroup können sich ändern
            End If
        End Set
    End Property

    Public Event CurrentBandChanged(previous As String, current As String)
    Public Event CurrentModeGroupChanged(previous As String, current As String)
    Public Event BandModeChanged(band As String, mode As String)

End Module
