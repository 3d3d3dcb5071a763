' Launches a HamlibHost child process with redirected stdin and stdout, and exchanges line-based
' commands with it, each reply framed by <BEGIN> and <END> marker lines. Start finds the
' executable beside the assembly, kills any leftover instance at that same path, releases the old
' handles, opens UTF-8 pipes and arms a watchdog timer. SendCommand holds procLock for the whole
' write and read, and runs each blocking pipe operation in a Task with a time limit. A write
' timeout, or a plain-command read timeout, kills the host; the watchdog then notices the exit and
' restarts the host while AutoRestart is True. StopHost stops the watchdog first, asks the host to
' exit, then kills it if needed and releases everything.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Class HamlibProcess
    ''' <summary>
    ''' Nothing before the first Start and after StopHost; IsRunning and ProcessId treat Nothing and
    ''' an exited process alike.
    ''' </summary>
    Private proc As Process
    Private reader As StreamReader
    Private writer As StreamWriter
    ''' <summary>
    ''' Created by StartMonitor; it first fires after 2000 ms and then every 5000 ms on a
    ''' thread-pool thread, so events raised from it do not arrive on the caller's thread.
    ''' </summary>
    Private monitor As Threading.Timer
    ''' <summary>
    ''' Raised with True and the PID after a successful start, and with False and -1 on a failed
    ''' start, an abort, an unexpected exit seen by the watchdog, and StopHost.
    ''' </summary>
    Public Event HostStateChanged(isRunning As Boolean, pid As Integer)

    ''' <summary>
    ''' Read by the watchdog on each tick; setting it False stops restarts but leaves the timer
    ''' running.
    ''' </summary>
    Public Property AutoRestart As Boolean = True


    ' tracks whether we’ve successfully connected
    Public Property IsConnected As Boolean = False


    ' Guards the reader/writer pipes. Concurrent reads would race for
    ' bytes on the shared StreamReader, so one host call could steal
    ' another's response.
    Private ReadOnly procLock As New Object()

    ' A connect reply read that outlived its timeout and may still consume host output.
    Private pendingRead As Task

    Public ReadOnly Property ProcessId As Integer
        Get
            ' -1 means no host, or one that has already exited.
            Return If(proc IsNot Nothing AndAlso Not proc.HasExited, proc.Id, -1)
        End Get
    End Property

    ' ------------------------------------------------------------
    '  Starts the HamlibHost.Exe process and sets up stdin/stdout.
    ' ------------------------------------------------------------
    Public Sub Start(Optional timeoutMs As Integer = 8000)
        Try
            Dim exePath = GetHamlibHostPath()
            ' A missing executable returns early without raising HostStateChanged or changing
            ' IsConnected, so the watchdog keeps retrying on each tick.
            If Not IO.File.Exists(exePath) Then
                Logger.WriteDebug($"HamlibProcess - Start() HamlibHost not found at: {exePath}", LogLevel.Error)
                Return
            End If

            ' ------------------------------------------------------------
            ' Terminate any stale HamlibHost instances from a previous run
            ' ------------------------------------------------------------
            Dim existingProcess = Process.GetProcessesByName(
    IO.Path.GetFileNameWithoutExtension(exePath)
).FirstOrDefault(Function(p)
                     Try
                         ' Reading MainModule can throw, for example on access denial, and such a
                         ' process counts as no match, so only an instance whose module path
                         ' equals exePath case-insensitively is chosen.
                         Return String.Equals(p.MainModule.FileName,
                                      exePath,
                                      StringComparison.OrdinalIgnoreCase)
                     Catch
                         Return False
                     End Try
                 End Function)

            ' Only the first match is killed. If Start runs while this object's own host is still
            ' alive, that host is the match and is killed here, before ReleaseHost disposes its
            ' handles.
            If existingProcess IsNot Nothing AndAlso Not existingProcess.HasExited Then
                Logger.WriteDebug(
                    $"HamlibProcess - Start() stale HamlibHost found (PID={existingProcess.Id}, Path={exePath}), terminating before restart",
                    LogLevel.Warn)

                Try
                    existingProcess.Kill()
                    existingProcess.WaitForExit(2000)
                Catch ex As Exception
                    Logger.WriteDebug(
                        $"HamlibProcess - Start() could not terminate stale HamlibHost: {ex.Message}",
                        LogLevel.Warn)
                End Try
            End If


            Logger.WriteDebug($"HamlibProcess - Start() Starting HamlibHost: {exePath}", LogLevel.DebugLevel)

            ' Disposes the previous reader, writer and process before the fields are replaced;
            ' until then the fields still point at the disposed objects.
            ReleaseHost()
            proc = New Process()
            proc.StartInfo.FileName = exePath
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.RedirectStandardInput = True
            proc.StartInfo.RedirectStandardOutput = True
            proc.StartInfo.CreateNoWindow = True
            proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            proc.Start()

            ' The pipes are wrapped from their base streams so both directions use UTF-8.
            ' AutoFlush pushes every WriteLine to the host at once.
            reader = New StreamReader(proc.StandardOutput.BaseStream, Encoding.UTF8)
            writer = New StreamWriter(proc.StandardInput.BaseStream, Encoding.UTF8) With {.AutoFlush = True}
            Logger.WriteDebug($"HamlibProcess - Start() HamlibHost started (PID={proc.Id})", LogLevel.Info)
            ' Marks the host connected as soon as the pipes exist, without waiting for any reply
            ' from it.
            IsConnected = True
            RaiseEvent HostStateChanged(True, proc.Id)

            ' Runs on every start, including a restart made by the watchdog itself, which swaps in
            ' a fresh timer.
            StartMonitor()
        Catch ex As Exception
            Logger.WriteDebug($"HamlibProcess - Start() error: {ex.Message}", LogLevel.Error)
            IsConnected = False
            RaiseEvent HostStateChanged(False, -1)
        End Try
    End Sub

    ' ------------------------------------------------------------
    '  Sends a text command and waits for a full multi-line reply.
    ' ------------------------------------------------------------
    Public Function SendCommand(cmd As String, Optional timeoutMs As Integer = 5000) As String
        ' Serialize all pipe I/O. The entire timed write/read sequence
        ' must run atomically with respect to other callers, otherwise
        ' two concurrent reads could steal each other’s response bytes.
        SyncLock procLock
            Try
                ' Callers must tell results apart by string: "NOT_RUNNING", "" for a blank
                ' command, "NOT_READY", "TIMEOUT", or "ERROR:" plus a message.
                If Not IsRunning() Then
                    Return "NOT_RUNNING" ' host is not running, cannot send commands
                End If

                If String.IsNullOrWhiteSpace(cmd) Then
                    Return "" ' empty command, return empty response
                End If

                ' Start does not take procLock, so this catches a started process whose pipes are
                ' not assigned yet.
                If writer Is Nothing OrElse reader Is Nothing Then
                    Logger.WriteDebug($"HamlibProcess - SendCommand({cmd}): host pipe not initialized", LogLevel.Warn)
                    Return "NOT_READY" ' host pipe not initialized
                End If

                ' With the default 5000 ms, "connect x" gets 2500, "mode USB" gets 1500 and any
                ' other command gets 500 per pipe operation.
                Dim ioSliceTimeout = GetIoSliceTimeout(cmd, timeoutMs)

                ' A connect read that outlived its wait may still be reading from the shared
                ' reader. This call waits for it so two ReadLine calls never run together. If it
                ' is still pending, the host is killed, which closes the pipe. After a restart the
                ' finished task completes the wait at once.
                If pendingRead IsNot Nothing Then
                    If Task.WaitAny({pendingRead}, Math.Max(100, timeoutMs)) < 0 Then
                        AbortHungHost("pending read timeout")
                        Return "TIMEOUT" ' timeout
                    End If
                    pendingRead = Nothing
                End If

                ' The write gets the command's slice; TryWriteLine raises it to at least 100 ms
                ' and kills the host on failure.
                If Not TryWriteLine(cmd, Math.Min(timeoutMs, ioSliceTimeout), cmd) Then
                    Return "TIMEOUT" ' timeout
                End If

                Dim sb As New StringBuilder()
                Dim inBlock As Boolean = False

                ' Connect replies are read as one block in one task with the full timeoutMs, not
                ' per-line slices. A timeout here leaves the host running and parks the task in
                ' pendingRead.
                If cmd.StartsWith("connect ", StringComparison.OrdinalIgnoreCase) Then
                    Dim response = ReadResponseBlock(cmd, timeoutMs)
                    If response Is Nothing Then
                        Logger.WriteDebug($"HamlibProcess - SendCommand({cmd}): timeout after {timeoutMs} ms", LogLevel.Warn)
                        Return "TIMEOUT" ' timeout
                    End If

                    Return response
                End If

                Dim sw = Stopwatch.StartNew()

                While sw.ElapsedMilliseconds < timeoutMs
                    ' Example: with timeoutMs 5000 and 4980 ms elapsed, remaining is max(50, 20) =
                    ' 50, the read limit is min(50, 500) = 50, and TryReadLine raises it to 100.
                    Dim remaining = CInt(Math.Max(50, timeoutMs - sw.ElapsedMilliseconds))

                    Dim line As String = Nothing
                    ' Each single line must arrive within its slice even if total time remains, so
                    ' a host that is silent for more than 500 ms on a plain command is killed.
                    If Not TryReadLine(line, Math.Min(remaining, ioSliceTimeout), cmd) Then
                        Return "TIMEOUT" ' timeout
                    End If

                    ' A Nothing line at end of stream is skipped like a blank one, so the loop
                    ' goes on until the time budget runs out.
                    If Not String.IsNullOrWhiteSpace(line) Then
                        line = line.Trim()
                        ' Markers match after trimming and ignoring case. Lines before <BEGIN> are
                        ' dropped, a second <BEGIN> discards the partial block, and <END> before
                        ' any <BEGIN> returns "".
                        Select Case line.ToUpperInvariant()
                            Case "<BEGIN>"
                                sb.Clear()
                                inBlock = True
                            Case "<END>"
                                Return sb.ToString().Trim()
                            Case Else
                                If inBlock Then sb.AppendLine(line)
                        End Select
                    End If
                End While

                ' Reached only when lines keep arriving without an <END> until timeoutMs has
                ' elapsed.
                Logger.WriteDebug($"HamlibProcess - SendCommand({cmd}): timeout after {timeoutMs} ms", LogLevel.Warn)
                Return "TIMEOUT" ' timeout

            Catch ex As Exception
                Logger.WriteDebug($"HamlibProcess - SendCommand({cmd}) error: {ex.Message}", LogLevel.Error)
                ' Exceptions are turned into a return value, so SendCommand never throws to its
                ' caller.
                Return $"ERROR:{ex.Message}"
            End Try
        End SyncLock
    End Function

    ' ------------------------------------------------------------
    '  Reads a complete framed response block from the host.
    ' ------------------------------------------------------------
    Private Function ReadResponseBlock(commandName As String, timeoutMs As Integer) As String
        Try
            Dim readTask = Task.Run(Function()
                                        Dim sb As New StringBuilder()
                                        Dim inBlock As Boolean = False

                                        Do
                                            Dim line = reader.ReadLine()
                                            ' A closed host stdout ends the task with Nothing,
                                            ' which SendCommand reports as "TIMEOUT".
                                            If line Is Nothing Then Return Nothing

                                            line = line.Trim()
                                            If line.Length = 0 Then Continue Do

                                            Select Case line.ToUpperInvariant()
                                                Case "<BEGIN>"
                                                    sb.Clear()
                                                    inBlock = True
                                                Case "<END>"
                                                    Return sb.ToString().Trim()
                                                Case Else
                                                    If inBlock Then sb.AppendLine(line)
                                            End Select
                                        Loop
                                    End Function)

            ' On expiry the task keeps running and is stored in pendingRead instead of killing the
            ' host. Result rethrows a ReadLine failure, which is logged below and also yields
            ' Nothing.
            If readTask.Wait(Math.Max(100, timeoutMs)) Then
                Return readTask.Result
            End If
            pendingRead = readTask
        Catch ex As Exception
            Logger.WriteDebug($"HamlibProcess - ReadResponseBlock({commandName}) error: {ex.Message}", LogLevel.Warn)
        End Try

        Return Nothing
    End Function

    ' ------------------------------------------------------------
    '  Cap the per-read/write timeout so one pipe op can't block
    '  the call forever while it holds procLock. Connect and mode
    '  commands are allowed more time.
    ' ------------------------------------------------------------
    Private Function GetIoSliceTimeout(cmd As String, timeoutMs As Integer) As Integer
        ' Prefixes need the trailing space and ignore case, so a bare "mode" gets 500 ms; every
        ' value is also capped at timeoutMs.
        If String.IsNullOrWhiteSpace(cmd) Then Return Math.Min(timeoutMs, 500)
        If cmd.StartsWith("connect ", StringComparison.OrdinalIgnoreCase) Then Return Math.Min(timeoutMs, 2500)
        If cmd.StartsWith("mode ", StringComparison.OrdinalIgnoreCase) Then Return Math.Min(timeoutMs, 1500)
        Return Math.Min(timeoutMs, 500)
    End Function

    ' ------------------------------------------------------------
    '  Writes a single line to the host inside a hard timeout so a
    '  broken pipe cannot permanently block the calling thread.
    '
    '  StreamWriter.WriteLine + Flush are blocking pipe I/O. If the
    '  host has stopped draining stdin, a synchronous call here
    '  holds SendCommand's procLock indefinitely - starving every
    '  concurrent SendCommand caller.
    '
    '  On timeout we kill the host: the process cannot keep writing
    '  partial frames, and the StartMonitor watchdog will restart
    '  HamlibHost on a fresh pipe.
    ' ------------------------------------------------------------
    Private Function TryWriteLine(line As String, timeoutMs As Integer, commandName As String) As Boolean
        Try
            Dim writeTask = Task.Run(Sub()
                                         writer.WriteLine(line)
                                         writer.Flush()
                                     End Sub)
            ' The wait never drops below 100 ms. A faulted write makes Wait throw, so it lands in
            ' the Catch.
            If writeTask.Wait(Math.Max(100, timeoutMs)) Then Return True
            Logger.WriteDebug($"HamlibProcess - TryWriteLine({commandName}) timeout after {timeoutMs} ms", LogLevel.Warn)
        Catch ex As Exception
            Logger.WriteDebug($"HamlibProcess - TryWriteLine({commandName}) error: {ex.Message}", LogLevel.Warn)
        End Try

        ' Both the timeout path and the exception path end here. The abandoned write task can only
        ' be released by the kill breaking the pipe.
        AbortHungHost("write timeout")
        Return False
    End Function

    ' ------------------------------------------------------------
    '  Reads a single line from the host inside a hard timeout.
    '  Uses a Task to bound the StreamReader.ReadLine() blocking
    '  pipe read; see TryWriteLine remarks for the rationale.
    '
    '  abortOnTimeout=False lets the caller back off on a timeout
    '  without restarting the host.
    ' ------------------------------------------------------------
    Private Function TryReadLine(ByRef line As String, timeoutMs As Integer, commandName As String,
                                 Optional abortOnTimeout As Boolean = True) As Boolean
        line = Nothing
        Try
            Dim readTask = Task.Run(Function() reader.ReadLine())
            If readTask.Wait(Math.Max(100, timeoutMs)) Then
                ' Result may be Nothing at end of stream, and that still counts as success.
                line = readTask.Result
                Return True
            End If
            Logger.WriteDebug($"HamlibProcess - TryReadLine({commandName}) timeout after {timeoutMs} ms", LogLevel.Warn)
        Catch ex As Exception
            Logger.WriteDebug($"HamlibProcess - TryReadLine({commandName}) error: {ex.Message}", LogLevel.Warn)
        End Try

        ' With the default True, a read exception kills the host just as a timeout does.
        If abortOnTimeout Then AbortHungHost("read timeout")
        Return False
    End Function

    ' ------------------------------------------------------------
    '  Kills a hung HamlibHost so we don't keep that pipe locked.
    ' ------------------------------------------------------------
    Private Sub AbortHungHost(reason As String)
        Try
            Logger.WriteDebug($"HamlibProcess - AbortHungHost() reason={reason}", LogLevel.Warn)
            ' An already exited host only gets the state reset below. The process and pipe objects
            ' are not released here; the watchdog's restart does that through ReleaseHost.
            If proc IsNot Nothing AndAlso Not proc.HasExited Then
                proc.Kill()
                proc.WaitForExit(1000)
            End If
        Catch ex As Exception
            Logger.WriteDebug($"HamlibProcess - AbortHungHost() error: {ex.Message}", LogLevel.Warn)
        Finally
            ' Finally makes the state change and event happen even if Kill throws. Called from
            ' SendCommand, this runs while procLock is held, so handlers run under the lock.
            IsConnected = False
            RaiseEvent HostStateChanged(False, -1)
        End Try
    End Sub



    ' ------------------------------------------------------------
    '  Watches for host shutdown; optionally restarts automatically.
    ' ------------------------------------------------------------
    Private Sub StartMonitor()
        Try
            ' Disposing the old timer keeps this object to one watchdog.
            monitor?.Dispose()

            monitor = New Threading.Timer(Sub(state)
                                              Try
                                                  ' Covers a tick that was already running when
                                                  ' StopHost cleared proc.
                                                  If proc Is Nothing Then Return
                                                  If Not IsRunning() Then
                                                      ' The IsConnected check raises the event once per
                                                      ' drop; after AbortHungHost has already reported it,
                                                      ' the tick only restarts.
                                                      If IsConnected Then
                                                          Logger.WriteDebug("HamlibProcess - StartMonitor() process stopped unexpectedly", LogLevel.Warn)
                                                          IsConnected = False
                                                          RaiseEvent HostStateChanged(False, -1)
                                                      End If

                                                      If AutoRestart Then
                                                          Logger.WriteDebug("HamlibProcess - StartMonitor() attempting restart...", LogLevel.Warn)
                                                          ' Start runs on the timer thread without procLock,
                                                          ' and it is retried every tick for as long as the
                                                          ' host stays down.
                                                          Start()
                                                      End If
                                                  End If
                                              Catch ex As Exception
                                                  Logger.WriteDebug($"HamlibProcess - StartMonitor() {ex.Message}", LogLevel.Warn)
                                              End Try
                                          End Sub, Nothing, 2000, 5000)
        Catch ex As Exception
            Logger.WriteDebug($"HamlibProcess - StartMonitor() error: {ex.Message}", LogLevel.Error)
        End Try
    End Sub

    ' ------------------------------------------------------------
    '  Gracefully stops the HamlibHost.
    ' ------------------------------------------------------------
    Public Sub StopHost()
        Try
            ' The timer is stopped before stopping the host, so the watchdog cannot restart a host
            ' that is being shut down on purpose.
            monitor?.Dispose()
            monitor = Nothing
            SyncLock procLock
                If IsRunning() Then
                    Logger.WriteDebug($"HamlibProcess - StopHost() Stopping HamlibHost (PID={proc.Id})...", LogLevel.DebugLevel)
                    If writer IsNot Nothing Then
                        ' If this write fails, TryWriteLine has already killed the host and raised
                        ' the event, so the wait below returns quickly.
                        TryWriteLine("exit", 500, "exit")
                    End If

                    ' The host gets 1 s to exit after "exit" before it is killed.
                    If Not proc.WaitForExit(1000) Then
                        Logger.WriteDebug($"HamlibProcess - StopHost() HamlibHost (PID={proc.Id}) did not exit, killing process", LogLevel.Warn)
                        proc.Kill()
                    End If
                    Logger.WriteDebug($"HamlibProcess - StopHost() HamlibHost stopped (PID={proc.Id}).", LogLevel.Info)
                Else
                    Logger.WriteDebug("HamlibProcess - StopHost() HamlibHost not running.", LogLevel.DebugLevel)
                End If
                IsConnected = False
                ' The handles are disposed and then the fields are cleared, so later calls see
                ' NOT_RUNNING rather than disposed objects.
                ReleaseHost()
                reader = Nothing
                writer = Nothing
                proc = Nothing
            End SyncLock
            ' Raised outside the lock, even when no host was running.
            RaiseEvent HostStateChanged(False, -1)
        Catch ex As Exception
            Logger.WriteDebug($"HamlibProcess - StopHost() error: {ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    Public Function IsRunning() As Boolean
        Return proc IsNot Nothing AndAlso Not proc.HasExited
    End Function

    Private Sub ReleaseHost()
        ' Each object is disposed in its own Try so one failure does not skip the rest; Nothing
        ' entries are skipped by the null-conditional.
        For Each item As IDisposable In New IDisposable() {reader, writer, proc}
            Try
                item?.Dispose()
            Catch ex As Exception
                Logger.WriteDebug($"HamlibProcess - ReleaseHost() error: {ex.Message}", LogLevel.Warn)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Start uses this full path both to launch the host and to find leftover instances by their
    ''' module path.
    ''' </summary>
    Private Function GetHamlibHostPath() As String
        ' Resolved relative to the program's own folder, not the working directory (nor a hosting runner's folder, which Mono's Application.StartupPath gives).
        Dim result As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(HamlibProcess).Assembly.Location), "HamlibHost", "HamlibHost.exe")
        Logger.WriteDebug($"HamlibProcess - GetHamlibHostPath() HamlibHost path resolved to: {result}", LogLevel.Trace)
        Return result
    End Function

End Class
