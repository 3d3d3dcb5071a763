' Drives an external Hamlib host process through a text command protocol: it connects to a rig,
' reads and sets frequency and mode, and polls the rig on a timer so it can raise change events
' and update the shared RadioState. Connect validates the endpoint, starts the host, sends
' "connect" and then starts polling. The poll counts consecutive good and bad readings, and after
' three failures it hands off to TryReconnect, which retries Connect on its own timer every 3 s
' until it succeeds or Shutdown runs. A generation counter, bumped by StartPolling and
' StopPolling, makes callbacks from superseded timers exit. Once shutdownRequested is set, it
' stops reconnect loops and keeps Connect from reporting success.
Imports System.Threading

Public Class HamlibManager

    ''' <summary>
    ''' The host process is owned for the manager's lifetime, and its HostStateChanged event is
    ''' wired up in the constructor.
    ''' </summary>
    Private ReadOnly _proc As New HamlibProcess()

    Private pollTimer As Threading.Timer
    ''' <summary>
    ''' Both last-seen frequencies start at 0, so the first positive reading always raises
    ''' FrequencyChanged. StartPolling does not reset them, so after a reconnect an unchanged
    ''' frequency raises no event.
    ''' </summary>
    Private lastFreqA As Double = 0
    Private lastFreqB As Double = 0
    ''' <summary>
    ''' While this is False the poll never reads VFO 1, f2 stays 0, and no FrequencyChanged event is
    ''' raised for VFO 1.
    ''' </summary>
    Private ReadOnly pollSecondaryVfo As Boolean = False

    ''' <summary>
    ''' Incremented on every start and stop of polling, so a timer callback that captured an older
    ''' value knows to exit.
    ''' </summary>
    Private pollGeneration As Integer = 0

    Public Event StateChanged(ByVal isConnected As Boolean)
    Public Event FrequencyChanged(freqHz As Double, vfo As Integer)
    Public Event ModeGroupChanged(modegroup As String, vfo As Integer)

    Private pollFailCount As Integer = 0
    ''' <summary>
    ''' Used only to log transitions between lost and restored. It starts True so that the first run
    ''' of failures logs the loss.
    ''' </summary>
    Private RigConnected As Boolean = True
    Private pollOkCount As Integer = 0
    ''' <summary>
    ''' Works as a 0/1 flag through Interlocked, so that poll ticks never overlap.
    ''' </summary>
    Private pollBusy As Integer = 0


    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _proc IsNot Nothing AndAlso _proc.IsConnected
        End Get
    End Property

    Public Sub New()

        AddHandler _proc.HostStateChanged, AddressOf OnHostStateChanged

    End Sub

    ''' <summary>
    ''' Only a stopped host is reported here. A connected state is raised by Connect after the rig
    ''' answers, not when the host merely starts.
    ''' </summary>
    Private Sub OnHostStateChanged(isRunning As Boolean, pid As Integer)
        If Not isRunning Then
            RaiseEvent StateChanged(False)
        End If
    End Sub

    Public Function Connect(model As Integer, port As String, baud As Integer, Optional timeoutMs As Integer = 8000) As Boolean
        Try

            Dim endpointError As String = Nothing
            ' Validation happens before the host is started, so a bad model or port returns False
            ' without launching the process.
            If Not HamlibRigCatalog.TryValidateEndpoint(model, port, endpointError) Then
                Logger.WriteDebug("HamlibManager - Connect(): endpoint validation failed. " & endpointError, LogLevel.Warn)
                Return False
            End If

            Logger.WriteDebug("HamlibManager - Connect(): starting host...", LogLevel.DebugLevel)
            _proc.Start(timeoutMs)

            Logger.WriteDebug($"HamlibManager - Connect(): sending connect {model} {port} {baud}", LogLevel.DebugLevel)
            Dim resp = _proc.SendCommand($"connect {model} {port} {baud}", timeoutMs)
            ' A null reply is mapped to an empty string so that the checks below can call
            ' ToUpperInvariant safely.
            If resp Is Nothing Then resp = ""

            ' The match is a case-insensitive substring test on the reply. Success also requires
            ' that Shutdown has not been requested, otherwise control falls through to the failure
            ' branches and the host is stopped.
            If resp.ToUpperInvariant().Contains("CONNECT=TRUE") AndAlso Interlocked.CompareExchange(shutdownRequested, 0, 0) = 0 Then

                Logger.WriteDebug("HamlibManager - Connect(): connected successfully", LogLevel.Info)
                ' Counters are reset so the new session starts with no inherited failures.
                pollFailCount = 0
                pollOkCount = 0
                RigConnected = True

                RaiseEvent StateChanged(True)
                StartPolling()

                ' Shutdown checked again after polling starts. If it ran in between, polling is
                ' stopped and control falls through to stop the host and return False.
                If Interlocked.CompareExchange(shutdownRequested, 0, 0) = 0 Then Return True
                StopPolling()

            ElseIf resp.ToUpperInvariant().Contains("TIMEOUT") Then
                Logger.WriteDebug("HamlibManager - Connect(): timeout during connect", LogLevel.Warn)
            Else
                Logger.WriteDebug($"HamlibManager - Connect(): failed, response='{resp}'", LogLevel.Warn)
            End If

        Catch ex As Exception
            Logger.WriteDebug("HamlibManager - Connect() error: " & ex.Message, LogLevel.Warn)
        End Try

        ' Every path that does not return True, other than failed endpoint validation, ends here
        ' and stops the host.
        Try
            _proc.StopHost()
        Catch
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Disconnects from the radio and kills the runner.
    ''' </summary>
    Public Sub Disconnect()

        Logger.WriteDebug("HamlibManager - Disconnect()", LogLevel.DebugLevel)

        Try
            ' Each step swallows its own exception, so the host is still stopped, polling still
            ' ends and StateChanged(False) is still raised when the command fails.
            _proc.SendCommand("disconnect", 2000)
        Catch : End Try

        Try
            _proc.StopHost()
        Catch : End Try

        StopPolling()

        RaiseEvent StateChanged(False)
    End Sub

    Public Function GetFrequency(Optional vfo As Integer = 0) As Double
        Try
            ' Expects a reply such as "FREQ0=14225000", which yields 14225000. Any other or
            ' unparsable reply returns 0, and the poll loop counts 0 as a failed reading.
            Dim resp = _proc.SendCommand($"freq {vfo}", 3000)
            If String.IsNullOrWhiteSpace(resp) Then Return 0
            If resp.StartsWith($"FREQ{vfo}=") Then
                Dim v As Double
                If Double.TryParse(resp.Substring($"FREQ{vfo}=".Length).Trim(), v) Then
                    Return v
                End If
            End If
            ' NO_RIG and ERROR replies are only logged here. The caller still gets 0.
            If resp.Contains("NO_RIG") Then
                Logger.WriteDebug($"HamlibManager - GetFrequency(vfo={vfo}): no rig connected", LogLevel.DebugLevel)
            End If
            If resp.Contains("ERROR") Then
                Logger.WriteDebug($"HamlibManager - GetFrequency(vfo={vfo}) returned error: {resp}", LogLevel.Warn)
            End If
        Catch ex As Exception
            Logger.WriteDebug($"HamlibManager - GetFrequency(vfo={vfo}) exception: {ex.Message}", LogLevel.Warn)
        End Try
        Return 0
    End Function

    Public Function GetMode(Optional vfo As Integer = 0) As String
        Try
            Dim resp = _proc.SendCommand($"mode {vfo}", 3000)
            ' An empty string means no reading. The poll loop then keeps the last mode group.
            If String.IsNullOrWhiteSpace(resp) Then Return ""
            ' A reply such as "MODE0=USB" returns "USB". Any other reply falls through to return
            ' an empty string.
            If resp.StartsWith($"MODE{vfo}=") Then
                Return resp.Substring($"MODE{vfo}=".Length).Trim()
            End If
            If resp.Contains("NO_RIG") Then
                Logger.WriteDebug($"HamlibManager - GetMode(vfo={vfo}): no rig connected", LogLevel.DebugLevel)
            End If
            If resp.Contains("ERROR") Then
                Logger.WriteDebug($"HamlibManager - GetMode(vfo={vfo}) returned error: {resp}", LogLevel.Warn)
            End If
        Catch ex As Exception
            Logger.WriteDebug($"HamlibManager - GetMode(vfo={vfo}) exception: {ex.Message}", LogLevel.Warn)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sets the operating frequency on the specified VFO.
    ''' </summary>
    ''' <param name="vfo">Target VFO (0 = main/active, 1 = sub)</param>
    ''' <param name="freqHz">Frequency in Hz (e.g. 14225000.0)</param>
    ''' <returns>True if the command succeeded</returns>
    Public Function SetFrequency(vfo As Integer, freqHz As Double) As Boolean
        Try
            Dim resp = _proc.SendCommand($"freqset {vfo} {freqHz}", 3000)
            If resp Is Nothing Then
                Logger.WriteDebug($"HamlibManager - SetFrequency(vfo={vfo}, freq={freqHz}) result is Nothing", LogLevel.Trace)
                Return False
            End If
            ' Success needs the reply to begin with the echo for the same VFO, case-insensitively,
            ' for example "FREQSET1=OK" when vfo is 1.
            If resp.StartsWith($"FREQSET{vfo}=OK", StringComparison.OrdinalIgnoreCase) Then
                Logger.WriteDebug($"HamlibManager - SetFrequency(vfo={vfo}, freq={freqHz}) OK", LogLevel.Trace)
                Return True
            End If
            Logger.WriteDebug($"HamlibManager - SetFrequency(vfo={vfo}) failed: {resp}", LogLevel.Warn)
            Return False
        Catch ex As Exception
            Logger.WriteDebug($"HamlibManager - SetFrequency(vfo={vfo}) error: {ex.Message}", LogLevel.Warn)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the operating mode on the specified VFO.
    ''' </summary>
    ''' <param name="vfo">Target VFO (0 = main/active, 1 = sub)</param>
    ''' <param name="modeCode">Hamlib mode string, e.g. "USB", "LSB", "CW", "FM", "AM"</param>
    ''' <returns>True if the command succeeded</returns>
    Public Function SetMode(vfo As Integer, modeCode As String) As Boolean
        Try
            Dim fullCmd = $"modeset {vfo} {modeCode}"
            Dim resp = _proc.SendCommand(fullCmd, 3000)
            ' This test is looser than the one in SetFrequency: "OK" anywhere in the reply counts
            ' as success. A null reply makes the nullable result Nothing, which takes the failure
            ' path.
            If resp?.ToUpperInvariant().Contains("OK") Then
                Logger.WriteDebug($"HamlibManager - SetMode(vfo={vfo}, mode={modeCode}) OK", LogLevel.Trace)
                Return True
            End If
            Logger.WriteDebug($"HamlibManager - SetMode(vfo={vfo}) failed: {resp}", LogLevel.Warn)
            Return False
        Catch ex As Exception
            Logger.WriteDebug($"HamlibManager - SetMode(vfo={vfo}) exception: {ex.Message}", LogLevel.Warn)
            Return False
        End Try
    End Function

    Private Sub StartPolling()
        ' Bumping the generation first makes any tick from the previous timer exit at its next
        ' generation check.
        Interlocked.Increment(pollGeneration)

        ' kill any existing timer
        pollTimer?.Dispose()
        pollFailCount = 0
        pollOkCount = 0

        Logger.WriteDebug("HamlibManager - StartPolling()", LogLevel.Info)

        ' Capture the generation at StartPolling time - this lambda
        ' (or any lambda scheduled in a previous generation) will detect it is stale and
        ' exit immediately, even if a poll is already in flight when we increment the counter.
        Dim gen = pollGeneration

        ' The timer first fires after 200 ms and then every 500 ms on a thread-pool thread,
        ' whether or not the previous tick has finished.
        pollTimer = New Threading.Timer(Sub()
                                            ' If a previous tick is still waiting on the host
                                            ' (each command can take up to 3 s), this tick is
                                            ' skipped rather than queued.
                                            If Interlocked.CompareExchange(pollBusy, 1, 0) <> 0 Then Exit Sub
                                            Try
                                                If gen <> pollGeneration Then Exit Sub

                                                Dim f1 As Double = GetFrequency(0)
                                                Dim mode As String = GetMode(0)
                                                Dim f2 As Double = 0

                                                If pollSecondaryVfo Then
                                                    f2 = GetFrequency(1)
                                                End If

                                                ' Checked again after the slow host round-trips, so
                                                ' readings taken under a superseded generation are
                                                ' never published.
                                                If gen <> pollGeneration Then Exit Sub

                                                ' The mode group is updated whenever a mode was
                                                ' read, even if the frequency reading failed. An
                                                ' empty mode keeps the previous group.
                                                If Not String.IsNullOrWhiteSpace(mode) Then
                                                    RadioState.CurrentModeGroup = FrequencyManager.GetModeGroup(mode)
                                                End If

                                                If f1 > 0 Then

                                                    pollOkCount += 1
                                                    ' The fail count is cleared only after two
                                                    ' consecutive good readings. For example, fail, ok,
                                                    ' fail leaves the count at 2, so one more failure
                                                    ' triggers a reconnect.
                                                    If pollOkCount >= 2 Then
                                                        pollFailCount = 0
                                                        If Not RigConnected Then
                                                            RigConnected = True
                                                            Logger.WriteDebug("HamlibManager - StartPolling() rig connection restored.", LogLevel.Info)
                                                        End If
                                                    End If

                                                    ' fire when first time or freq changes
                                                    If f1 > 0 AndAlso Math.Abs(f1 - lastFreqA) > 1 Then
                                                        ' Changes of 1 Hz or less are ignored, which filters
                                                        ' jitter from repeated readings.
                                                        lastFreqA = f1
                                                        RaiseEvent FrequencyChanged(f1, 0)
                                                    End If

                                                    If f2 > 0 AndAlso Math.Abs(f2 - lastFreqB) > 1 Then
                                                        lastFreqB = f2
                                                        RaiseEvent FrequencyChanged(f2, 1)
                                                    End If

                                                    ' The band lookup receives kHz, so 14225000 Hz is
                                                    ' passed as 14225.
                                                    RadioState.CurrentBand = helper.getBand(f1 / 1000)

                                                Else
                                                    If gen <> pollGeneration Then Exit Sub
                                                    pollOkCount = 0
                                                    pollFailCount += 1

                                                    ' TryReconnect stops polling, which bumps the
                                                    ' generation and disposes this very timer, so later
                                                    ' ticks from it exit.
                                                    If pollFailCount >= 3 Then
                                                        If RigConnected Then
                                                            RigConnected = False
                                                            Logger.WriteDebug("HamlibManager - StartPolling() no response, attempting reconnect...", LogLevel.Warn)
                                                        End If
                                                        ' Kick off the reconnect and reset the counter so it
                                                        ' does not spin up another reconnect before the new timer fires.
                                                        TryReconnect()
                                                        ' Reset so that a tick already past the busy guard
                                                        ' cannot immediately trigger a second reconnect.
                                                        pollFailCount = 0
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' An exception counts as a failed reading, with the
                                                ' same three-strike threshold as a zero frequency.
                                                If gen <> pollGeneration Then Exit Sub
                                                pollOkCount = 0
                                                pollFailCount += 1
                                                Logger.WriteDebug("HamlibManager - StartPolling() polling error: " & ex.Message, LogLevel.Warn)
                                                If pollFailCount >= 3 Then
                                                    TryReconnect()
                                                    pollFailCount = 0
                                                End If
                                            Finally
                                                ' Released in Finally so that early Exit Sub paths
                                                ' also free the busy flag.
                                                Interlocked.Exchange(pollBusy, 0)
                                            End Try
                                        End Sub,
                          Nothing, 200, 500)
    End Sub

    ''' <summary>
    ''' A one-shot timer that is re-armed by Change after each failed attempt, rather than running
    ''' with a fixed period.
    ''' </summary>
    Private reconnectTimer As Threading.Timer
    ''' <summary>
    ''' A 0/1 flag that stops a second reconnect from being scheduled while an attempt is in
    ''' progress. It is cleared after each attempt.
    ''' </summary>
    Private reconnectActive As Integer = 0

    ' Once set to 1 no new reconnect loops may start and any running loop will exit.
    Private shutdownRequested As Integer = 0

    ''' <summary>
    ''' Permanently stops all background activity.
    ''' </summary>
    Public Sub Shutdown()
        Logger.WriteDebug("HamlibManager - Shutdown()", LogLevel.Info)
        ' Set before anything else so that a reconnect callback already running sees it at its
        ' next check.
        Interlocked.Exchange(shutdownRequested, 1)
        ' Cancel any pending reconnect timer immediately so nothing fires after shutdown.
        Try
            reconnectTimer?.Dispose()
            reconnectTimer = Nothing
        Catch
        End Try
        ' Stop polling so no more frequency/mode requests are sent to the host process.
        Try
            ' Polling is stopped before "disconnect" is sent, so no poll command interleaves with
            ' the shutdown sequence.
            StopPolling()
            _proc.SendCommand("disconnect", 2000)

        Catch
        End Try
        ' Kill the host process.
        Try
            _proc.StopHost()
        Catch
        End Try
        ' Raised unconditionally, even if the host was never connected.
        RaiseEvent StateChanged(False)
    End Sub

    Public Sub TryReconnect()
        ' Never start a new reconnect cycle after shutdown
        If Interlocked.CompareExchange(shutdownRequested, 0, 0) <> 0 Then Exit Sub
        ' CompareExchange both tests and claims the flag in one atomic step, so concurrent callers
        ' cannot both proceed.
        If Interlocked.CompareExchange(reconnectActive, 1, 0) <> 0 Then Exit Sub
        Logger.WriteDebug("HamlibManager - TryReconnect() scheduling reconnect attempt...", LogLevel.Info)
        ' Stop polling while we reconnect so it does not flood the log
        StopPolling()
        reconnectTimer?.Dispose()
        ' A due time of 0 with an infinite period fires one attempt immediately. Retries come only
        ' from the Change calls below.
        reconnectTimer = New Threading.Timer(Sub()
                                                 Try
                                                     ' Abort immediately if shutdown was requested - do NOT
                                                     ' reschedule the timer or call Connect() again.
                                                     If Interlocked.CompareExchange(shutdownRequested, 0, 0) <> 0 Then
                                                         reconnectTimer?.Dispose()
                                                         reconnectTimer = Nothing
                                                         Exit Sub
                                                     End If

                                                     Logger.WriteDebug("HamlibManager - TryReconnect() reconnect cycle started", LogLevel.Info)
                                                     ' Disconnect also raises StateChanged(False) and
                                                     ' stops polling before the new Connect.
                                                     Disconnect()         ' kills stale process
                                                     Thread.Sleep(1000)   ' give the exe a moment to reinit

                                                     ' Check again after the sleep because Shutdown() may have fired
                                                     ' while we were waiting 1 000 ms.
                                                     Dim connected As Boolean = False
                                                     Try
                                                         If Interlocked.CompareExchange(shutdownRequested, 0, 0) <> 0 Then Exit Sub
                                                         ' The connection settings come from shared members
                                                         ' of Form1, and Connect uses its default 8000 ms
                                                         ' timeout. On success, Connect itself restarts
                                                         ' polling.
                                                         connected = Connect(Form1.HamlibRadio, Form1.HamlibPort, CInt(Form1.HamlibBaud))
                                                     Catch ex As Exception
                                                         Logger.WriteDebug("HamlibManager - TryReconnect() reconnect Connect() threw: " & ex.Message, LogLevel.Warn)
                                                     End Try

                                                     If connected Then
                                                         Logger.WriteDebug("HamlibManager - TryReconnect() reconnect successful", LogLevel.Info)
                                                         If Form1.Current IsNot Nothing AndAlso Form1.Current.IsHandleCreated AndAlso Not Form1.Current.IsDisposed Then
                                                             ' Invoke runs the status update on the UI thread and
                                                             ' blocks this timer thread until it finishes.
                                                             Form1.Current.Invoke(Sub() Form1.Current.writeConnStatus("running", "Reconnected to Hamlib", "Hamlib"))
                                                         Else
                                                             Logger.WriteDebug("HamlibManager - TryReconnect() UI update skipped (Form1.Current not ready)", LogLevel.DebugLevel)
                                                         End If
                                                         ' Not re-armed after success, so the reconnect loop
                                                         ' ends here.
                                                         reconnectTimer?.Dispose()
                                                     Else
                                                         Logger.WriteDebug("HamlibManager - TryReconnect() reconnect failed, retrying in 3s", LogLevel.Warn)
                                                         ' Re-armed for one more attempt in 3 s. The flag is
                                                         ' cleared in Finally, so that attempt can run.
                                                         reconnectTimer.Change(3000, Timeout.Infinite)
                                                     End If
                                                 Catch ex As Exception
                                                     Logger.WriteDebug("HamlibManager - TryReconnect() reconnect exception: " & ex.Message, LogLevel.Warn)
                                                     reconnectTimer?.Change(3000, Timeout.Infinite)
                                                 Finally
                                                     ' Cleared after every attempt, whether it succeeded,
                                                     ' failed or exited early.
                                                     Interlocked.Exchange(reconnectActive, 0)
                                                 End Try
                                             End Sub,
                                             Nothing, 0, Timeout.Infinite)
    End Sub

    Private Sub StopPolling()
        ' Dispose does not wait for a tick that is already running, so the generation bump is what
        ' makes that tick stop before it publishes anything.
        Interlocked.Increment(pollGeneration)
        pollTimer?.Dispose()
        pollTimer = Nothing
    End Sub

    Public Function SendCommand(cmd As String, Optional timeoutMs As Integer = 5000) As String
        ' Passes the command straight through to the host with no parsing of the reply. The
        ' default timeout is 5 s.
        Return _proc.SendCommand(cmd, timeoutMs)
    End Function

End Class
