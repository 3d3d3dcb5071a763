' Wraps one ClientWebSocket connection to a text-message endpoint and adds connect, disconnect,
' send, a background receive loop and an optional background auto-reconnect loop. ConnectAsync and
' DisconnectAsync take turns on one semaphore and swap the shared ws, sessionCts and listenerTask
' fields, while sends take turns on a second semaphore. Each successful connect starts
' ListenerLoopAsync for that socket. The loop reassembles fragmented frames, raises
' MessageReceived for text, and raises ConnectionEnded only while its socket is still the current
' one. The auto-reconnect loop polls IsConnected and ConnectInProgress and calls ConnectAsync on a
' fixed interval until its token is canceled.
Imports System.Threading
Imports System.Net.WebSockets

Friend Class TciClient
    Implements IDisposable

    ''' <summary>
    ''' Used twice in ConnectAsync: as the CancelAfter limit on the handshake token, and plus one
    ''' second as the watchdog delay in Task.WhenAny.
    ''' </summary>
    Private Const ConnectTimeoutSeconds As Integer = 2

    Public Event LogMessage(message As String)
    Public Event MessageReceived(message As String)
    Public Event ConnectionEnded(reason As String, detail As String, expectedFailure As Boolean)
    Public Event Connected(reason As String, endpoint As String)
    Public Event AutoReconnectAttempt(reason As String, endpoint As String)

    ''' <summary>
    ''' Held for the whole of ConnectAsync and DisconnectAsync, so only one caller at a time
    ''' replaces or tears down the ws, sessionCts and listenerTask fields.
    ''' </summary>
    Private ReadOnly connectionGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Allows only one SendAsync on the socket at a time, because ClientWebSocket permits only one
    ''' outstanding send; it is separate from connectionGate, so sends never wait behind a slow
    ''' connect.
    ''' </summary>
    Private ReadOnly sendGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Lets LogMessage handlers run one at a time, since callers, the listener and the
    ''' auto-reconnect loop all log from different threads.
    ''' </summary>
    Private ReadOnly logSync As New Object()
    ''' <summary>
    ''' Guards the auto-reconnect settings, flag, task and token source so they are read and
    ''' replaced as one unit.
    ''' </summary>
    Private ReadOnly autoReconnectSync As New Object()

    Private ws As ClientWebSocket
    Private sessionCts As CancellationTokenSource
    Private listenerTask As Task
    Private autoReconnectCts As CancellationTokenSource
    Private autoReconnectTask As Task
    Private disposedValue As Boolean
    Private listenerRunningValue As Boolean
    ''' <summary>
    ''' Kept as an Integer so Interlocked.Exchange can set it; it is 1 while ConnectAsync is past
    ''' its already-connected check and 0 otherwise.
    ''' </summary>
    Private connectInProgressValue As Integer
    Private autoReconnectEnabledValue As Boolean
    Private autoReconnectIpValue As String = String.Empty
    Private autoReconnectPortValue As Integer
    ''' <summary>
    ''' Placeholder until StartAutoReconnectAsync stores the clamped interval, which is at least 1.
    ''' </summary>
    Private autoReconnectIntervalSecondsValue As Integer = 2
    Private lastConnectEndpointValue As String = String.Empty
    Private lastConnectFailureValue As String = String.Empty

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Copies the field so the null check and the State read use the same instance even if
            ' another thread swaps ws.
            Dim socket = ws
            Return socket IsNot Nothing AndAlso socket.State = WebSocketState.Open
        End Get
    End Property

    Public ReadOnly Property ListenerRunning As Boolean
        Get
            Return Volatile.Read(listenerRunningValue)
        End Get
    End Property

    Public ReadOnly Property AutoReconnectEnabled As Boolean
        Get
            Return Volatile.Read(autoReconnectEnabledValue)
        End Get
    End Property

    Public ReadOnly Property ConnectInProgress As Boolean
        Get
            Return Volatile.Read(connectInProgressValue) = 1
        End Get
    End Property

    Public ReadOnly Property SocketState As WebSocketState
        Get
            Dim socket = ws
            ' -1 is not a defined WebSocketState; it marks both "no socket" and "State threw", and
            ' SocketStateText turns it into "None".
            If socket Is Nothing Then Return CType(-1, WebSocketState)
            Try
                Return socket.State
            Catch
                Return CType(-1, WebSocketState)
            End Try
        End Get
    End Property

    Public ReadOnly Property SocketStateText As String
        Get
            Dim state = SocketState
            If CInt(state) < 0 Then Return "None"
            Return state.ToString()
        End Get
    End Property

    Public ReadOnly Property LastConnectEndpoint As String
        Get
            Return lastConnectEndpointValue
        End Get
    End Property

    Public ReadOnly Property LastConnectFailure As String
        Get
            Return lastConnectFailureValue
        End Get
    End Property

    Private Function IsExpectedSocketFailure(ex As Exception) As Boolean
        Dim rootEx = GetInnermostException(ex)
        ' The first three checks look at the outer exception and the last two at the innermost
        ' one, so a wrapper whose deepest cause is a SocketException still counts as an expected
        ' network failure.
        Return TypeOf ex Is OperationCanceledException OrElse
               TypeOf ex Is ObjectDisposedException OrElse
               TypeOf ex Is WebSocketException OrElse
               TypeOf rootEx Is Net.Sockets.SocketException OrElse
               TypeOf rootEx Is Net.WebException
    End Function

    Private Function SummarizeException(ex As Exception) As String
        Dim rootEx = GetInnermostException(ex)
        ' For an exception with no inner one, root is the exception itself, so the text reads like
        ' "WebSocketException: m | root=WebSocketException: m".
        Return ex.GetType().Name & ": " & ex.Message & " | root=" & rootEx.GetType().Name & ": " & rootEx.Message
    End Function

    Private Function GetInnermostException(ex As Exception) As Exception
        Dim current = ex
        ' Follows InnerException to the end of the chain and returns Nothing only when ex itself
        ' is Nothing.
        While current IsNot Nothing AndAlso current.InnerException IsNot Nothing
            current = current.InnerException
        End While

        Return current
    End Function

    Private Sub RaiseLog(message As String)
        ' Handlers run synchronously inside the lock, so a slow LogMessage handler delays every
        ' thread that logs.
        SyncLock logSync
            RaiseEvent LogMessage(message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Swallows Dispose errors so that the cleanup paths calling it always continue to their next
    ''' step.
    ''' </summary>
    Private Sub SafeDispose(disposable As IDisposable)
        If disposable Is Nothing Then Exit Sub

        Try
            disposable.Dispose()
        Catch
        End Try
    End Sub

    Private Sub ThrowIfDisposed()
        If disposedValue Then
            Throw New ObjectDisposedException(NameOf(TciClient))
        End If
    End Sub

    ''' <summary>
    ''' Stops auto-reconnect before disconnecting so the loop cannot start a new connect after the
    ''' teardown, then blocks on both async calls and disposes the semaphores last; a second call
    ''' does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                StopAutoReconnectAsync().GetAwaiter().GetResult()
                DisconnectAsync("dispose").GetAwaiter().GetResult()
                connectionGate.Dispose()
                sendGate.Dispose()
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Trims the IP and clamps the interval to at least 1 second, for example 0 becomes 1. Returns
    ''' early when the same endpoint and interval are already running. Otherwise it stops the old
    ''' loop and starts a new one.
    ''' </summary>
    Public Async Function StartAutoReconnectAsync(ip As String, port As Integer, intervalSeconds As Integer) As Task
        ThrowIfDisposed()

        Dim requestedIp = If(ip, String.Empty).Trim()
        Dim requestedInterval = Math.Max(1, intervalSeconds)
        Dim oldTask As Task = Nothing
        Dim oldCts As CancellationTokenSource = Nothing

        SyncLock autoReconnectSync
            ' The IP comparison ignores case, and a loop whose task has completed is restarted
            ' even with identical settings.
            If autoReconnectEnabledValue AndAlso
               String.Equals(autoReconnectIpValue, requestedIp, StringComparison.OrdinalIgnoreCase) AndAlso
               autoReconnectPortValue = port AndAlso
               autoReconnectIntervalSecondsValue = requestedInterval AndAlso
               autoReconnectTask IsNot Nothing AndAlso
               Not autoReconnectTask.IsCompleted Then
                Exit Function
            End If

            oldTask = autoReconnectTask
            oldCts = autoReconnectCts
            ' Clears the flag while the old loop is torn down, so AutoReconnectEnabled reads False
            ' in between.
            autoReconnectEnabledValue = False
            autoReconnectTask = Nothing
            autoReconnectCts = Nothing
        End SyncLock

        ' Cancel and await happen outside SyncLock, because VB forbids Await inside SyncLock and
        ' holding the lock would block Stop.
        If oldCts IsNot Nothing Then
            Try
                oldCts.Cancel()
            Catch
            End Try
        End If

        If oldTask IsNot Nothing Then
            Try
                ' Waiting for the old loop before starting the new one keeps this call from
                ' leaving two of its loops polling at once; the loop catches its own errors, so
                ' anything thrown here is ignored.
                Await oldTask.ConfigureAwait(False)
            Catch
            End Try
        End If

        SafeDispose(oldCts)

        Dim newCts As New CancellationTokenSource()
        SyncLock autoReconnectSync
            autoReconnectIpValue = requestedIp
            autoReconnectPortValue = port
            autoReconnectIntervalSecondsValue = requestedInterval
            autoReconnectEnabledValue = True
            autoReconnectCts = newCts
        End SyncLock

        ' Task.Run with an async lambda returns the unwrapped loop task, which completes when the
        ' loop exits.
        Dim newTask = Task.Run(Function() AutoReconnectLoopAsync(requestedIp, port, requestedInterval, newCts.Token))
        SyncLock autoReconnectSync
            ' A concurrent Stop or Start may have taken newCts between the two locks; that caller
            ' canceled it, so the new loop exits through its token and its task is not recorded.
            If ReferenceEquals(autoReconnectCts, newCts) Then
                autoReconnectTask = newTask
            End If
        End SyncLock

        RaiseLog($"StartAutoReconnect endpoint={requestedIp}:{port} intervalSeconds={requestedInterval}")
    End Function

    ''' <summary>
    ''' Safe to call when nothing is running. It clears the flag and fields under the lock, then
    ''' cancels, awaits and disposes outside it, and always logs completion.
    ''' </summary>
    Public Async Function StopAutoReconnectAsync() As Task
        Dim oldTask As Task = Nothing
        Dim oldCts As CancellationTokenSource = Nothing

        SyncLock autoReconnectSync
            autoReconnectEnabledValue = False
            oldTask = autoReconnectTask
            oldCts = autoReconnectCts
            autoReconnectTask = Nothing
            autoReconnectCts = Nothing
        End SyncLock

        If oldCts IsNot Nothing Then
            Try
                oldCts.Cancel()
            Catch
            End Try
        End If

        If oldTask IsNot Nothing Then
            Try
                Await oldTask.ConfigureAwait(False)
            Catch
            End Try
        End If

        SafeDispose(oldCts)
        RaiseLog("StopAutoReconnect completed")
    End Function

    ''' <summary>
    ''' Returns True without reconnecting when the socket is already Open. Otherwise it tears down
    ''' any old session and connects a fresh socket within the timeout. It returns False with
    ''' LastConnectFailure set on any failure; only ObjectDisposedException from ThrowIfDisposed
    ''' escapes.
    ''' </summary>
    Public Async Function ConnectAsync(ip As String, port As Integer, reason As String) As Task(Of Boolean)
        Await connectionGate.WaitAsync().ConfigureAwait(False)
        Try
            ThrowIfDisposed()
            If IsConnected Then
                Dim skippedEndpoint = $"ws://{ip.Trim()}:{port}"
                lastConnectEndpointValue = skippedEndpoint
                lastConnectFailureValue = String.Empty
                RaiseLog($"ConnectAsync SKIPPED already connected endpoint={skippedEndpoint} reason={reason} wsState={SocketStateText}")
                Return True
            End If

            ' Set only after the already-connected check, so the auto-reconnect loop skips its
            ' attempt while a real connect is under way.
            Interlocked.Exchange(connectInProgressValue, 1)

            Dim endpoint = $"ws://{ip.Trim()}:{port}"
            lastConnectEndpointValue = endpoint
            lastConnectFailureValue = String.Empty
            RaiseLog($"ConnectAsync ENTER endpoint={endpoint} reason={reason}")
            ' Calls the internal method directly, because this method already holds connectionGate
            ' and SemaphoreSlim is not reentrant; going through DisconnectAsync here would
            ' deadlock.
            Await DisconnectInternalAsync("pre-connect cleanup").ConfigureAwait(False)

            Dim localWs As New ClientWebSocket()
            Dim localSessionCts As New CancellationTokenSource()

            ' Published before the handshake, so SocketState reports Connecting during the
            ' attempt.
            Me.ws = localWs
            Me.sessionCts = localSessionCts

            Dim targetUri As New Uri(endpoint)
            RaiseLog($"ConnectAsync awaiting ClientWebSocket.ConnectAsync endpoint={endpoint}")

            Try
                ' Two limits apply: connectCts cancels the handshake at 2 s, and the 3 s delay
                ' catches a ConnectAsync that does not honor cancellation.
                Using connectCts = CancellationTokenSource.CreateLinkedTokenSource(localSessionCts.Token)
                    connectCts.CancelAfter(TimeSpan.FromSeconds(ConnectTimeoutSeconds))
                    Dim connectTask = localWs.ConnectAsync(targetUri, connectCts.Token)
                    Dim completedTask = Await Task.WhenAny(connectTask, Task.Delay(TimeSpan.FromSeconds(ConnectTimeoutSeconds + 1), localSessionCts.Token)).ConfigureAwait(False)
                    ' When a handshake hangs, connectCts fires at 2 s and connectTask usually
                    ' fails first, so Await connectTask rethrows its error; only a task still
                    ' pending at 3 s produces the TimeoutException.
                    If completedTask IsNot connectTask Then
                        connectCts.Cancel()
                        Throw New TimeoutException($"ConnectAsync timed out after {ConnectTimeoutSeconds}s")
                    End If

                    Await connectTask.ConfigureAwait(False)
                End Using
            Catch ex As Exception
                lastConnectFailureValue = SummarizeException(ex)
                RaiseLog($"ConnectAsync FAILED endpoint={endpoint} ex={lastConnectFailureValue}")
                ' Clears the fields only if they still point at this attempt's objects, so nothing
                ' else is cleared by mistake.
                SafeDispose(localWs)
                SafeDispose(localSessionCts)
                If ReferenceEquals(Me.ws, localWs) Then Me.ws = Nothing
                If ReferenceEquals(Me.sessionCts, localSessionCts) Then Me.sessionCts = Nothing
                Return False
            End Try

            RaiseLog($"ConnectAsync SUCCESS endpoint={endpoint} wsState={localWs.State}")
            lastConnectFailureValue = String.Empty
            ' The listener receives this socket and token as arguments, not the fields, so a later
            ' connect cannot redirect it; the task is stored so DisconnectInternalAsync can wait
            ' for it.
            listenerTask = Task.Run(Function() ListenerLoopAsync(localWs, localSessionCts.Token))
            ' Raised while connectionGate is still held, so a handler that blocks waiting on
            ' ConnectAsync or DisconnectAsync would deadlock.
            RaiseEvent Connected(reason, endpoint)
            Return True
        Finally
            ' Runs on every path, including the early True return and the disposed check, so the
            ' flag and the gate are never left set.
            Interlocked.Exchange(connectInProgressValue, 0)
            connectionGate.Release()
        End Try
    End Function

    Public Async Function DisconnectAsync(reason As String) As Task
        Await connectionGate.WaitAsync().ConfigureAwait(False)
        Try
            Await DisconnectInternalAsync(reason).ConfigureAwait(False)
        Finally
            connectionGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Sends the whole string as one final UTF-8 text frame. Returns False without sending when no
    ''' socket is Open, and False when the send fails or times out. A socket disposed by a
    ''' concurrent disconnect surfaces here as a caught exception.
    ''' </summary>
    Public Async Function SendAsync(txt As String, timeoutSeconds As Integer) As Task(Of Boolean)
        Await sendGate.WaitAsync().ConfigureAwait(False)
        Try
            ThrowIfDisposed()
            Dim socket = ws
            If socket Is Nothing OrElse socket.State <> WebSocketState.Open Then
                RaiseLog($"SendAsync SKIPPED wsState={SocketStateText} txt={txt}")
                Return False
            End If

            Dim payload = Text.Encoding.UTF8.GetBytes(txt)
            Using sendCts As New CancellationTokenSource(TimeSpan.FromSeconds(timeoutSeconds))
                Try
                    Await socket.SendAsync(New ArraySegment(Of Byte)(payload), WebSocketMessageType.Text, True, sendCts.Token).ConfigureAwait(False)
                Catch ex As Exception
                    RaiseLog($"SendAsync FAILED wsState={SocketStateText} txt={txt} ex={SummarizeException(ex)}")
                    Return False
                End Try
            End Using

            Return True
        Finally
            sendGate.Release()
        End Try
    End Function

    ''' <summary>
    ''' Runs until its token is canceled or its socket leaves Open, building each message in a fresh
    ''' MemoryStream from reads into one reused 4 KB buffer.
    ''' </summary>
    Private Async Function ListenerLoopAsync(localWs As ClientWebSocket, token As CancellationToken) As Task
        Dim closeReason = "listener stopped"
        Dim closeDetail = String.Empty
        Dim closeExpectedFailure = False

        Volatile.Write(listenerRunningValue, True)
        RaiseLog("ListenerLoop ENTER")
        Try
            Dim buffer(4095) As Byte

            ' Also exits without error once the socket state changes, for example after a close
            ' frame moves it out of Open.
            While Not token.IsCancellationRequested AndAlso localWs.State = WebSocketState.Open
                Dim msg As New IO.MemoryStream()
                Try
                    Dim result As WebSocketReceiveResult
                    Do
                        result = Await localWs.ReceiveAsync(New ArraySegment(Of Byte)(buffer), token).ConfigureAwait(False)
                        ' A close frame ends the inner read loop at once, and the check after the
                        ' loop then leaves the While.
                        If result.MessageType = WebSocketMessageType.Close Then
                            closeReason = "remote close"
                            closeDetail = $"closeStatus={result.CloseStatus} description={result.CloseStatusDescription}"
                            RaiseLog($"ListenerLoop CLOSE message {closeDetail}")
                            Exit Do
                        End If

                        ' A 10,000-byte text message, for example, may arrive as reads of 4096,
                        ' 4096 and 1808 bytes, all appended before decoding.
                        If result.Count > 0 Then
                            msg.Write(buffer, 0, result.Count)
                        End If
                    Loop Until result.EndOfMessage

                    If result.MessageType = WebSocketMessageType.Close Then
                        Exit While
                    ElseIf result.MessageType = WebSocketMessageType.Text AndAlso msg.Length > 0 Then
                        ' Decoding only after EndOfMessage keeps a multi-byte UTF-8 character
                        ' split across two reads intact.
                        Dim txt = Text.Encoding.UTF8.GetString(msg.ToArray())
                        RaiseLog($"ListenerLoop RX bytes={msg.Length} text={txt}")
                        RaiseEvent MessageReceived(txt)
                    ElseIf result.MessageType <> WebSocketMessageType.Text Then
                        RaiseLog($"ListenerLoop ignoring non-text message type={result.MessageType} bytes={msg.Length}")
                    Else
                        RaiseLog("ListenerLoop received empty text message")
                    End If
                Finally
                    If msg IsNot Nothing Then msg.Dispose()
                End Try
            End While

            ' The loop condition saw cancellation without a throw, so this is treated like a
            ' canceled receive.
            If token.IsCancellationRequested Then
                closeReason = "listener canceled"
                closeExpectedFailure = True
            End If
        Catch ex As OperationCanceledException
            closeReason = "listener canceled"
            closeDetail = SummarizeException(ex)
            closeExpectedFailure = True
            RaiseLog($"ListenerLoop canceled ex={closeDetail}")
        Catch ex As Exception
            closeReason = "listener failed"
            closeDetail = SummarizeException(ex)
            ' Failures other than cancellation are still marked expected when
            ' IsExpectedSocketFailure recognizes them as socket errors.
            closeExpectedFailure = IsExpectedSocketFailure(ex)
            RaiseLog($"ListenerLoop FAILED ex={closeDetail}")
        Finally
            ' The flag is cleared on every exit. DisconnectInternalAsync nulls ws before
            ' canceling, so deliberate disconnects and listeners for replaced sockets fail the
            ' ReferenceEquals check and raise no ConnectionEnded.
            Volatile.Write(listenerRunningValue, False)
            RaiseLog($"ListenerLoop EXIT reason={closeReason} detail={closeDetail}")
            If ReferenceEquals(ws, localWs) Then
                RaiseEvent ConnectionEnded(closeReason, closeDetail, closeExpectedFailure)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Tries at once, then sleeps intervalSeconds between checks, so a dropped connection is
    ''' noticed up to one interval late. The ConnectInProgress check avoids stacking behind a manual
    ''' connect, which connectionGate would serialize anyway.
    ''' </summary>
    Private Async Function AutoReconnectLoopAsync(ip As String, port As Integer, intervalSeconds As Integer, token As CancellationToken) As Task
        Dim endpoint = $"{ip}:{port}"
        RaiseLog($"AutoReconnectLoop ENTER endpoint={endpoint} intervalSeconds={intervalSeconds}")
        Try
            While Not token.IsCancellationRequested
                If Not IsConnected AndAlso Not ConnectInProgress Then
                    Try
                        RaiseEvent AutoReconnectAttempt("auto-reconnect", endpoint)
                        Dim connected = Await ConnectAsync(ip, port, "auto-reconnect").ConfigureAwait(False)
                        If Not connected Then
                            RaiseLog("AutoReconnect: connect attempt failed")
                        End If
                    Catch ex As Exception When Not token.IsCancellationRequested
                        RaiseLog($"AutoReconnect: connect attempt exception ex={SummarizeException(ex)}")
                    End Try
                End If

                ' Cancellation normally ends the loop here, as the delay throws
                ' OperationCanceledException into the canceled handler.
                Await Task.Delay(TimeSpan.FromSeconds(intervalSeconds), token).ConfigureAwait(False)
            End While
        Catch ex As OperationCanceledException
            RaiseLog($"AutoReconnectLoop canceled endpoint={endpoint}")
        Catch ex As Exception
            RaiseLog($"AutoReconnectLoop FAILED endpoint={endpoint} ex={SummarizeException(ex)}")
        Finally
            RaiseLog($"AutoReconnectLoop EXIT endpoint={endpoint}")
        End Try
    End Function

    ''' <summary>
    ''' The caller must hold connectionGate. It snapshots and clears the fields first, so
    ''' IsConnected turns False at once and the listener's ReferenceEquals check fails. It then
    ''' closes gracefully for up to 1 s, cancels, aborts, waits up to 1 s for the listener and
    ''' disposes.
    ''' </summary>
    Private Async Function DisconnectInternalAsync(reason As String) As Task
        Dim localSessionCts = sessionCts
        Dim localWs = ws
        Dim localListener = listenerTask

        ws = Nothing
        sessionCts = Nothing
        listenerTask = Nothing
        Volatile.Write(listenerRunningValue, False)

        ' With no session at all it returns silently, as on the first ConnectAsync.
        If localWs Is Nothing AndAlso localSessionCts Is Nothing AndAlso localListener Is Nothing Then
            Return
        End If

        RaiseLog($"DisconnectInternalAsync ENTER reason={reason}")
        Try
            If localWs IsNot Nothing Then
                Try
                    ' Keep the close handshake bounded so shutdown does not block UI/service exit.
                    If localWs.State = WebSocketState.Open OrElse localWs.State = WebSocketState.CloseReceived Then
                        Using closeCts As New CancellationTokenSource(TimeSpan.FromSeconds(1))
                            Await localWs.CloseAsync(WebSocketCloseStatus.NormalClosure, reason, closeCts.Token).ConfigureAwait(False)
                        End Using
                        RaiseLog($"DisconnectInternalAsync CloseAsync completed state={localWs.State}")
                    End If
                Catch ex As Exception
                    RaiseLog($"DisconnectInternalAsync CloseAsync ignored ex={SummarizeException(ex)}")
                End Try
            End If

            If localSessionCts IsNot Nothing Then
                Try
                    ' Canceling the session token ends a ReceiveAsync that the listener still has
                    ' pending.
                    localSessionCts.Cancel()
                Catch
                End Try
            End If

            If localWs IsNot Nothing Then
                Try
                    ' Abort forces the socket shut when the close handshake timed out, failed or
                    ' was skipped.
                    localWs.Abort()
                    RaiseLog("DisconnectInternalAsync Abort called")
                Catch ex As Exception
                    RaiseLog($"DisconnectInternalAsync Abort ignored ex={SummarizeException(ex)}")
                End Try
            End If

            If localListener IsNot Nothing Then
                Try
                    ' WhenAny does not throw when the listener faults, and the 1 s cap means a
                    ' stuck listener is left behind instead of blocking shutdown.
                    Await Task.WhenAny(localListener, Task.Delay(1000)).ConfigureAwait(False)
                    RaiseLog("DisconnectInternalAsync listener wait completed")
                Catch ex As Exception
                    RaiseLog($"DisconnectInternalAsync listener wait ignored ex={SummarizeException(ex)}")
                End Try
            End If
        Finally
            ' Disposal runs even when the close, abort or listener wait failed, so the socket and
            ' token never outlive this call.
            SafeDispose(localWs)
            SafeDispose(localSessionCts)
            RaiseLog($"DisconnectInternalAsync EXIT reason={reason}")
        End Try
    End Function
End Class
