' Receives UDP datagrams on the address and port configured in Form1 and can forward each one
' unchanged to a pass-through target. Messages of the form AZ:<degrees> become the beam azimuth
' drawn on the map. startUDPListener creates the shared client and a cancellation source, then
' starts udpListenLoop, which keeps receiving until it is cancelled or its client is closed.
' stopUDPListener does both of those.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Text.RegularExpressions
Module UDPListener
    ''' <summary>
    ''' Public and shared with the loop, which clears it only if it still holds the loop's own
    ''' client.
    ''' </summary>
    Public RxUDPClient As UdpClient
    Private cts As CancellationTokenSource

    ' Starts the async UDP listener
    Public Sub startUDPListener()
        Logger.WriteDebug("UDPListener: startUDPListener", LogLevel.Info)
        Try
            Dim port As Integer = Form1.RxUDPPort
            Dim address As IPAddress = IPAddress.Parse(Form1.RxUDPIPStr)

            ' Binding fails if the address is invalid or the port is taken. The exception is then
            ' logged, and no loop is started.
            RxUDPClient = New UdpClient(New IPEndPoint(address, port))
            Logger.WriteDebug("UDPListener: startUDPListener run udplistener async on IP " & address.ToString & " on port " & port, LogLevel.Info)

            ' The loop below is started without Await. It runs up to its first ReceiveAsync, after
            ' which this Sub returns and receiving continues in later continuations.
            cts = New CancellationTokenSource()

            ' Start listening loop
            udpListenLoop(cts.Token)

        Catch ex As Exception
            Logger.WriteDebug("UDPListener: startUDPListener - EXCEPTION: " & ex.Message, LogLevel.Error)
        End Try
    End Sub

    Public Sub stopUDPListener()
        Try
            If cts IsNot Nothing Then
                ' Cancelling alone does not end a pending ReceiveAsync, which takes no token.
                ' Closing the client next is what ends the wait, and the loop reports it in its
                ' ObjectDisposedException handler.
                cts.Cancel()
                cts.Dispose() ' Release resources
                cts = Nothing
            End If

            If RxUDPClient IsNot Nothing Then
                RxUDPClient.Close()
                RxUDPClient = Nothing
            End If

            Logger.WriteDebug("UDPListener: stopUDPListener completed", LogLevel.Info)
        Catch ex As Exception
            Logger.WriteDebug("UDPListener: stopUDPListener exception - " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' When pass-through is enabled, the raw datagram is forwarded before trimming or parsing,
    ''' whatever its content.
    ''' </summary>
    Public Sub ParseReceivedUDP(data As String)
        If Form1.PassThruUDPEnabled Then
            UDPSend.SendPSTRedirect(data)
        End If
        Dim cleanData As String = data.Trim()
        Logger.WriteDebug("UDPListener: ParseReceivedUDP received data=<" & cleanData & ">", LogLevel.DebugLevel)

        Try
            ' The whole trimmed text must be AZ: followed by one to three digits. For example,
            ' "AZ:045\r\n" trims and matches as 45, while "AZ:-5" or "AZ:45 deg" does not match.
            Dim match = System.Text.RegularExpressions.Regex.Match(cleanData, "^AZ:(\d{1,3})$")
            If match.Success Then
                Dim azimuth As Integer = Integer.Parse(match.Groups(1).Value)
                Logger.WriteDebug("UDPListener: ParseReceivedUDP MATCH value=" & azimuth, LogLevel.DebugLevel)

                ' "AZ:999" matches the pattern but is dropped here, because only 0 to 360 is
                ' accepted.
                If azimuth >= 0 AndAlso azimuth <= 360 Then
                    ' Loop continuations may run off the UI thread, so the form field and map
                    ' redraw are marshalled to it with BeginInvoke.
                    If Form1.InvokeRequired Then
                        Form1.BeginInvoke(Sub()
                                              Form1.beamAzimuth = azimuth
                                              If Map.Visible Then
                                                  Map.Invalidate()
                                              End If
                                          End Sub)
                    Else
                        Form1.beamAzimuth = azimuth
                        If Map.Visible Then
                            Map.Invalidate()
                        End If
                    End If
                End If
            Else
                Logger.WriteDebug("UDPListener: ParseReceivedUDP NO MATCH", LogLevel.DebugLevel)
            End If
        Catch ex As Exception
            Logger.WriteDebug("UDPListener: ParseReceivedUDP exception! ex=" & ex.Message, LogLevel.DebugLevel)
        End Try
    End Sub


    ' Async loop with cancellation support
    Private Async Function udpListenLoop(token As CancellationToken) As Task
        Dim client As UdpClient = RxUDPClient
        Try
            Do While Not token.IsCancellationRequested
                ' The token is checked only between datagrams, so a cancel takes effect after the
                ' next receive completes or the client is closed.
                Dim receivedResults As UdpReceiveResult = Await client.ReceiveAsync()
                ' The ASCII decoding turns any byte above 127 into '?'.
                Dim data As String = Encoding.ASCII.GetString(receivedResults.Buffer)
                Logger.WriteDebug("UDPListener: udplistener received data", LogLevel.DebugLevel)
                ParseReceivedUDP(data)
            Loop
        Catch ex As OperationCanceledException
            Logger.WriteDebug("UDPListener: udpListener canceled", LogLevel.Info)
        Catch ex As ObjectDisposedException
            ' Closing the client on shutdown raises this same exception, so the flag decides
            ' whether it is logged as routine or as a warning.
            Dim shuttingDown As Boolean = Form1.isShuttingDown
            If shuttingDown Then
                Logger.WriteDebug("UDPListener: ReceiveAsync aborted due to shutdown", LogLevel.Info)
            Else
                Logger.WriteDebug("UDPListener: ObjectDisposedException outside shutdown - " & ex.Message, LogLevel.Warn)
            End If
        Catch ex As Exception
            Logger.WriteDebug("UDPListener: udpListener exception - " & ex.Message, LogLevel.Error)
        Finally
            ' However the loop ends, its own client is closed, and the shared field is set to Nothing
            ' if it still refers to that client, so listening resumes only through another startUDPListener.
            If client IsNot Nothing Then
                client.Close()
                If RxUDPClient Is client Then
                    RxUDPClient = Nothing
                End If
            End If
        End Try

    End Function
End Module
