' Stands in for a real DX cluster node (the telnet server that DX spotters log in to), which can't be had here.
' Start: mono out/stubs/DxClusterNode.exe <port> [CALL=password ...]   (listens on 127.0.0.1:<port> only; 7300 when no port
' is given). A client gets "login: ", sends its call and is greeted with "Hello <call>, ...". A call given with a password on
' the command line is asked "password: " first; a wrong one gets "Sorry, wrong password" and is disconnected.
' Then, from any logged-in client:
'   DX <freq> <call> <comment>  (or DX <call> <freq> <comment>)  goes to every client as a "DX de <user>:" spot line
'   sh/dx, sh/dx/N, sh/dx N     the last N (10) spots relayed, newest first, in the sh/dx answer layout
'   WWV SFI=n,A=n,K=n,<text>    goes to every client as a "WWV de" line; sh/wwv [N] lists the last N (10)
'   set/...                     accepted and ignored;  bye / quit ends the session
' Lines go out in the fixed-column layout of DX cluster nodes and end with CRLF. Nothing is canned: it only
' tells what its clients sent it.
Module DxClusterNode
    Private Const NodeCall As String = "NODE-1"
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly Clients As New List(Of StreamWriter)
    Private ReadOnly SpotHistory As New List(Of String)  ' sh/dx answer lines, oldest first
    Private ReadOnly WwvHistory As New List(Of String)   ' sh/wwv answer lines, oldest first
    Private ReadOnly Passwords As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, Integer.Parse(args(0)), 7300))
        For Each a In args.Skip(1).Where(Function(x) x.Contains("=")) : Passwords(a.Split("="c)(0)) = a.Substring(a.IndexOf("="c) + 1) : Next
        listener.Start()
        Console.WriteLine($"DX cluster node stand-in {NodeCall} listening on {listener.LocalEndpoint}")
        Do
            Dim tcp = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(tcp)) With {.IsBackground = True}.Start()
        Loop
    End Sub

    Private Sub Serve(tcp As TcpClient)
        Dim w As New StreamWriter(tcp.GetStream(), Encoding.ASCII) With {.AutoFlush = True}
        Dim r As New StreamReader(tcp.GetStream(), Encoding.ASCII)
        Dim user = ""
        Try
            Do While user = ""
                w.Write("login: ")
                user = r.ReadLine()?.Trim().ToUpperInvariant()
                If user Is Nothing Then Return
            Loop
            If Passwords.ContainsKey(user) Then
                w.Write("password: ")
                If If(r.ReadLine(), "").Trim() <> Passwords(user) Then Send(w, "Sorry, wrong password") : Console.WriteLine($"{user} refused: wrong password") : user = "" : Return
            End If
            SyncLock Clients
                Send(w, $"Hello {user}, this is {NodeCall}, a stand-in DX cluster node. {Clients.Count} other user(s) on.")
                Clients.Add(w)
            End SyncLock
            Console.WriteLine($"{user} logged in from {tcp.Client.RemoteEndPoint}")
            Do
                Dim line = r.ReadLine()
                If line Is Nothing Then Exit Do
                line = line.Trim()
                Dim m = Regex.Match(line, "^DX\s+(\S+)\s+(\S+)\s*(.*)$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim dx = m.Groups(2).Value, freq As Double
                    If Not Double.TryParse(m.Groups(1).Value, NumberStyles.Float, Inv, freq) Then
                        If Not Double.TryParse(dx, NumberStyles.Float, Inv, freq) Then Send(w, "Error - usage: DX <freq> <call> <comment>") : Continue Do
                        dx = m.Groups(1).Value
                    End If
                    Spot(user, freq, dx.ToUpperInvariant(), m.Groups(3).Value)
                    Continue Do
                End If
                m = Regex.Match(line, "^WWV\s+SFI\s*=\s*(\d+)\s*,\s*A\s*=\s*(\d+)\s*,\s*K\s*=\s*(\d+)\s*,?\s*(.*)$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim t = DateTime.UtcNow, sfi = m.Groups(1).Value, a = m.Groups(2).Value, k = m.Groups(3).Value, text = m.Groups(4).Value.Trim()
                    SyncLock WwvHistory
                        WwvHistory.Add(t.ToString("d-MMM-yyyy", Inv).PadLeft(11) & t.Hour.ToString().PadLeft(5) & sfi.PadLeft(6) & a.PadLeft(4) & k.PadLeft(4) & " " & text.PadRight(38) & " <" & user & ">")
                    End SyncLock
                    Broadcast($"WWV de {user} <{t:HH}>:   SFI={sfi}, A={a}, K={k}, {text}")
                    Continue Do
                End If
                m = Regex.Match(line, "^SH(?:OW)?/(DX|WWV)(?:/|\s+)?(\d*)$", RegexOptions.IgnoreCase)
                If m.Success Then
                    Dim wwv = m.Groups(1).Value.ToUpperInvariant() = "WWV", hist = If(wwv, WwvHistory, SpotHistory), answer As String()
                    SyncLock hist
                        answer = hist.AsEnumerable().Reverse().Take(If(m.Groups(2).Value = "", 10, CInt(m.Groups(2).Value))).ToArray()
                    End SyncLock
                    If wwv Then Send(w, "Date        Hour   SFI   A   K Forecast                               Logger")
                    For Each a In answer : Send(w, a) : Next
                ElseIf Regex.IsMatch(line, "^(BYE|QUIT)$", RegexOptions.IgnoreCase) Then
                    Send(w, $"73 de {NodeCall}")
                    Exit Do
                ElseIf line <> "" AndAlso Not line.StartsWith("set/", StringComparison.OrdinalIgnoreCase) Then
                    Send(w, $"Sorry, command '{line}' not known here")
                End If
            Loop
        Catch ex As IOException
        Finally
            SyncLock Clients
                Clients.Remove(w)
            End SyncLock
            tcp.Close()
            If user <> "" Then Console.WriteLine($"{user} logged out")
        End Try
    End Sub

    ''' <summary>Relays a spot to every client as "DX de" line (freq right-aligned to column 24, call 12 wide,
    ''' comment 30 wide, then HHMMZ) and keeps it for sh/dx ("freq  call  d-Mon-yyyy HHMMZ comment  &lt;spotter&gt;").</summary>
    Private Sub Spot(user As String, freq As Double, dx As String, comment As String)
        Dim t = DateTime.UtcNow, f = freq.ToString("0.0", Inv), c = Left(comment.Trim(), 30).PadRight(30)
        Dim head = $"DX de {user}:"
        SyncLock SpotHistory
            SpotHistory.Add(f.PadLeft(9) & "  " & dx.PadRight(13) & " " & t.ToString("d-MMM-yyyy", Inv).PadLeft(11) & " " & t.ToString("HHmm") & "Z " & c & " <" & user & ">")
        End SyncLock
        Broadcast(head.PadRight(Math.Max(head.Length + 1, 24 - f.Length)) & f & "  " & dx.PadRight(12) & " " & c & " " & t.ToString("HHmm") & "Z")
    End Sub

    Private Sub Broadcast(text As String)
        Console.WriteLine(text)
        Dim all As StreamWriter()
        SyncLock Clients
            all = Clients.ToArray()
        End SyncLock
        For Each c In all : Send(c, text) : Next
    End Sub

    Private Sub Send(w As StreamWriter, text As String)
        Try
            SyncLock w
                w.Write(text & vbCrLf) ' one write, so a line goes out whole
            End SyncLock
        Catch ex As Exception ' a client that went away is dropped by its own reader thread
        End Try
    End Sub
End Module
