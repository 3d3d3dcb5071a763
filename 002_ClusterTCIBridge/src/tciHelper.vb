' Bridges a TciClient websocket link to the main form: client events become
' ConnectionStatusChanged events plus Form1 state (commStateTCI, TCIinterface.tcidevice), and
' spots become "SPOT:" command lines. OpenConnection starts the client's auto-reconnect loop,
' connects through ConnectSocketAsync and sends a greeting. sendSpotAsync formats a spot and hands
' it to sendTciAsync, which sends one message at a time through a semaphore. Every failed send,
' failed connect or ended connection goes through HandleDisconnectedState. Client events and sends
' can arrive off the UI thread, so each form change is marshalled with BeginInvoke, and a sent
' spot flashes the TCI LED.
Imports System.Drawing.Drawing2D

Public Class TciHelper
    ''' <summary>
    ''' state is "running", "error" or empty, text is the label to show, and source is always "TCI"
    ''' from this class.
    ''' </summary>
    Public Event ConnectionStatusChanged(state As String, text As String, source As String)
    ''' <summary>
    ''' The resolver is built on first use, so it only loads when an SWL spot is sent. Calls to it
    ''' are serialized by the SyncLock in sendSpotAsync.
    ''' </summary>
    Private ReadOnly swlFlagResolver As New Lazy(Of CountryFlagResolver)(Function() New CountryFlagResolver(Application.StartupPath))
    ''' <summary>
    ''' The client owns the socket, its listener and the auto-reconnect loop; this class only
    ''' subscribes to its events and forwards calls.
    ''' </summary>
    Private ReadOnly client As TciClient

    'fading tmer
    Private WithEvents fadeTimer As New Windows.Forms.Timer
    ''' <summary>
    ''' Counts LED flashes. ScheduleTciLedReset compares the id it captured with the current value,
    ''' so only the newest flash turns the LED off; after flashes 1 and 2 within 450 ms, reset 1
    ''' sees 2 and does nothing.
    ''' </summary>
    Private ledFlashSequence As Integer = 0
    ''' <summary>
    ''' Passed as the retry interval in seconds to StartAutoReconnectAsync by OpenConnection and
    ''' reConnect_obsolete.
    ''' </summary>
    Private Const AutoReconnectIntervalSeconds As Integer = 1
    ''' <summary>
    ''' Five seconds in ticks (50,000,000), the minimum gap between "RECONNECTING..." status events.
    ''' </summary>
    Private Const AutoReconnectUiUpdateIntervalTicks As Long = TimeSpan.TicksPerSecond * 5
    ''' <summary>
    ''' Zero means no reconnect status has been shown yet. It is read and written with Interlocked
    ''' because attempt events come from the client's threads.
    ''' </summary>
    Private lastAutoReconnectUiUpdateUtcTicks As Long = 0

    ''' <summary>
    ''' A public copy of client.ListenerRunning, refreshed after each connect, close, client event
    ''' and debug-state call. It can lag the client between refreshes.
    ''' </summary>
    Public listenerRunning As Boolean

    ''' <summary>
    ''' Form1's default instance is kept per thread (My.Forms): on the client's pool threads Form1.x
    ''' built a hidden second Form1. The shown form is reached through Current once it has loaded.
    ''' </summary>
    Private Shared ReadOnly Property Form1 As Form1
        Get
            ' Current is Nothing until the shown form has loaded, so early calls fall back to the
            ' default instance of the calling thread.
            Return If(Global.Cluster_TCI_Bridge.Form1.Current, My.Forms.Form1)
        End Get
    End Property

    Public Sub New()
        client = New TciClient()
        AddHandler client.LogMessage, AddressOf OnClientLogMessage
        ' Incoming TCI text goes straight to TCIinterface.parseTCI and never passes through this
        ' class.
        AddHandler client.MessageReceived, AddressOf TCIinterface.parseTCI
        AddHandler client.Connected, AddressOf OnClientConnected
        AddHandler client.AutoReconnectAttempt, AddressOf OnClientAutoReconnectAttempt
        AddHandler client.ConnectionEnded, AddressOf OnClientConnectionEnded
        ' Handlers are attached before Initialize, so no client event is missed while the timer is
        ' set up.
        Initialize()
    End Sub


    Public Sub Initialize()
        'Init color timer
        fadeTimer.Interval = TimerInterval ' Update every 50ms
        ' The fade timer stays stopped until fading is needed; only its 50 ms interval is set
        ' here.
        fadeTimer.Stop()

    End Sub

    ''' <summary>
    ''' Builds a one-line diagnostic for the log. Each Form1 or client read has its own Try, so one
    ''' failing value becomes "&lt;name&gt;-error:&lt;ExceptionType&gt;" and the others are still
    ''' reported.
    ''' </summary>
    Private Function GetTciDebugState() As String
        Dim radioTypeValue As String = "unknown"
        Dim autoReconnectValue As String = "unknown"
        Dim commStateTciValue As String = "unknown"

        Try
            radioTypeValue = If(Form1.RadioType, "null")
        Catch ex As Exception
            radioTypeValue = "radioType-error:" & ex.GetType().Name
        End Try

        Try
            autoReconnectValue = client.AutoReconnectEnabled.ToString()
        Catch ex As Exception
            autoReconnectValue = "autoReconnect-error:" & ex.GetType().Name
        End Try

        Try
            commStateTciValue = Form1.commStateTCI.ToString()
        Catch ex As Exception
            commStateTciValue = "commState-error:" & ex.GetType().Name
        End Try

        ' A side effect: every diagnostic call also refreshes the public listenerRunning flag.
        listenerRunning = client.ListenerRunning
        Return "wsState=" & client.SocketStateText &
               " listenerRunning=" & listenerRunning.ToString() &
               " radioType=" & radioTypeValue &
               " reconnectEnabled=" & autoReconnectValue &
               " commStateTCI=" & commStateTciValue
    End Function

    ''' <summary>
    ''' No As clause, so the client's socket state is returned as Object.
    ''' </summary>
    Public Function getWSState()
        Return client.SocketState
    End Function

    Public Function IsAutoReconnectEnabled() As Boolean
        Return client.AutoReconnectEnabled
    End Function

    ''' <summary>
    ''' Leaves Form1.commStateTCI and tcidevice as they are, unlike CloseConnection. It blocks the
    ''' caller until both async steps finish.
    ''' </summary>
    Public Sub CloseConnectionInternal()
        Try
            Logger.WriteDebug("TciHelper: CloseConnectionInternal() enter " & GetTciDebugState(), LogLevel.DebugLevel)
            ' The reconnect loop is stopped before the disconnect so it cannot reopen the socket
            ' right after it is closed.
            client.StopAutoReconnectAsync().GetAwaiter().GetResult()
            client.DisconnectAsync("close internal").GetAwaiter().GetResult()
            listenerRunning = client.ListenerRunning
            Logger.WriteDebug("TciHelper: CloseConnectionInternal() exit " & GetTciDebugState(), LogLevel.DebugLevel)
        Catch ex As Exception
            Logger.WriteDebug("TciHelper: CloseConnectionInternal() FAILED ex=" & ex.ToString(), LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same shutdown order as CloseConnectionInternal, but it also clears the form's TCI flag and
    ''' device name. It raises no status event.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            Logger.WriteDebug("TciHelper: CloseConnection() enter " & GetTciDebugState(), LogLevel.DebugLevel)
            client.StopAutoReconnectAsync().GetAwaiter().GetResult()
            client.DisconnectAsync("manual close").GetAwaiter().GetResult()
            listenerRunning = client.ListenerRunning
            Form1.commStateTCI = False
            TCIinterface.tcidevice = ""
            Logger.WriteDebug("TciHelper: CloseConnection() reconnect loop stopped " & GetTciDebugState(), LogLevel.DebugLevel)
        Catch ex As Exception
            Logger.WriteDebug("TciHelper: CloseConnection() FAILED " & GetTciDebugState() & " ex=" & ex.ToString(), LogLevel.Error)
        End Try
    End Sub

    <Obsolete("Legacy compatibility entry point. Listener is owned by TciClient.")>
    Public Function StartListen_obsolete() As Task
        ' Only logs and refreshes the flag; the returned task is already complete.
        Logger.WriteDebug("TciHelper: StartListen_obsolete() ignored because listener is managed by TciClient " & GetTciDebugState(), LogLevel.DebugLevel)
        listenerRunning = client.ListenerRunning
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Chooses a log level by substring, and the first matching branch wins. "connect FAILED after
    ''' ENTER" becomes Warn, not Info. "ListenerLoop RX" becomes Info, and text with none of the
    ''' keywords stays DebugLevel.
    ''' </summary>
    Private Sub OnClientLogMessage(message As String)
        Dim level As LogLevel = LogLevel.DebugLevel
        If message.IndexOf("FAILED", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           message.IndexOf("ignored", StringComparison.OrdinalIgnoreCase) >= 0 Then
            level = LogLevel.Warn
        ElseIf message.IndexOf("ListenerLoop RX", StringComparison.OrdinalIgnoreCase) >= 0 Then
            level = LogLevel.Info
        ElseIf message.IndexOf("SUCCESS", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf("ENTER", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf("EXIT", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               message.IndexOf("CLOSE", StringComparison.OrdinalIgnoreCase) >= 0 Then
            level = LogLevel.Info
        End If

        Logger.WriteDebug("TciClient: " & message, level)
    End Sub

    Private Sub OnClientConnectionEnded(reason As String, detail As String, expectedFailure As Boolean)
        listenerRunning = client.ListenerRunning

        ' Failures the client marks as expected are logged as warnings, all others as errors.
        Dim level As LogLevel = If(expectedFailure, LogLevel.Warn, LogLevel.Error)
        Logger.WriteDebug($"TciHelper: connection ended reason={reason} detail={detail} expected={expectedFailure} {GetTciDebugState()}", level)

        ' UI state is only touched while TCI is the selected radio and the app is not shutting
        ' down; otherwise the end is only logged.
        If Form1.RadioType = "TCI" AndAlso Not Form1.isShuttingDown Then
            HandleDisconnectedState("TciHelper: connection ended reason=" & reason, True)
        End If
    End Sub

    ''' <summary>
    ''' Marks the link as up and raises "running".
    ''' </summary>
    Private Sub OnClientConnected(reason As String, endpoint As String)
        listenerRunning = client.ListenerRunning
        Logger.WriteDebug($"TciHelper: connected reason={reason} endpoint={endpoint} {GetTciDebugState()}", LogLevel.Info)
        Form1.RecordUiSubsystemActivityExternal("Reconnect", $"connected reason={reason} endpoint={endpoint}")

        If Form1.RadioType = "TCI" AndAlso Not Form1.isShuttingDown Then
            Form1.commStateTCI = True
            RaiseEvent ConnectionStatusChanged("running", "connected", "TCI")

            ' Only these three reason strings trigger the SH/DX/100 resend. The plain Connect
            ' method passes "connect", so it never does.
            If String.Equals(reason, "auto-reconnect", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(reason, "reconnect", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(reason, "openConnection", StringComparison.OrdinalIgnoreCase) Then
                Send100OnConnect()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each attempt is logged, but an attempt that arrives while the client already reports a
    ''' connection raises no status.
    ''' </summary>
    Private Sub OnClientAutoReconnectAttempt(reason As String, endpoint As String)
        If Form1.RadioType = "TCI" AndAlso Not Form1.isShuttingDown Then
            Logger.WriteDebug($"TciHelper: auto reconnect attempt reason={reason} endpoint={endpoint} {GetTciDebugState()}", LogLevel.DebugLevel)
            If client.IsConnected Then Exit Sub

            Dim nowTicks = DateTime.UtcNow.Ticks
            Dim lastTicks = Threading.Interlocked.Read(lastAutoReconnectUiUpdateUtcTicks)
            ' Limits status events to one per 5 s. With attempts every second from t=0, the first
            ' passes because lastTicks is 0, t=1..4 are dropped, and t=5 passes again.
            If lastTicks <> 0 AndAlso (nowTicks - lastTicks) < AutoReconnectUiUpdateIntervalTicks Then Exit Sub
            Threading.Interlocked.Exchange(lastAutoReconnectUiUpdateUtcTicks, nowTicks)

            Form1.RecordUiSubsystemActivityExternal("Reconnect", $"attempt reason={reason} endpoint={endpoint}")
            RaiseEvent ConnectionStatusChanged("error", "RECONNECTING...", "TCI")
        End If
    End Sub

    ''' <summary>
    ''' Shows "NO CONNECTION!" and clears the form's TCI flag and device name. The client's
    ''' reconnect loop is not stopped here, so retries continue.
    ''' </summary>
    Private Sub HandleDisconnectedState(context As String, ensureReconnectTimer As Boolean)
        Logger.WriteDebug(context & " " & GetTciDebugState(), LogLevel.DebugLevel)

        Form1.RecordUiSubsystemActivityExternal("Reconnect", $"disconnected context={context}")
        RaiseEvent ConnectionStatusChanged("error", "NO CONNECTION!", "TCI")
        Form1.commStateTCI = False
        TCIinterface.tcidevice = ""
        listenerRunning = client.ListenerRunning
    End Sub

    Private Sub Send100OnConnect()
        If Form1.TCISend100OnConnect = True Then
            ' Clearing the spot table must run on the UI thread. If the form has no handle yet or
            ' is disposed, the request is silently dropped.
            If Form1.InvokeRequired Then
                If Form1.IsHandleCreated AndAlso Not Form1.IsDisposed Then
                    Form1.BeginInvoke(Sub() Send100OnConnectUI())
                End If
            Else
                Send100OnConnectUI()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clears the grid table, the global spot store and the cache first, so the SH/DX/100 replies
    ''' refill an empty list instead of mixing with old spots.
    ''' </summary>
    Private Sub Send100OnConnectUI()
        'When user selects Send /100 on Connect option, remove all data from the current table
        Form1.spotTable.Clear()
        GlobalSpotStore.ClearAllSpots()
        Form1.UpdateSpotCache()

        Logger.WriteDebug($"TciHelper - Send100OnConnectUI() Send SH/DX/100 on connect is enabled.", LogLevel.DebugLevel)
        Logger.WriteDebug($"TciHelper - Send100OnConnectUI() Online Clusters " & Form1.clusters.Count, LogLevel.DebugLevel)

        For Each cluster As TelnetCluster In Form1.clusters
            ' A connected cluster gets the command now; a disconnected one gets a flag so the
            ' command is sent on its next connect.
            If cluster.connected Then
                Dim command As String = "SH/DX/100"
                cluster.SendData(command, True)
                Logger.WriteDebug($"TciHelper -  - Send100OnConnectUI(): Send command '{command}' to {cluster.TelnetHost}", LogLevel.Trace)
            Else
                cluster.Send100OnNextConnect = True
                Logger.WriteDebug($"TciHelper -  - Send100OnConnectUI(): queue command for {cluster.TelnetHost}", LogLevel.Trace)
            End If
        Next
    End Sub


    Private Sub FlashTciLed()

        If Form1 IsNot Nothing AndAlso Not Form1.IsDisposed Then
            ' Calls itself again through BeginInvoke so the increment and the color change both
            ' happen on the UI thread.
            If Form1.InvokeRequired Then
                Form1.BeginInvoke(Sub() FlashTciLed())
            Else
                Dim currentFlashId = Threading.Interlocked.Increment(ledFlashSequence)
                'switch TCI LED to green color to mark spot sent to TCI

                ' Set TCI LED color to green
                SetLEDTCIColor(greenColor)
                ' Each flash takes a new id, so an earlier pending reset will not cut a later
                ' flash short.
                ScheduleTciLedReset(currentFlashId)
            End If
        End If
    End Sub

    Private Sub UpdateSpotsSentCounter(spotCount As Integer)
        ' The guard runs before marshalling and again on the UI thread when the queued call
        ' re-enters.
        If spotCount <= 0 OrElse Not Form1.commStateTCI OrElse Form1.isShuttingDown OrElse Form1.IsDisposed Then Exit Sub

        If Form1.InvokeRequired Then
            Form1.BeginInvoke(Sub() UpdateSpotsSentCounter(spotCount))
        Else
            ' The label text is parsed as the running count and increased by spotCount.
            Form1.LblSpotsSentTCI.Text = (CInt(Form1.LblSpotsSentTCI.Text) + spotCount).ToString()
        End If
    End Sub

    Dim greenColor As Color = Color.Lime
    Dim darkGreyColor As Color = Color.DimGray ' Darker shade like a real LED
    Dim fading As Boolean = False
    Dim fadeElapsedMs As Integer = 0
    ''' <summary>
    ''' Tick period of the fade timer, also added to fadeElapsedMs on every tick.
    ''' </summary>
    Const TimerInterval As Integer = 50    ' Update every 50ms

    ' Must support fading up, holding on 100%, and fading down
    Const TotalDuration As Integer = 401 ' Total time (in ms): Increase to 401 from 400 to see fading down. Change back, if LED continues to stay lit (also see fadeTimer_Tick)
    ''' <summary>
    ''' The two durations differ by 1 ms so that a tick can pass TotalDuration and end the cycle.
    ''' </summary>
    Const FadeDuration As Integer = 400 ' Time to fade in and fade out (in ms)
    'Degree by which to fade the color
    Dim fadeStep As Integer = 5
    ''' <summary>
    ''' A fade mix of 0 is full green and 1 is full grey. Ticks at 50..400 ms give a mix of 0.125,
    ''' 0.25 … 1.0. At 450 ms the progress wraps to 49 (mix 0.1225), and because 450 ≥ 401 the timer
    ''' stops and the LED is set to grey.
    ''' </summary>
    Private Sub fadeTimer_Tick(sender As Object, e As EventArgs) Handles fadeTimer.Tick
        If fading Then
            fadeElapsedMs += TimerInterval

            ' Calculate fade percentage based on triangular wave: up then down
            Dim cycleProgress As Integer = fadeElapsedMs Mod TotalDuration

            Dim fadeMix As Double
            If cycleProgress <= FadeDuration Then
                fadeMix = Math.Min(cycleProgress / FadeDuration, 1.0)
            Else
                fadeMix = Math.Min(((TotalDuration - cycleProgress) / FadeDuration), 1.0)
            End If

            Dim firstColor As Color = Me.greenColor
            Dim secondColor As Color = Me.darkGreyColor

            Dim blendedColor As Color = interpolateColor(firstColor, secondColor, fadeMix)

            ' Set the interpolated color
            SetLEDTCIColor(blendedColor)

            If fadeElapsedMs >= TotalDuration Then
                ' Wait until the idle duration has passed before fading again
                fadeElapsedMs = 0
                fading = False
                fadeTimer.Stop()    ' Stop the timer
                SetLEDTCIColor(secondColor)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stores the color on the form, then invalidates the LED panel so its paint picks the color
    ''' up. The invalidate is marshalled when called off the UI thread.
    ''' </summary>
    Private Sub SetLEDTCIColor(newColor As Color)
        Form1.LEDTCIColor = newColor

        If Form1.PanelLEDTCI.InvokeRequired Then
            Form1.PanelLEDTCI.BeginInvoke(Sub() Form1.PanelLEDTCI.Invalidate())
        Else
            Form1.PanelLEDTCI.Invalidate()
        End If
    End Sub

    'Before practically using interpolation formulae, I shall use some conditionals, and define out-of-bounds parameter behaviours.
    'Below, it can be seen that effectively percentage goes to 1 as the percent parameter is exceeded, that is the second, or the finish color
    Public Function interpolateColor(firstColor As Color, secondColor As Color, alpha As Double) As Color
        'Alpha check
        alpha = Math.Max(0.0, Math.Min(1.0, alpha))
        Dim r = (1 - alpha) * Convert.ToInt32(firstColor.R) + (alpha) * Convert.ToInt32(secondColor.R)
        Dim b = (1 - alpha) * Convert.ToInt32(firstColor.B) + (alpha) * Convert.ToInt32(secondColor.B)
        Dim g = (1 - alpha) * Convert.ToInt32(firstColor.G) + (alpha) * Convert.ToInt32(secondColor.G)
        Return Color.FromArgb(255, Convert.ToByte(r), Convert.ToByte(g), Convert.ToByte(b))

    End Function


    ''' <summary>
    ''' Returns False without touching the socket when TCI is not selected or the port text is not
    ''' an integer. Otherwise the client's result is returned and listenerRunning is refreshed.
    ''' </summary>
    Private Async Function ConnectSocketAsync(ip As String, port As String, reason As String) As Task(Of Boolean)

        If Form1.RadioType <> "TCI" Then Return False
        Dim portNumber As Integer
        If Not Integer.TryParse(port, portNumber) Then
            Logger.WriteDebug($"TciHelper: ConnectSocketAsync() invalid port '{port}' reason={reason}", LogLevel.Warn)
            Return False
        End If

        Logger.WriteDebug($"TciHelper: ConnectSocketAsync() enter ip={ip} port={port} reason={reason} {GetTciDebugState()}", LogLevel.DebugLevel)
        Dim connected = Await client.ConnectAsync(ip, portNumber, reason)
        listenerRunning = client.ListenerRunning
        Logger.WriteDebug($"TciHelper: ConnectSocketAsync() exit connected={connected} reason={reason} {GetTciDebugState()}", LogLevel.DebugLevel)
        Return connected

    End Function

    ''' <summary>
    ''' Just connects: it starts no auto-reconnect, raises no status event, and ignores the result.
    ''' </summary>
    Public Async Function Connect(ip As String, port As String) As Task
        Await ConnectSocketAsync(ip, port, "connect")
    End Function

    <Obsolete("Legacy compatibility entry point. Auto reconnect is owned by TciClient.")>
    Public Async Function reConnect_obsolete(ip As String, port As String) As Task

        If Form1.RadioType <> "TCI" Then Return

        Dim portNumber As Integer
        If Integer.TryParse(port, portNumber) Then
            Await client.StartAutoReconnectAsync(ip, portNumber, AutoReconnectIntervalSeconds)
        End If

        Dim connected = Await ConnectSocketAsync(ip, port, "reconnect")
        If Not connected Then
            Logger.WriteDebug("TciHelper: reConnect_obsolete() connect failed endpoint=" & client.LastConnectEndpoint & " ex=" & client.LastConnectFailure & " " & GetTciDebugState(), LogLevel.Warn)
            HandleDisconnectedState("TciHelper: reConnect_obsolete() connect failed", True)
            Exit Function
        End If
        Logger.WriteDebug("TciHelper: reConnect_obsolete() websocket is open. connected. " & GetTciDebugState(), LogLevel.DebugLevel)

    End Function


    ''' <summary>
    ''' Async Sub, so callers cannot await it and it runs on its own. The reconnect loop starts
    ''' before the first connect, so a failed first connect still gets retried. If the port is not
    ''' numeric, no loop starts and the connect fails straight away.
    ''' </summary>
    Public Async Sub OpenConnection(ip As String, port As String)

        If Form1.RadioType <> "TCI" Then
            RaiseEvent ConnectionStatusChanged("", "- - -", "TCI")
            Exit Sub
        End If

        Logger.WriteDebug("TciHelper: openConnection() enter ip=" & ip & " port=" & port & " " & GetTciDebugState(), LogLevel.DebugLevel)
        RaiseEvent ConnectionStatusChanged("", "CONNECTING...", "TCI")

        Dim portNumber As Integer
        If Integer.TryParse(port, portNumber) Then
            Await client.StartAutoReconnectAsync(ip, portNumber, AutoReconnectIntervalSeconds)
        End If

        Dim connected = Await ConnectSocketAsync(ip, port, "openConnection")

        'check if connection is there
        If Not connected Then
            Logger.WriteDebug("TciHelper: openConnection() websocket is not open endpoint=" & client.LastConnectEndpoint & " ex=" & client.LastConnectFailure, LogLevel.Warn)
            HandleDisconnectedState("TciHelper: openConnection() connect failed", True)
            Exit Sub
        End If

        Logger.WriteDebug("TciHelper: openConnection() websocket IS open", LogLevel.DebugLevel)

        'gel connected message
        Dim sent = Await sendTciAsync("Here is Cluster-TCI-Bridge by ZENRIDOR. Nice to see you!")
        ' A greeting that fails to send is treated like a lost connection.
        If Not sent Then
            Logger.WriteDebug("TciHelper: openConnection() failed to send initial message", LogLevel.Warn)
            HandleDisconnectedState("TciHelper: openConnection() failed to send initial message", True)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Returns False only during shutdown. A skipped spot or a failed send still returns True, so
    ''' callers cannot use the result to detect delivery.
    ''' </summary>
    Public Async Function sendSpotAsync(jsonstyle As Boolean, dx As String, freqKHZ As Double, spotter As String, comm As String,
            colorValueRGB As Integer, mode As String, heading As Short, continent As String, country As String,
            utctime As Date, Optional textcolor As Integer? = Nothing, Optional isSWL As Boolean? = False, Optional validitySeconds As Integer? = 0, Optional spotterCountry As String = "", Optional distanceKm As Integer? = Nothing) As Task(Of Boolean)

        If Form1.isShuttingDown Then Return False

        Dim tciCommand As String

        ' Commas and semicolons are removed from the call because the SPOT line uses them as field
        ' separator and terminator.
        If dx.Contains(",") OrElse dx.Contains(";") Then
            dx = dx.Replace(",", "")
            dx = dx.Replace(";", "")
        End If

        'clean commenf from host specific info
        comm = helper.CleanComment(comm)


        'prepare technical data
        Dim channelFreq As Integer = CInt(freqKHZ * 1000)
        ' The frequency goes from kHz to whole Hz, rounded by CInt: 14025.5 kHz becomes 14025500.
        Dim strHz As String = channelFreq.ToString("F0")


        'make spot via TCI only if frequency is valid
        If String.IsNullOrEmpty(dx) OrElse Not (freqKHZ > 0) Then Return True

        ' The JSON branch puts the spot metadata into the comment field instead of plain text.
        ' Commas inside that JSON are not stripped.
        If jsonstyle = True Then 'use json style protocol

            'send spot metadata as json parsed by Thetis
            Dim advThetisSpot As New AdvancedThetisSpotData

            ' Both branches fill the same fields; the SWL branch also sets the SWL marker, the
            ' lifetime in seconds and a flag file name for the country.
            If isSWL = False Then
                advThetisSpot.Spotter = spotter
                advThetisSpot.Comment = comm
                advThetisSpot.Heading = heading
                advThetisSpot.Distance = distanceKm
                advThetisSpot.Continent = continent
                advThetisSpot.Country = country
                advThetisSpot.UTCtime = utctime
                If textcolor.HasValue Then
                    advThetisSpot.TextColor = CStr(textcolor.Value)
                End If

            Else

                advThetisSpot.Spotter = spotter
                advThetisSpot.Comment = comm
                advThetisSpot.Heading = heading
                advThetisSpot.Distance = distanceKm
                advThetisSpot.Continent = continent
                advThetisSpot.Country = country
                advThetisSpot.UTCtime = utctime
                advThetisSpot.IsSWL = True
                advThetisSpot.SWLSecondsToLive = CInt(validitySeconds)
                ' Serializes access to the shared resolver, because spots can be sent from several
                ' threads.
                SyncLock swlFlagResolver
                    advThetisSpot.Flag = swlFlagResolver.Value.GetFlagFileNameForCountry(country)
                End SyncLock

                If textcolor.HasValue Then
                    advThetisSpot.TextColor = CStr(textcolor.Value)
                End If

            End If

            'convert spot metadata to json format
            Dim jsonData = advThetisSpot.GetAdvancedSpotData()

            'append to Thetis com string
            'Thetis will interpret the metadata only if the json string is prepended with the keyword [json]
            comm = "[json]" & jsonData

        Else
            ' use CW or SDR Skimmer protocols
            'add spotter call to comment for CW or SR spotter protocol
            If Not String.IsNullOrEmpty(spotter) Then comm = comm & " (Spotter " & spotter & ")"
            ' Commas and semicolons are stripped from the comment as they are from the call.
            comm = If(comm, "").Replace(",", "").Replace(";", "")

        End If

        'remove mode if set in Settings
        Dim modeToSend As String = mode
        ' With the setting on, the mode field is left empty. Call "X1X", mode "CW", 14025.0 kHz,
        ' color 16711680 and comment "tnx" then give "SPOT:X1X,,14025000,16711680,tnx;".
        If Form1.TCISpotNoMode Then modeToSend = ""

        'add spot to TCI spot data
        'parameters: dx call, mode (e.g. CW, SSB, FT8), frequency in Hz, TCI color of the spot in RGB format, comment
        tciCommand = String.Format("SPOT:{0},{1},{2},{3},{4};", dx, modeToSend, strHz, colorValueRGB, comm)

        ' SWL spots suppress the LED flash, and only sent non-SWL spots raise the counter, and
        ' only while the link is marked up.
        Dim sent = Await sendTciAsync(tciCommand, isSWL.Value)
        If sent AndAlso Form1.commStateTCI AndAlso isSWL.HasValue AndAlso Not isSWL.Value Then
            UpdateSpotsSentCounter(1)
        End If

        Return True

    End Function


    'this is the interface to physically sent the tci command to the PA3
    Private ReadOnly sendLock As New Threading.SemaphoreSlim(1, 1)

    ''' <summary>
    ''' A one-slot semaphore lets one message out at a time, so commands are not interleaved on the
    ''' socket. The connection check happens inside the lock, and 5 is passed to SendAsync as is.
    ''' </summary>
    Public Async Function sendTciAsync(txt As String,
                                       Optional suppressSpotUiEffects As Boolean = False) As Task(Of Boolean)

        If Form1.RadioType <> "TCI" Then Return False

        Dim stopw As Stopwatch

        '######################################################################################
        '## DEBUG AREA                                                                        #
        '######################################################################################

        Logger.WriteDebug("TciHelper: sendTCI() txt=" & txt, LogLevel.DebugLevel)

        'start timer for performance debugging
        stopw = Stopwatch.StartNew()

        '######################################################################################
        '## DEBUG AREA ENDS                                                                   #
        '######################################################################################

        Try
            Await sendLock.WaitAsync()

            If Not client.IsConnected Then
                Logger.WriteDebug("TciHelper: sendTCI() websocket NOT OPEN", LogLevel.Warn)
                HandleDisconnectedState("TciHelper: sendTCI() websocket NOT OPEN", True)
                Return False
            End If

            Dim sent = Await client.SendAsync(txt, 5)
            If Not sent Then
                Logger.WriteDebug("TciHelper: sendTCI() send failed", LogLevel.Warn)
                HandleDisconnectedState("TciHelper: sendTCI() send failed", True)
                Return False
            End If

            '######################################################################################
            '## DEBUG AREA                                                                        #
            '######################################################################################

            If stopw.ElapsedMilliseconds >= 100 Then
                Logger.WriteDebug($"TciHelper: sendTCI() SLOW durationMs={stopw.ElapsedMilliseconds} txt={txt}", LogLevel.Warn)
            End If

            Logger.WriteDebug("TciHelper: sendTCI() data sent=" & txt, LogLevel.DebugLevel)

            '######################################################################################
            '## DEBUG AREA ENDS                                                                   #
            '######################################################################################

            ' Flash TCI LED only for actual TCI spot transmissions (Setup-triggered clear/ping commands are intentionally quiet).
            If Not suppressSpotUiEffects AndAlso txt.StartsWith("SPOT:", StringComparison.OrdinalIgnoreCase) AndAlso Not Form1.gbTCIHidden Then FlashTciLed()

            Return True

        Catch ex As Exception
            Logger.WriteDebug("TciHelper: sendTCI() error sending data: " & ex.ToString(), LogLevel.Error)
            HandleDisconnectedState("TciHelper: sendTCI() exception", True)
            Return False
        Finally
            ' Finally also runs for the early Returns above, so the lock is released on every exit
            ' path.
            If sendLock.CurrentCount = 0 Then sendLock.Release()
        End Try

    End Function

    ''' <summary>
    ''' Waits 450 ms, then turns the LED grey unless a newer flash has started. The id is checked
    ''' again inside the UI callback because a flash can begin between the check and the callback.
    ''' Errors are logged here since an Async Sub has no caller to receive them.
    ''' </summary>
    Private Async Sub ScheduleTciLedReset(flashId As Integer)
        Try
            Await Task.Delay(450)
            If flashId <> Threading.Volatile.Read(ledFlashSequence) Then Exit Sub
            If Form1 Is Nothing OrElse Form1.IsDisposed Then Exit Sub

            If Form1.InvokeRequired Then
                Form1.BeginInvoke(Sub()
                                      If flashId = Threading.Volatile.Read(ledFlashSequence) Then
                                          SetLEDTCIColor(darkGreyColor)
                                      End If
                                  End Sub)
            Else
                SetLEDTCIColor(darkGreyColor)
            End If
        Catch ex As Exception
            Logger.WriteDebug($"TciHelper: ScheduleTciLedReset failed. ex={ex.Message}", LogLevel.Warn)
        End Try
    End Sub

End Class
