' Parses TCI text messages from the radio, sends each message type to its handler and carries the
' resulting VFO, device and mode changes over to the main form on its UI thread. Frequency, device
' and modulation updates are stored in pending fields under pendingSync, so a burst of messages
' collapses into one flush that applies only the latest value of each field. A single background
' worker waits until the registered form has a window handle, then posts FlushPendingUiState to
' it. That flush takes and clears all pending values, updates labels and form properties, and sets
' RadioState band and mode group. Messages may arrive before RegisterUiOwner is called; they stay
' pending until an owner is registered. Spot-click events are forwarded as a callsign to
' N1MMBridge when the form enables that option.
Imports System.Threading

Public Module TCIinterface

    Private formatFreq As String = "{0.00}"
    ' Formatgedefinierte Variable für die Frequenzkommazahl

    Private typ As String
    ' Tcp Ip Message Typ - Variable

    Private content() As String
    ' Tcp Ip Message content Array

    Private freqStr As String
    ' Tcp Ip Message content Frequenzstring

    Private freqDbl As Double
    ' Tcp Ip Message content Frequenzkommazahl

    Private freqInt As Integer
    ' Tcp Ip Message content gerundete Frequenzganzzahl

    Private splitactive As Boolean
    ' Tcp Ip Message content Frequenzsplit aktiv

    Private vfo As Integer
    ' Tcp Ip Message VFO Bezeichnung im Array

    Public tcidevice As String

    Private arr(1) As String
    Private freqA As Integer
    Private freqB As Integer
    ' Tcp Ip Message Var für freqA und freqB Array für die Fehlersuche

    Private recnr As Integer
    ''' <summary>
    ''' Guards every pending* field and pendingUiUpdateScheduled; the queue methods, the flush and
    ''' RegisterUiOwner all take this lock.
    ''' </summary>
    Private ReadOnly pendingSync As New Object()
    ''' <summary>
    ''' True from the first queued change until FlushPendingUiState takes the values; while it is
    ''' True, further queue calls only overwrite pending values and do not start another dispatch.
    ''' </summary>
    Private pendingUiUpdateScheduled As Boolean
    ''' <summary>
    ''' Used as 0/1 through Interlocked so that at most one worker or posted flush exists at a time.
    ''' </summary>
    Private pendingUiDispatchWorkerRunning As Integer
    Private pendingDevice As String
    ''' <summary>
    ''' Nullable so that "no new frequency" stays distinct from any real frequency value.
    ''' </summary>
    Private pendingVfoAHz As Long?
    Private pendingVfoBHz As Long?
    Private pendingModeA As String
    Private pendingModeB As String
    Private uiOwner As Form1
    Private ReadOnly uiOwnerSync As New Object()

    ''' <summary>
    ''' If updates were queued while no owner existed, the worker has already quit but
    ''' pendingUiUpdateScheduled is still True. No later queue call would restart dispatch, so
    ''' registration restarts it here.
    ''' </summary>
    Public Sub RegisterUiOwner(owner As Form1)
        SyncLock uiOwnerSync
            uiOwner = owner
        End SyncLock

        Logger.WriteDebug($"TCIInterface: RegisterUiOwner() ownerSet={owner IsNot Nothing} handleCreated={If(owner IsNot Nothing, owner.IsHandleCreated.ToString(), "n/a")}", LogLevel.DebugLevel)

        Dim flushAlreadyScheduled As Boolean
        SyncLock pendingSync
            flushAlreadyScheduled = pendingUiUpdateScheduled
        End SyncLock

        If flushAlreadyScheduled Then
            EnsurePendingUiFlushDispatched()
        End If
    End Sub

    Private Function GetUiOwner() As Form1
        SyncLock uiOwnerSync
            Return uiOwner
        End SyncLock
    End Function

    ' Tcp Ip Message Hauptmethode
    Public Sub parseTCI(txt As String)
        ' Entry point for each received text; it can hold several semicolon-separated messages and
        ' is called recursively once per message.
        Logger.WriteDebug("TCIInterface: parseTCI() raw=" & txt, LogLevel.DebugLevel)
        ' Tcp Ip Message bereinigen

        ' mehrere Nachrichten in einer
        Dim spl As String() = txt.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
        ' A single message with a trailing ';' splits into one entry and falls through;
        ' "vfo:0,0,7074000;device:X;" gives two recursive calls and nothing more here.
        If spl.Length > 1 Then
            For Each entry As String In spl
                ' jede einzelne Nachricht verarbeiten
                parseTCI(entry)
            Next
            Exit Sub
        End If

        txt = txt.Trim(";"c)
        ' Tcp Ip Message bei Semikolon aufteilen

        If txt = "stop" Then Logger.WriteDebug("TCIInterface() received 'stop'", LogLevel.DebugLevel)
        ' falls 'stop' empfangen, Debugmeldung schreiben
        If txt = "start" Then Logger.WriteDebug("TCIInterface() received 'start'", LogLevel.DebugLevel)
        ' falls 'start' empfangen, Debugmeldung schreiben

        If txt.IndexOf(":") >= 0 Then
            Dim colonIndex As Integer

            ' Tcp Ip Nachricht Array für Typ und content teilen
            colonIndex = txt.IndexOf(":"c)
            If colonIndex >= 0 Then
                ' The type is everything before the first colon, lower-cased; content is the
                ' comma-split rest, so "vfo:0,0,14074000" gives typ "vfo" and content
                ' {"0","0","14074000"}.
                typ = txt.Substring(0, colonIndex).Trim.ToLowerInvariant()
                content = Split(txt.Substring(colonIndex + 1), ",")

                If typ.Contains("spot") OrElse typ.Contains("click") Then
                    Logger.WriteDebug($"TCIInterface: incoming event typ='{typ}' raw='{txt}'", LogLevel.Info)
                End If

                If typ = "split_enable" Then
                    ' content(0) is compared with recnr through implicit conversion; CBool accepts
                    ' the strings "true" and "false".
                    If CBool(content(1)) And content(0) = recnr Then
                        splitactive = True
                        ' wenn empfangene Nachricht für RX1 und der Split enabled True ist, dann Splitstatus True
                    ElseIf Not (CBool(content(1))) And content(0) = recnr Then
                        splitactive = False
                        ' wenn empfangene Nachricht für RX1 und der Split enabled False ist, dann Splitstatus False
                    End If
                End If
                ' TCI Messages je nach Typ annehmen und verarbeiten

                Select Case typ
                    ' Three type spellings are all treated as a spot click.
                    Case "clicked_on_spot", "rx_clicked_on_spot", "spot_clicked"
                        HandleSpotClicked(content)

                    Case "vfo"
                        ' Only three-part payloads for receiver 0 are used: VFO 0 goes to A and
                        ' VFO 1 to B, so "0,1,7074000" queues 7074000 Hz for VFO B.
                        If content.Length = 3 Then
                            Dim rx As String = content(0)
                            Dim vfoNr As String = content(1)
                            Dim freqStr As String = content(2)
                            Logger.WriteDebug($"TCIInterface: HIT Case vfo rx={rx} vfoNr={vfoNr} freq={freqStr}", LogLevel.Info)
                            Logger.WriteDebug($"TCIInterface: parseTCI() vfo rx={rx} vfoNr={vfoNr} freq={freqStr}", LogLevel.DebugLevel)
                            If CDbl(rx) = 0 And CDbl(vfoNr) = 0 Then
                                QueueVfoUpdate(0, CLng(freqStr))
                            ElseIf CDbl(rx) = 0 And CDbl(vfoNr) = 1 Then
                                QueueVfoUpdate(1, CLng(freqStr))
                            End If
                        End If

                    Case "device"
                        QueueDeviceUpdate(content(0))

                    Case "trx"
                        If CDbl(content(0)) = recnr Then
                            Dim txEnabled As Boolean
                            txEnabled = CBool(content(1))
                        End If

                    Case "tune"
                        If CDbl(content(0)) = recnr Then
                            Dim tuneEnabled As Boolean
                            tuneEnabled = CBool(content(1))
                        End If

                    Case "modulation"
                        ' The first field picks the slot, 0 for mode A and 1 for mode B; any other
                        ' value is ignored.
                        If CDbl(content(0)) = 0 Then
                            QueueModulationUpdate(0, content(1))
                        End If

                        If CDbl(content(0)) = 1 Then
                            QueueModulationUpdate(1, content(1))
                        End If


                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' The click is dropped unless an owner form is registered and its SpotClickToN1MM option is
    ''' on.
    ''' </summary>
    Private Sub HandleSpotClicked(contentParts As String())
        Dim uiForm = GetUiOwner()
        If uiForm Is Nothing OrElse Not uiForm.SpotClickToN1MM Then
            Logger.WriteDebug("TCIInterface: spot-click received but SpotClickToN1MM is disabled", LogLevel.DebugLevel)
            Exit Sub
        End If

        Dim callsign As String = ExtractCallsignFromSpotClicked(contentParts)
        If String.IsNullOrWhiteSpace(callsign) Then
            Logger.WriteDebug("TCIInterface: spot_clicked received but no callsign could be extracted from payload '" & String.Join(",", contentParts) & "'", LogLevel.Warn)
            Exit Sub
        End If

        Logger.WriteDebug($"TCIInterface: forwarding spot_clicked callsign '{callsign}' to N1MM", LogLevel.Info)
        N1MMBridge.HandleReceivedSpotClick(callsign)
    End Sub

    ''' <summary>
    ''' Returns the first field that normalizes to a callsign-like token, or an empty string. For
    ''' {"1","\"dl1abc\"","14025000"}, "1" is too short, "DL1ABC" matches and is returned, and the
    ''' frequency is never reached because it has no letters.
    ''' </summary>
    Private Function ExtractCallsignFromSpotClicked(contentParts As String()) As String
        If contentParts Is Nothing Then Return String.Empty

        For Each part In contentParts
            Dim normalized As String = NormalizeSpotClickedToken(part)
            If IsLikelyCallsign(normalized) Then
                Return normalized
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Trims whitespace and quotes, upper-cases, and keeps only letters, digits and '/', so "
    ''' \"ea8/dl1abc-p\" " becomes "EA8/DL1ABCP".
    ''' </summary>
    Private Function NormalizeSpotClickedToken(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty

        Dim trimmed = value.Trim().Trim(""""c)
        Dim normalized = trimmed.ToUpperInvariant()
        Dim filtered = normalized.Where(Function(ch) Char.IsLetterOrDigit(ch) OrElse ch = "/"c).ToArray()
        Return New String(filtered)
    End Function

    ''' <summary>
    ''' Heuristic only: at least three characters with at least one letter and at least one digit.
    ''' </summary>
    Private Function IsLikelyCallsign(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        If value.Length < 3 Then Return False
        If Not value.Any(Function(ch) Char.IsLetter(ch)) Then Return False
        If Not value.Any(Function(ch) Char.IsDigit(ch)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Only indexes 0 and 1 store a value, but a flush is scheduled either way.
    ''' </summary>
    Private Sub QueueVfoUpdate(vfoIndex As Integer, freqHz As Long)
        Logger.WriteDebug($"TCIInterface: QueueVfoUpdate() vfoIndex={vfoIndex} freqHz={freqHz}", LogLevel.DebugLevel)
        SyncLock pendingSync
            If vfoIndex = 0 Then
                pendingVfoAHz = freqHz
            ElseIf vfoIndex = 1 Then
                pendingVfoBHz = freqHz
            End If
        End SyncLock

        SchedulePendingUiFlush()
    End Sub

    Private Sub QueueDeviceUpdate(deviceName As String)
        SyncLock pendingSync
            pendingDevice = deviceName
        End SyncLock

        SchedulePendingUiFlush()
    End Sub

    Private Sub QueueModulationUpdate(vfoIndex As Integer, modulation As String)
        SyncLock pendingSync
            If vfoIndex = 0 Then
                pendingModeA = modulation
            ElseIf vfoIndex = 1 Then
                pendingModeB = modulation
            End If
        End SyncLock

        SchedulePendingUiFlush()
    End Sub

    ''' <summary>
    ''' Test-and-set under the lock: only the first change since the last flush goes on to dispatch.
    ''' </summary>
    Private Sub SchedulePendingUiFlush()
        Dim shouldSchedule As Boolean = False
        SyncLock pendingSync
            If Not pendingUiUpdateScheduled Then
                pendingUiUpdateScheduled = True
                shouldSchedule = True
            End If
        End SyncLock

        Logger.WriteDebug($"TCIInterface: SchedulePendingUiFlush() shouldSchedule={shouldSchedule} pendingUiUpdateScheduled={pendingUiUpdateScheduled}", LogLevel.DebugLevel)

        If shouldSchedule Then
            EnsurePendingUiFlushDispatched()
        End If
    End Sub

    ''' <summary>
    ''' Interlocked.Exchange returns the previous value, so only the caller that changes the flag
    ''' from 0 to 1 starts a worker.
    ''' </summary>
    Private Sub EnsurePendingUiFlushDispatched()
        Dim uiForm = GetUiOwner()
        Logger.WriteDebug($"TCIInterface: EnsurePendingUiFlushDispatched() enter handleCreated={If(uiForm Is Nothing, "owner-null", uiForm.IsHandleCreated.ToString())}", LogLevel.DebugLevel)


        If Interlocked.Exchange(pendingUiDispatchWorkerRunning, 1) = 1 Then
            Logger.WriteDebug("TCIInterface: EnsurePendingUiFlushDispatched() worker already running", LogLevel.DebugLevel)
            Return
        End If

        ' Polls every 100 ms until the owner form has a handle; stops without dispatching if the
        ' owner is missing or disposed.
        Task.Run(
            Async Function()
                Dim dispatched As Boolean = False
                Try
                    While True
                        Dim ownerForm = GetUiOwner()

                        If ownerForm Is Nothing OrElse ownerForm.IsDisposed Then
                            Exit While
                        End If

                        If ownerForm.IsHandleCreated Then
                            Dim flushAction As Action =
                            Sub()
                                Try
                                    FlushPendingUiState()
                                Finally
                                    ' Runs on the UI thread after the flush. Changes queued during
                                    ' the flush found the worker flag still set and could not
                                    ' dispatch, so pendingUiUpdateScheduled is checked again and
                                    ' dispatch is restarted if needed.
                                    Interlocked.Exchange(pendingUiDispatchWorkerRunning, 0)

                                    Dim hasMorePending As Boolean
                                    SyncLock pendingSync
                                        hasMorePending = pendingUiUpdateScheduled
                                    End SyncLock

                                    If hasMorePending Then
                                        EnsurePendingUiFlushDispatched()
                                    End If
                                End Try
                            End Sub

                            ' BeginInvoke posts the flush asynchronously to the form's thread; the
                            ' direct call covers the case where the code already runs on that
                            ' thread.
                            If ownerForm.InvokeRequired Then
                                ownerForm.BeginInvoke(flushAction)
                            Else
                                flushAction()
                            End If
                            dispatched = True
                            Exit While
                        End If

                        Await Task.Delay(100).ConfigureAwait(False)
                    End While
                Finally
                    ' Clears the flag when nothing was posted, so a later RegisterUiOwner or queue
                    ' call can start a new worker; the pending values and the scheduled flag are
                    ' kept.
                    If Not dispatched Then
                        Interlocked.Exchange(pendingUiDispatchWorkerRunning, 0)
                    End If
                End Try
            End Function)
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the pending values and clears them under the lock, then applies them
    ''' outside it; a null value means that field did not change. If the owner is gone it returns
    ''' before clearing, so the values stay pending.
    ''' </summary>
    Private Sub FlushPendingUiState()
        Dim uiForm As Form1 = GetUiOwner()

        If uiForm Is Nothing OrElse uiForm.IsDisposed Then
            Logger.WriteDebug("TCIInterface: FlushPendingUiState() skipped because owner is not available", LogLevel.Warn)
            Return
        End If

        Dim deviceName As String = Nothing
        Dim vfoAHz As Long? = Nothing
        Dim vfoBHz As Long? = Nothing

        Dim modeA As String = Nothing
        Dim modeB As String = Nothing

        SyncLock pendingSync
            deviceName = pendingDevice
            vfoAHz = pendingVfoAHz
            vfoBHz = pendingVfoBHz
            modeA = pendingModeA
            modeB = pendingModeB

            pendingDevice = Nothing
            pendingVfoAHz = Nothing
            pendingVfoBHz = Nothing
            pendingModeA = Nothing
            pendingModeB = Nothing

            ' Clearing the flag here lets the next queued change schedule a new flush.
            pendingUiUpdateScheduled = False
        End SyncLock

        Logger.WriteDebug($"TCIInterface: FlushPendingUiState() device={If(deviceName, "<null>")} vfoAHz={If(vfoAHz.HasValue, vfoAHz.Value.ToString(), "<null>")} vfoBHz={If(vfoBHz.HasValue, vfoBHz.Value.ToString(), "<null>")} modeA={If(modeA, "<null>")} modeB={If(modeB, "<null>")}", LogLevel.DebugLevel)

        ' A new device name updates the window title, the public tcidevice field and the TCI
        ' connection status.
        If Not String.IsNullOrWhiteSpace(deviceName) Then
            uiForm.Text = uiForm.form1title & " - " & deviceName
            tcidevice = deviceName
            uiForm.writeConnStatus("running", "connected", "TCI")
        End If

        If vfoAHz.HasValue Then
            ApplyVfoUiState(0, vfoAHz.Value)
        End If
        If vfoBHz.HasValue Then
            ApplyVfoUiState(1, vfoBHz.Value)
        End If

        If Not String.IsNullOrWhiteSpace(modeA) Then
            uiForm.modeVFOA = modeA
            ' Only mode A sets the mode group; mode B just updates the form property.
            RadioState.CurrentModeGroup = FrequencyManager.GetModeGroup(modeA)
        End If

        If Not String.IsNullOrWhiteSpace(modeB) Then
            uiForm.modeVFOB = modeB
        End If
    End Sub

    ''' <summary>
    ''' Splits a Hz value into whole kHz and a three-digit Hz remainder for the two labels, and
    ''' stores the kHz value as a Double on the form.
    ''' </summary>
    Private Sub ApplyVfoUiState(vfoIndex As Integer, freqHz As Long)
        Dim uiForm As Form1 = GetUiOwner()

        If uiForm Is Nothing OrElse uiForm.IsDisposed Then
            Logger.WriteDebug("TCIInterface: ApplyVfoUiState() skipped because owner is not available", LogLevel.Warn)
            Return
        End If

        ' Worked example: 14074250 Hz gives main 14074, shown as "14,074" with the culture's group
        ' separator, and remainder 250 shown as "250"; 7000005 Hz gives a remainder of 5, shown as
        ' "005". FreqVFOA becomes 14074.25.
        Dim freqKhzMain = freqHz \ 1000
        Dim freqDecimal = freqHz Mod 1000
        Dim freqKhz = freqHz / 1000.0

        Logger.WriteDebug($"TCIInterface: ApplyVfoUiState() vfoIndex={vfoIndex} freqHz={freqHz} main={freqKhzMain} frac={freqDecimal}", LogLevel.DebugLevel)

        If vfoIndex = 0 Then
            uiForm.LblRX0.Text = freqKhzMain.ToString("N0")
            uiForm.LblRX0small.Text = freqDecimal.ToString("D3")
            uiForm.FreqVFOA = freqKhz
            ' The band comes from VFO A's kHz value only; a VFO B update never changes
            ' CurrentBand.
            RadioState.CurrentBand = CStr(getBand(uiForm.FreqVFOA))
            Logger.WriteDebug($"TCIInterface: ApplyVfoUiState() VFOA label={uiForm.LblRX0.Text}.{uiForm.LblRX0small.Text} freqKhz={uiForm.FreqVFOA}", LogLevel.DebugLevel)
        ElseIf vfoIndex = 1 Then
            uiForm.LblRX1.Text = freqKhzMain.ToString("N0")
            uiForm.LblRX1small.Text = freqDecimal.ToString("D3")
            uiForm.FreqVFOB = freqKhz
            Logger.WriteDebug($"TCIInterface: ApplyVfoUiState() VFOB label={uiForm.LblRX1.Text}.{uiForm.LblRX1small.Text} freqKhz={uiForm.FreqVFOB}", LogLevel.DebugLevel)
        End If
    End Sub

End Module
