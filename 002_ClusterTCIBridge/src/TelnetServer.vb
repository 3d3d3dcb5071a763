Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Linq
Imports System.Collections.Generic


''' <summary>
''' Runs a TCP telnet-style server: one accept thread hands each connection to its own thread, which
''' logs the user in, forwards typed commands to the cluster connections in Form1.clusters, and
''' receives broadcast lines through SendMessageToClient. The three client collections are shared
''' between these threads and are guarded by locking connectedClients.
''' </summary>
Public Class TelnetServer
    ''' <summary>
    ''' Created in StartServer; if StopServer runs before a successful start, listener.Stop throws
    ''' and the error is only logged.
    ''' </summary>
    Private listener As TcpListener
    ''' <summary>
    ''' Cleared by StopServer. AcceptTcpClient blocks, so the accept loop notices this flag only
    ''' after listener.Stop makes that call throw.
    ''' </summary>
    Private isRunning As Boolean = False
    ''' <summary>
    ''' Holds every accepted socket, including ones still at the login prompt. It is also the lock
    ''' object for clientWriters and ve7ccFormatClients.
    ''' </summary>
    Private connectedClients As New List(Of TcpClient) ' List to manage connected clients
    ''' <summary>
    ''' Clients that sent set/ve7cc; their broadcast spot lines are rewritten into the
    ''' caret-separated CC11 layout when a spot pattern matches.
    ''' </summary>
    Private ve7ccFormatClients As New HashSet(Of TcpClient)
    Private isLogin As Boolean = False
    ''' <summary>
    ''' Only clients past the login step get an entry here, and SendMessageToClient writes only to
    ''' these, so a client still typing its call receives no broadcasts.
    ''' </summary>
    Private clientWriters As New Dictionary(Of TcpClient, TextWriter)

    ' Method to start the telnet server
    Public Sub StartServer()
        Try
            ' Get the listening IP and port from Form1 settings
            Dim ipAddress As IPAddress = IPAddress.Parse(Form1.TelnetOutputIP)
            Dim port As Integer = CInt(Form1.TelnetOutputPort)

            listener = New TcpListener(ipAddress, port)
            ' Fails if the address or port is already in use; handled by the same Catch.
            listener.Start()
            isRunning = True
            Logger.WriteDebug($"Telnet server: started on {ipAddress}:{port}", LogLevel.Info)
            Logger.WriteDebug($"Telnet server: update color to {Color.White}", LogLevel.Info)
            UpdateTelnetOutputColor(Color.White)

            ' Start a thread to accept clients
            Dim mainFormHandle As IntPtr = Form1.Handle
            ' The thread is not marked as a background thread, so it keeps running until the
            ' accept loop ends.
            Dim acceptThread As New Thread(AddressOf AcceptClients)
            acceptThread.Start()
        Catch ex As Exception
            Logger.WriteDebug("Telnet server: Error on starting the telnet server: " & ex.Message, LogLevel.Error)
            UpdateTelnetOutputColor(Color.Red)
        End Try
    End Sub

    ' Method to accept clients
    Private Sub AcceptClients()
        Try
            ' Accept clients as long as the server is running
            While isRunning
                Try
                    ' Blocks until a connection arrives. After StopServer calls listener.Stop this
                    ' throws, the inner Catch logs it, and the loop then exits because isRunning
                    ' is False.
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    ' Add client to the list of connected clients
                    SyncLock connectedClients
                        ' Registered before login so the label count and StopServer's close loop
                        ' include clients still at the prompt.
                        connectedClients.Add(client)
                    End SyncLock
                    ' HandleClient takes Object because a thread started with a parameter passes
                    ' it untyped; it casts the value back to TcpClient.
                    Dim clientThread As New Thread(AddressOf HandleClient)
                    clientThread.Start(client)
                Catch ex As Exception
                    ' During shutdown the exception from the stopped listener is expected, so it
                    ' is logged at Info and the label colour is left alone.
                    If Form1.isShuttingDown Then
                        Logger.WriteDebug("Telnet server: AcceptClients() aborted during shutdown.", LogLevel.Info)
                    Else
                        Logger.WriteDebug("Telnet server: AcceptClients() Error: " & ex.Message, LogLevel.Warn)
                        UpdateTelnetOutputColor(Color.Red)
                    End If
                End Try
            End While
        Catch ex As Exception
            If Form1.isShuttingDown Then
                Logger.WriteDebug("Telnet server: AcceptClients() outer exception during shutdown. OK.", LogLevel.Info)
            Else
                Logger.WriteDebug("Telnet server: AcceptClients() Error: " & ex.Message, LogLevel.Warn)
            End If
        End Try
    End Sub

    ' Method to handle a client
    Private Sub HandleClient(ByVal client As Object)
        Try
            Dim tcpClient As TcpClient = DirectCast(client, TcpClient)
            ' Captured once as "address:port" text for log lines, so later messages still name the
            ' peer after the socket is closed.
            Dim clientEndPoint As String = CType(tcpClient.Client.RemoteEndPoint, IPEndPoint).ToString()

            Logger.WriteDebug($"Telnet server: Client connected: {clientEndPoint}", LogLevel.State)

            Logger.WriteDebug("Telnet server: Client connected. NoLogin=" & Form1.TelnetOutputNoLogin, LogLevel.DebugLevel)

            UpdateTelnetOutputColor(Color.LimeGreen)

            Dim networkStream As NetworkStream = tcpClient.GetStream()
            Dim asciiEncoding As New ASCIIEncoding()
            ' The writer is wrapped with TextWriter.Synchronized because SendMessageToClient
            ' writes to it from other threads while this thread writes prompts. AutoFlush pushes
            ' each line out at once, and ASCII encoding replaces non-ASCII characters with '?'.
            Dim writer As TextWriter = TextWriter.Synchronized(New StreamWriter(networkStream, asciiEncoding) With {.AutoFlush = True})
            Dim reader As New StreamReader(networkStream, asciiEncoding)

            ' The count is every entry in Form1.clusters, connected or not.
            writer.WriteLine($"Welcome to Cluster-TCI-Bridge (c ZENRIDOR) telnet server! You are connected to {Form1.clusters.Count} clusters. {Form1.TelnetOutputForwardTo} will handle create/send spot")
            ' Ask for the user's call
            Dim userCall As String = String.Empty
            If Not Form1.TelnetOutputNoLogin Then
                writer.WriteLine("Please enter your call: ")
                ' ReadLine returns Nothing if the peer disconnects and an empty string for a bare
                ' Enter; both are rejected by the next check.
                userCall = reader.ReadLine()

                If String.IsNullOrEmpty(userCall) Then
                    writer.WriteLine("No call entered. Connection closed.")
                    SyncLock connectedClients
                        connectedClients.Remove(tcpClient)
                    End SyncLock
                    ' This early exit happens before the inner Try, so no writer was registered
                    ' and only connectedClients needs cleaning.
                    tcpClient.Close()
                    Return
                End If
                isLogin = True
                SyncLock connectedClients
                    ' Storing the writer is what makes this client receive broadcasts. It is done
                    ' under the same lock SendMessageToClient holds while iterating.
                    clientWriters(tcpClient) = writer
                End SyncLock
                Logger.WriteDebug($"Telnet server: Client entered call: {userCall}", LogLevel.Info)
                writer.WriteLine($"Hello {userCall}! Type 'exit' or 'bye' to quit.")
                writer.WriteLine(BuildDxSpiderPrompt(userCall))
            Else
                ' No login required, use a default call
                isLogin = True
                SyncLock connectedClients
                    clientWriters(tcpClient) = writer
                End SyncLock
                ' BuildDxSpiderPrompt uppercases this placeholder, so the prompt reads "<NOLOGIN>
                ' de CTB ...".
                userCall = "<nologin>"
                writer.WriteLine(BuildDxSpiderPrompt(userCall))
            End If

            Try
                While True
                    ' Blocks until a full line arrives; Nothing means the remote side closed the
                    ' connection.
                    Dim message As String = reader.ReadLine()
                    If message IsNot Nothing Then
                        Logger.WriteDebug($"Telnet server: Client command user={userCall} endpoint={clientEndPoint}: {message}", LogLevel.DebugLevel)

                        ' The comparison is case-insensitive but untrimmed, so " exit" or "exit "
                        ' is not a quit command and goes to SendToCluster instead.
                        If message.ToLower() = "exit" OrElse message.ToLower() = "bye" Then
                            If connectedClients.Count = 0 Then
                                UpdateTelnetOutputColor(Color.White)
                            End If
                            Exit While
                        ElseIf SendToCluster(message, tcpClient, userCall, clientEndPoint) Then
                            writer.WriteLine($"Received: {message} Forwarding to: {Form1.TelnetOutputForwardTo}")
                        End If
                        writer.WriteLine(BuildDxSpiderPrompt(userCall))
                    Else
                        ' Client closed the connection
                        Exit While
                    End If
                End While
            Catch ioEx As IOException
                Logger.WriteDebug("Telnet server: Client disconnected (IOException): " & ioEx.Message, LogLevel.DebugLevel)
                If connectedClients.Count = 0 Then
                    UpdateTelnetOutputColor(Color.White)
                End If
            Catch objDispEx As ObjectDisposedException
                Logger.WriteDebug("Telnet server: Client disconnected (ObjectDisposedException): " & objDispEx.Message, LogLevel.DebugLevel)
                If connectedClients.Count = 0 Then
                    UpdateTelnetOutputColor(Color.White)
                End If
            Catch ex As Exception
                Logger.WriteDebug("Telnet server: Unexpected error: " & ex.ToString(), LogLevel.DebugLevel)
                If connectedClients.Count = 0 Then
                    UpdateTelnetOutputColor(Color.White)
                End If
            Finally
                ' Runs on every exit from the read loop: quit command, remote close or exception.
                ' It removes the client from all three collections in one locked step, then
                ' recolours the label from the remaining count.
                SyncLock connectedClients
                    connectedClients.Remove(tcpClient) ' Remove client from the list of connected clients
                    ve7ccFormatClients.Remove(tcpClient)
                    clientWriters.Remove(tcpClient)
                    If connectedClients.Count = 0 Then
                        UpdateTelnetOutputColor(Color.White)
                    Else
                        UpdateTelnetOutputColor(Color.LimeGreen)
                    End If
                End SyncLock
                ' Closed after the lock is released, so closing the socket never holds up
                ' broadcasting threads.
                tcpClient.Close()
            End Try
        Catch ex As Exception
            ' Reached when setup fails before the read loop, for example when reading the remote
            ' endpoint, opening the stream or writing the banner. The client is dropped from
            ' connectedClients and closed.
            Logger.WriteDebug("Telnet server: HandleClient Unexpected error: " & ex.ToString(), LogLevel.DebugLevel)
            Dim failedClient As TcpClient = TryCast(client, TcpClient)
            If failedClient IsNot Nothing Then
                SyncLock connectedClients
                    connectedClients.Remove(failedClient)
                End SyncLock
                failedClient.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Broadcasts one line to every logged-in, still-connected client. VE7CC clients get the CC11
    ''' conversion when it succeeds and the raw line otherwise.
    ''' </summary>
    Public Sub SendMessageToClient(ByVal message As String)
        Try
            Logger.WriteDebug($"Telnet server: outbound message queued: {message}", LogLevel.Trace)

            ' Send a message to connected clients
            SyncLock connectedClients
                ' These branches only log; the loop below still runs and simply writes nothing
                ' when no client has a writer.
                If connectedClients.Count = 0 Then
                    Logger.WriteDebug("Telnet server: outbound message skipped - no connected clients", LogLevel.Trace)
                ElseIf clientWriters.Count = 0 Then
                    Logger.WriteDebug($"Telnet server: outbound message waiting for login - connectedClients={connectedClients.Count}", LogLevel.Trace)
                End If
                For Each client As TcpClient In connectedClients
                    Dim writer As TextWriter = Nothing
                    ' Clients without a writer entry are still at the login prompt and are
                    ' skipped.
                    If client.Connected AndAlso clientWriters.TryGetValue(client, writer) Then
                        Try
                            Dim outboundMessage As String = message
                            If ve7ccFormatClients.Contains(client) Then
                                Dim ve7ccMessage As String = Nothing
                                ' If neither spot pattern matches, for example with an
                                ' announcement or talk line, the VE7CC client receives the line
                                ' unchanged.
                                If TryBuildVe7ccSpotMessage(message, ve7ccMessage) Then
                                    outboundMessage = ve7ccMessage
                                End If
                            End If
                            writer.WriteLine(outboundMessage)
                            Logger.WriteDebug($"Telnet server: Message sent: {outboundMessage}", LogLevel.Trace)
                        Catch ex As Exception
                            Logger.WriteDebug("Telnet server: Error on sending the message: " & ex.Message, LogLevel.Warn)
                            UpdateTelnetOutputColor(Color.Red)
                        End Try
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            Logger.WriteDebug("Telnet server: SendMessageToClient Error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ' Method to stop the server
    Public Sub StopServer()
        Try
            ' Cleared before listener.Stop so that when AcceptTcpClient throws, the accept loop
            ' sees False and ends.
            isRunning = False
            listener.Stop()
            SyncLock connectedClients
                For Each client As TcpClient In connectedClients
                    ' Closing a socket makes that client's blocked ReadLine throw. Its
                    ' HandleClient Finally then waits for this lock and removes an entry that is
                    ' already gone.
                    client.Close()
                Next
                ' clientWriters and ve7ccFormatClients are emptied by each client thread's own
                ' Finally, not here.
                connectedClients.Clear()
            End SyncLock
            Logger.WriteDebug("Telnet server: stopped.", LogLevel.Info)
            ' Label colours used in this class: white when running with no clients, lime green
            ' when clients are connected, red after an error, gray when stopped.
            UpdateTelnetOutputColor(Color.Gray)
        Catch ex As Exception
            Logger.WriteDebug("Telnet server: StopServer Error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ' Method to set the color of the lblTelnetOutput label
    Private Sub UpdateTelnetOutputColor(ByVal targetColor As Color)
        Try
            ' 1. Get the reference to the Form1 instance
            Dim form As Form1 = Form1.Current
            ' No form instance means nothing to update, for example very early or late in the
            ' application's lifetime.
            If form Is Nothing Then Return

            ' 2. Explicitly wait for the handle to be created (max 500ms).
            ' We check this to ensure Invoke/BeginInvoke is safe.
            For i As Integer = 0 To 9
                If form.lblTelnetOutput.IsHandleCreated Then Exit For
                System.Threading.Thread.Sleep(50)
            Next

            ' 3. Check if the form is ready
            If form.IsHandleCreated AndAlso Not form.IsDisposed AndAlso form.lblTelnetOutput.IsHandleCreated Then

                ' BeginInvoke queues the update without waiting. The lambda reads
                ' connectedClients.Count when the UI thread runs it, so the label shows the count
                ' at that moment, not at the time of the call.
                If form.InvokeRequired Then
                    ' Use BeginInvoke for non-blocking thread marshalling
                    form.BeginInvoke(Sub()
                                         ' Executes on the UI thread. Uses 'form' reference.
                                         form.lblTelnetOutput.Text = "Telnet output (" & connectedClients.Count & " clients)"
                                         form.lblTelnetOutput.ForeColor = targetColor
                                     End Sub)
                Else
                    ' Apply synchronously if already on the UI thread
                    form.lblTelnetOutput.Text = "Telnet output (" & connectedClients.Count & " clients)"
                    form.lblTelnetOutput.ForeColor = targetColor
                End If
            End If
        Catch ex As Exception
            ' CRITICAL: Suppress ALL exceptions here to prevent crashes 
            ' during shutdown or rapid disconnect events.
            Logger.WriteDebug("Telnet server: UpdateTelnetOutputColor: Error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub


    ' Method to handle cluster processing
    ' Returns True if the clusterManager processed the message or contains allowed sub-commands
    Private Function SendToCluster(ByVal txt As String,
                                   Optional ByVal sourceClient As TcpClient = Nothing,
                                   Optional ByVal sourceUser As String = "",
                                   Optional ByVal sourceEndPoint As String = "") As Boolean
        Try
            Logger.WriteDebug($"Telnet server: Cluster list contains {Form1.clusters.Count} elements.", LogLevel.Mem)
            ' The trimmed copy is used only for the checks; the original txt, with its spacing, is
            ' what gets forwarded to clusters.
            Dim command As String = txt.Trim()
            Dim clientInfo As String = FormatClientSourceInfo(sourceUser, sourceEndPoint)

            ' Checked first so set/ve7cc never reaches any cluster. Returning False suppresses the
            ' "Received" echo in HandleClient.
            If IsVe7ccFormatRequest(command) Then
                If sourceClient IsNot Nothing Then
                    SyncLock connectedClients
                        ve7ccFormatClients.Add(sourceClient)
                    End SyncLock
                End If

                Logger.WriteDebug($"Telnet server: detected VE7CC/HRD client format request '{command}' from {clientInfo}; upstream command suppressed",
                                  LogLevel.Info)
                Return False
            End If

            ' Only a new spot goes to a single node; for example "dx 14025 ABC1 cq" matches, while
            ' "DX DE ..." lines and any other command go to every connected cluster.
            If command.StartsWith("DX ", StringComparison.OrdinalIgnoreCase) _
                AndAlso Not command.StartsWith("DX DE", StringComparison.OrdinalIgnoreCase) Then

                ' User manually created a new spot, send it ONLY to the configured output node
                ' so the manual spot follows the same node as HRD/VE7CC-originated spots.
                Dim configuredForwardNode As String = Form1.TelnetOutputForwardTo
                Dim targetCluster As TelnetCluster = Nothing
                Dim usedFallbackCluster As Boolean = False

                If Not String.IsNullOrEmpty(configuredForwardNode) Then
                    ' A configured node is used only if it is currently connected and its
                    ' TelnetHost equals the configured text.
                    targetCluster = Form1.clusters.FirstOrDefault(Function(c) c.connected AndAlso c.TelnetHost = configuredForwardNode)
                End If

                If targetCluster Is Nothing Then
                    ' The fallback is the first connected cluster in list order.
                    targetCluster = Form1.clusters.FirstOrDefault(Function(c) c.connected)
                    ' Counts as a fallback only when a node was actually configured, so an empty
                    ' setting never produces the offline warning.
                    usedFallbackCluster = (targetCluster IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(configuredForwardNode))
                End If

                If targetCluster IsNot Nothing Then
                    If usedFallbackCluster Then
                        Logger.WriteDebug($"Telnet server: configured forward node '{configuredForwardNode}' is offline/unavailable; using fallback cluster {targetCluster.TelnetHost} for DX-Spot from {clientInfo} '{txt}'",
                                          LogLevel.Info)
                    End If
                    targetCluster.SendData(txt, True)
                    Logger.WriteDebug($"Telnet server: OUTGOING DX-Spot from {clientInfo} '{txt}' forwarded ONLY to {targetCluster.TelnetHost}", LogLevel.Info)
                Else
                    Logger.WriteDebug($"Telnet server: No connected cluster found for outgoing DX-Spot from {clientInfo} '{txt}'", LogLevel.Warn)
                    Return False
                End If
            Else
                ' Send the message to ALL connected clusters
                If Not Form1.clusters.Any(Function(c) c.connected) Then Return False
                For Each cluster In Form1.clusters
                    If cluster.connected Then ' Only send to connected clusters
                        cluster.SendData(txt, True)
                        Logger.WriteDebug($"Telnet server: Command from {clientInfo} '{txt}' sent to {cluster.TelnetHost}", LogLevel.DebugLevel)
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Logger.WriteDebug("Telnet server: SendToCluster: Error: " & ex.Message, LogLevel.Warn)
            Return False
        End Try
    End Function

    Private Function FormatClientSourceInfo(ByVal userCall As String, ByVal clientEndPoint As String) As String
        ' Empty or whitespace values become "unknown"; for example ("", "") gives "user=unknown
        ' endpoint=unknown".
        Dim normalizedUserCall As String = If(String.IsNullOrWhiteSpace(userCall), "unknown", userCall.Trim())
        Dim normalizedEndPoint As String = If(String.IsNullOrWhiteSpace(clientEndPoint), "unknown", clientEndPoint.Trim())
        Return $"user={normalizedUserCall} endpoint={normalizedEndPoint}"
    End Function

    Private Function BuildDxSpiderPrompt(ByVal userCall As String) As String
        ' The date uses "d-MMM-yyyy" with the invariant culture: no leading zero on the day and an
        ' English three-letter month. A time of 09:05 UTC becomes "0905Z" before " dxspider >".
        Dim normalizedCall As String = If(String.IsNullOrWhiteSpace(userCall), "UNKNOWN", userCall.Trim().ToUpperInvariant())
        Dim nowUtc As DateTime = DateTime.UtcNow
        Return $"{normalizedCall} de CTB {nowUtc.ToString("d-MMM-yyyy", CultureInfo.InvariantCulture)} {nowUtc.ToString("HHmm", CultureInfo.InvariantCulture)}Z dxspider >"
    End Function

    ''' <summary>
    ''' Accepts "set/ve7cc" in any case and with any whitespace around the slash, such as "SET /
    ''' VE7CC". It also accepts "set ve7cc", which the first test alone would reduce to "setve7cc"
    ''' and miss.
    ''' </summary>
    Private Function IsVe7ccFormatRequest(ByVal command As String) As Boolean
        If String.IsNullOrWhiteSpace(command) Then Return False

        Dim trimmed As String = command.Trim()
        Return Regex.Replace(trimmed, "\s+", "").Equals("set/ve7cc", StringComparison.OrdinalIgnoreCase) _
            OrElse Regex.IsMatch(trimmed, "^set\s+ve7cc$", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Tries two spot layouts in order. The first is the classic "DX de SPOTTER: FREQ CALL comment
    ''' HHMMZ" line; the second is a listing line "FREQ CALL D-MMM-YYYY HHMMZ comment
    ''' &lt;SPOTTER&gt;". It returns False, with ve7ccMessage left Nothing, when neither matches.
    ''' </summary>
    Private Function TryBuildVe7ccSpotMessage(ByVal rawMessage As String, ByRef ve7ccMessage As String) As Boolean
        ve7ccMessage = Nothing

        Dim freq As String = ""
        Dim dx As String = ""
        Dim spotDate As String = ""
        Dim spotTime As String = ""
        Dim comment As String = ""
        Dim spotter As String = ""

        ' Example: "DX de SP: 14025.0 DXC CW 599 1234Z" yields spotter "SP", freq "14025.0", dx
        ' "DXC", comment "CW 599" and time "1234". The spotter stops at the first colon, and the
        ' time must be the last token.
        Dim classicPattern As String = "^\s*DX de\s+(?<spotter>[^:]+):\s*(?<freq>\d+(?:\.\d+)?)\s+(?<dx>\S+)\s*(?<comment>.*?)\s+(?<time>\d{4})Z?\s*$"
        Dim classicMatch As Match = Regex.Match(rawMessage, classicPattern, RegexOptions.IgnoreCase)
        If classicMatch.Success Then
            spotter = classicMatch.Groups("spotter").Value.Trim()
            freq = classicMatch.Groups("freq").Value.Trim()
            dx = classicMatch.Groups("dx").Value.Trim()
            comment = classicMatch.Groups("comment").Value.Trim()
            ' The group holds only the four digits, so "1234" and "1234Z" both become "1234Z".
            spotTime = classicMatch.Groups("time").Value.Trim() & "Z"
            ' The classic line has no date, so the current UTC date is used.
            spotDate = DateTime.UtcNow.ToString("d-MMM-yyyy", CultureInfo.InvariantCulture)

            ve7ccMessage = BuildVe7ccSpotMessage(freq, dx, spotDate, spotTime, comment, spotter)
            Return True
        End If

        ' The spotter in angle brackets is optional; without it the spotter field is empty. The
        ' lazy comment group leaves a trailing "<...>" to the spotter group.
        Dim linePattern As String = "^\s*(?<freq>\d+(?:\.\d+)?)\s+(?<dx>\S+)\s+(?<date>\d{1,2}-[A-Za-z]{3}-\d{4})\s+(?<time>\d{4})Z?\s*(?<comment>.*?)(?:\s*<(?<spotter>[^>]+)>)?\s*$"
        Dim lineMatch As Match = Regex.Match(rawMessage, linePattern, RegexOptions.IgnoreCase)
        If lineMatch.Success Then
            freq = lineMatch.Groups("freq").Value.Trim()
            dx = lineMatch.Groups("dx").Value.Trim()
            spotDate = lineMatch.Groups("date").Value.Trim()
            spotTime = lineMatch.Groups("time").Value.Trim() & "Z"
            comment = lineMatch.Groups("comment").Value.Trim()
            spotter = lineMatch.Groups("spotter").Value.Trim()

            ve7ccMessage = BuildVe7ccSpotMessage(freq, dx, spotDate, spotTime, comment, spotter)
            Return True
        End If

        Return False
    End Function

    Private Function BuildVe7ccSpotMessage(ByVal freq As String,
                                           ByVal dx As String,
                                           ByVal spotDate As String,
                                           ByVal spotTime As String,
                                           ByVal comment As String,
                                           ByVal spotter As String) As String
        ' The node field carries the configured forward node, or "CTB" when none is set.
        Dim spotterNode As String = Form1.TelnetOutputForwardTo
        If String.IsNullOrWhiteSpace(spotterNode) Then
            spotterNode = "CTB"
        End If

        Dim dxCountry As String = "Unknown"
        Dim spotterCountry As String = "Unknown"
        Dim dxCqz As String = ""
        Dim dxItu As String = ""
        Dim spotterCqz As String = ""
        Dim spotterItu As String = ""
        Dim dxLocator As String = ""
        Dim spotterLocator As String = ""
        Dim relativeDistance As String = ""
        Dim relativeBearing As String = ""

        If Form1.CTYManager IsNot Nothing Then
            Dim dxInfo As CTYResolvedInfo = Form1.CTYManager.ResolveCallsign(dx)
            Dim spotterInfo As CTYResolvedInfo = Form1.CTYManager.ResolveCallsign(spotter)
            dxCountry = NormalizeVe7ccText(dxInfo.Country)
            spotterCountry = NormalizeVe7ccText(spotterInfo.Country)
            dxCqz = SafeZoneValue(dxInfo.CQZone)
            dxItu = SafeZoneValue(dxInfo.ITUZone)
            spotterCqz = SafeZoneValue(spotterInfo.CQZone)
            spotterItu = SafeZoneValue(spotterInfo.ITUZone)

            If HasValidLatLon(dxInfo.Latitude, dxInfo.Longitude) Then
                dxLocator = helper.LatLonToLocator(dxInfo.Latitude, dxInfo.Longitude)
                ' 999 marks an unset home position; distance and bearing then stay empty.
                If Form1.homelocatorLat <> 999 AndAlso Form1.homelocatorLon <> 999 Then
                    relativeDistance = helper.CalculateDistance(Form1.homelocatorLat, Form1.homelocatorLon, dxInfo.Latitude, dxInfo.Longitude).ToString(CultureInfo.InvariantCulture)
                    ' CInt rounds the azimuth to whole degrees, with halves going to the even
                    ' number.
                    relativeBearing = CInt(helper.CalculateAzimuth(Form1.homelocatorLat, Form1.homelocatorLon, dxInfo.Latitude, dxInfo.Longitude)).ToString(CultureInfo.InvariantCulture)
                End If
            End If
            If HasValidLatLon(spotterInfo.Latitude, spotterInfo.Longitude) Then
                spotterLocator = helper.LatLonToLocator(spotterInfo.Latitude, spotterInfo.Longitude)
            End If
        End If

        Dim normalizedComment As String = NormalizeVe7ccText(comment)
        Dim normalizedDate As String = spotDate
        ' The date field is sent with one leading space; a value that already starts with a space
        ' is left as is.
        If Not normalizedDate.StartsWith(" ") Then
            normalizedDate = " " & normalizedDate
        End If

        ' The order of these 20 positions is the layout a VE7CC client reads. The two fixed empty
        ' strings and any empty enrichment values still occupy their slots, so later fields keep
        ' their positions.
        Dim fields() As String = {
            "CC11",
            freq,
            dx,
            normalizedDate,
            spotTime,
            normalizedComment,
            spotter,
            relativeDistance,
            relativeBearing,
            spotterNode,
            dxCqz,
            dxItu,
            spotterCqz,
            spotterItu,
            "",
            "",
            dxCountry,
            spotterCountry,
            dxLocator,
            spotterLocator
        }

        ' Example with no CTY manager and no forward node: "CC11^14025.0^DXC^ <date>^1234Z^CW
        ' 599^SP^^^CTB^^^^^^^Unknown^Unknown^^^". The trailing caret is appended after the join.
        Return String.Join("^", fields) & "^"
    End Function

    ''' <summary>
    ''' (0, 0) is treated as a missing position; for example (0, 0) gives False while (51.5, 0)
    ''' gives True.
    ''' </summary>
    Private Function HasValidLatLon(ByVal lat As Double, ByVal lon As Double) As Boolean
        Return lat >= -90 AndAlso lat <= 90 AndAlso _
               lon >= -180 AndAlso lon <= 180 AndAlso _
               Not (lat = 0 AndAlso lon = 0)
    End Function

    ''' <summary>
    ''' Zero or negative zones are treated as unknown and sent as an empty field; 14 becomes "14".
    ''' </summary>
    Private Function SafeZoneValue(ByVal zone As Integer) As String
        If zone > 0 Then
            Return zone.ToString(CultureInfo.InvariantCulture)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Carets are replaced because "^" is the field separator; for example "a^b " becomes "a b",
    ''' and Nothing or whitespace becomes "".
    ''' </summary>
    Private Function NormalizeVe7ccText(ByVal value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If
        Return value.Replace("^", " ").Trim()
    End Function
End Class
