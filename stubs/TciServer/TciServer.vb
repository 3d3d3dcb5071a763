' Stands in for the TCI server of an SDR program (TCI: its websocket text protocol, commands "name:arg,arg;"), which can't be had here.
' The websocket side is the served package deniszykov.WebSocketListener (Mono's HttpListener has no websocket support).
' Start: mono out/stubs/TciServer.exe <port>      (ws://127.0.0.1:<port>/ on loopback only; 50001 when no port is given)
' On connect a client gets protocol:, device:, vfo:<rx>,<ch>,<Hz>; for receivers 0-1 / channels 0-1, modulation:<rx>,<mode>; and ready;
' From clients it applies, as a radio would, and sends the new state to every client:
'   VFO:<rx>,<ch>,<Hz>;   MODULATION:<rx>,<mode>;   spot_simulate_click:<call>,<Hz>; (tunes VFO 0,0 and reports clicked_on_spot:)
'   SPOT:<call>,<mode>,<Hz>,<ARGB>,<comment>; is kept (one per call); other commands are printed and ignored.
' Stdin, as "the radio": vfo <rx> <ch> <Hz> | mode <rx> <mode> | click <call> <Hz> (clicked_on_spot:<call>,<Hz>;) | spots
' Stdout, one line each: "RX <command>;" for every command received, "TX <message>" for every message sent,
' "CONNECT <endpoint>" / "DISCONNECT <endpoint>", "KEPT <spot>" for each kept spot on "spots".
Module TciServer
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly State As New Object()                       ' guards the radio state, Clients and the order of messages
    Private ReadOnly Clients As New List(Of WebSocket)
    Private ReadOnly Vfo(,) As Long = {{14074000, 14076000}, {7074000, 7076000}} ' Hz by receiver, channel
    Private ReadOnly Modes() As String = {"usb", "lsb"}
    Private ReadOnly Spots As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args() As String)
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 50001)
        Dim options As New WebSocketListenerOptions()
        options.Standards.Add(New WebSocketFactoryRfc6455())
        Dim listener As New WebSocketListener(New IPEndPoint(IPAddress.Loopback, port), options)
        listener.StartAsync().Wait()
        Console.WriteLine($"TCI server stand-in listening on ws://127.0.0.1:{port}/")
        Call New Thread(AddressOf ReadConsole) With {.IsBackground = True}.Start()
        Do
            Dim ws = listener.AcceptWebSocketAsync(CancellationToken.None).Result
            If ws IsNot Nothing Then Task.Run(Function() Serve(ws))
        Loop
    End Sub

    Private Async Function Serve(ws As WebSocket) As Task
        Dim who = ws.RemoteEndpoint.ToString()
        Console.WriteLine("CONNECT " & who)
        SyncLock State
            Send("protocol:TciServer,1.9;", ws)
            Send("device:TciServer;", ws)
            For rx = 0 To 1
                For ch = 0 To 1
                    Send($"vfo:{rx},{ch},{Vfo(rx, ch)};", ws)
                Next
                Send($"modulation:{rx},{Modes(rx)};", ws)
            Next
            Send("ready;", ws)
            Clients.Add(ws)
        End SyncLock
        Try
            Do
                Dim msg = Await WebSocketStringExtensions.ReadStringAsync(ws, CancellationToken.None)
                If msg Is Nothing Then Exit Do                  ' closed by the client
                For Each cmd In msg.Split(";"c)
                    If cmd.Trim() <> "" Then Apply(cmd.Trim())
                Next
            Loop
            SyncLock ws
                ws.CloseAsync().Wait()                          ' answers the client's close
            End SyncLock
        Catch
        End Try
        SyncLock State
            Clients.Remove(ws)
        End SyncLock
        ws.Dispose()
        Console.WriteLine("DISCONNECT " & who)
    End Function

    ' One command from a client, without its ';'.
    Private Sub Apply(cmd As String)
        Console.WriteLine($"RX {cmd};")
        Dim i = cmd.IndexOf(":"c)
        If i < 0 Then Return
        Dim a = cmd.Substring(i + 1).Split(","c).Select(Function(s) s.Trim()).ToArray()
        Dim rx, ch As Integer, hz As Long
        Select Case cmd.Substring(0, i).Trim().ToLowerInvariant()
            Case "spot"
                If a.Length >= 5 AndAlso a(0) <> "" Then SyncLock State : Spots(a(0)) = cmd & ";" : End SyncLock
            Case "vfo"
                If a.Length = 3 AndAlso Idx(a(0), rx) AndAlso Idx(a(1), ch) AndAlso ToHz(a(2), hz) Then SetVfo(rx, ch, hz)
            Case "modulation"
                If a.Length = 2 AndAlso Idx(a(0), rx) AndAlso a(1) <> "" Then SetMode(rx, a(1))
            Case "spot_simulate_click"
                If a.Length = 2 AndAlso a(0) <> "" AndAlso ToHz(a(1), hz) Then Click(a(0), hz)
        End Select
    End Sub

    Private Sub ReadConsole()
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then Return
            Dim a = line.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
            Dim rx, ch As Integer, hz As Long
            If a.Length = 4 AndAlso a(0) = "vfo" AndAlso Idx(a(1), rx) AndAlso Idx(a(2), ch) AndAlso ToHz(a(3), hz) Then
                SetVfo(rx, ch, hz)
            ElseIf a.Length = 3 AndAlso a(0) = "mode" AndAlso Idx(a(1), rx) Then
                SetMode(rx, a(2))
            ElseIf a.Length = 3 AndAlso a(0) = "click" AndAlso ToHz(a(2), hz) Then
                Click(a(1), hz)
            ElseIf a.Length = 1 AndAlso a(0) = "spots" Then
                SyncLock State
                    For Each s In Spots.Values : Console.WriteLine("KEPT " & s) : Next
                End SyncLock
            ElseIf a.Length > 0 Then
                Console.WriteLine("? vfo <rx> <ch> <Hz> | mode <rx> <mode> | click <call> <Hz> | spots")
            End If
        Loop
    End Sub

    Private Sub SetVfo(rx As Integer, ch As Integer, hz As Long)
        SyncLock State
            Vfo(rx, ch) = hz
            Send($"vfo:{rx},{ch},{hz};")
        End SyncLock
    End Sub

    Private Sub SetMode(rx As Integer, mode As String)
        SyncLock State
            Modes(rx) = mode.ToLowerInvariant()
            Send($"modulation:{rx},{Modes(rx)};")
        End SyncLock
    End Sub

    ' A click on a spot tunes receiver 0 there and is reported to every client.
    Private Sub Click(dx As String, hz As Long)
        SyncLock State
            SetVfo(0, 0, hz)
            Send($"clicked_on_spot:{dx},{hz};")
        End SyncLock
    End Sub

    Private Function Idx(s As String, ByRef n As Integer) As Boolean
        Return Integer.TryParse(s, NumberStyles.Integer, Inv, n) AndAlso n >= 0 AndAlso n <= 1
    End Function

    Private Function ToHz(s As String, ByRef hz As Long) As Boolean
        Dim d As Double
        If Not Double.TryParse(s, NumberStyles.Float, Inv, d) OrElse d <= 0 Then Return False
        hz = CLng(Math.Round(d))
        Return True
    End Function

    ' Sends one message to one client, or to all of them.
    Private Sub Send(text As String, Optional toWs As WebSocket = Nothing)
        Console.WriteLine("TX " & text)
        For Each ws In If(toWs Is Nothing, Clients.ToArray(), {toWs})
            Try
                SyncLock ws
                    WebSocketStringExtensions.WriteStringAsync(ws, text, CancellationToken.None).Wait()
                End SyncLock
            Catch
            End Try
        Next
    End Sub
End Module
