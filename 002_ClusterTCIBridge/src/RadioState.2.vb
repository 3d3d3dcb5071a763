''' <summary>
''' Holds the last known radio state for the whole process. The StateChanged event is raised only
''' from NotifyVfoUpdated.
''' </summary>
Partial Public Module RadioState
    ''' <summary>
    ''' Signals that the radio VFO state has been updated and UI / dependent
    ''' services should refresh.
    ''' </summary>
    Public Event StateChanged()

    ' ------------------------------------------------------------------

    ' CurrentBand and CurrentModeGroup stand in RadioState.vb, which raises their change events.
    Public Property CurrentSSB As String
    Public Property CurrentVFO As String
    Public Property MainFrequencyHz As Long
    Public Property OFVFrequencyHz As Long
    Public Property PowerOn As Boolean
    Public Property TxActive As Boolean

    ''' <summary>
    ''' Invoked by TCIInterface whenever new VFO data has been parsed.
    ''' Raises the StateChanged event.
    ''' </summary>
    Public Sub NotifyVfoUpdated()
        ' Handlers run on the caller's thread, so subscribers that touch controls must marshal to
        ' the UI thread themselves.
        RaiseEvent StateChanged()
    End Sub

End Module
