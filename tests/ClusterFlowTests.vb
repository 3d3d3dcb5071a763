Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports Cluster_TCI_Bridge

''' <summary>
''' 002 run from its own start in a temp copy of out/ (INI, all.adi and cty.dat beside the exe), pointed at two stand-in
''' nodes on loopback: one it logs in to, one that wants a password the INI has wrong. Relay server and UDP out are on.
''' A WWV report is on the node before the program starts, so its sh/wwv at login gets it.
''' </summary>
Public Class ClusterFlowFixture
    Inherits ProgramFolderFixture
    Public Const NodePort As Integer = 17380, PwNodePort As Integer = 17381, RelayPort As Integer = 17382, UdpPort As Integer = 17383
    Public ReadOnly Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, UdpPort))
    Public ReadOnly PwNodeOut As New StringBuilder()
    Public ReadOnly HasPulse As Boolean = File.Exists("/usr/bin/pulseaudio")

    Public Sub New()
        MyBase.New("ctbflow-")
        File.WriteAllText(Path.Combine(Folder, "all.adi"), "<EOH>" & vbLf & "<CALL:5>SP3XY <BAND:3>20M <MODE:2>CW <QSO_DATE:8>20250101 <TIME_ON:4>1200 <EOR>" & vbLf)
        File.WriteAllText(Path.Combine(Folder, "Cluster-TCI-Bridge.ini"), String.Join(vbCrLf,
            "[General]", "RadioType=None", "[Misc]", "Debug=1", "LogLevel=Extended", "TelnetUser=DL1ABC",
            "[Telnet]", "Auto=1", "Host=127.0.0.1", $"Port={NodePort}", "User=DL1ABC", "SendSHDX=1",
            "[Telnet1]", "Auto=1", "Host=127.0.0.1", $"Port={PwNodePort}", "User=DL1ABC", "Password=" & Encryptor.Encrypt("wrong", "zenridor"),
            "[TelnetOutput]", "Enabled=1", "IP=127.0.0.1", $"Port={RelayPort}", "ForwardTo=127.0.0.1",
            "[UDP]", "Enabled=1", "IP=127.0.0.1", $"Port={UdpPort}", "SendAll=1",
            "[Alarm]", "DXCC=1", "Band=1", "BandMode=1", "Notify=1", "Type=no", "[TTS]", "Enabled=1", "[QSOImport]", "Type=adif", ""))
        Dim node = Path.Combine(outDir, "stubs", "DxClusterNode.exe")
        Start(node, NodePort.ToString())
        Start(node, PwNodePort & " DL1ABC=secret", PwNodeOut)
        If HasPulse Then Start("/usr/bin/pulseaudio", "-n --daemonize=no --exit-idle-time=-1 -L module-null-sink -L module-native-protocol-unix")
        Dim spotter = NodeClient.Login(NodePort, "SP2WX")
        spotter.Send("WWV SFI=123,A=7,K=3,No Storms") : spotter.Expect("WWV de SP2WX")
        spotter.Close()
        Start(Path.Combine(Folder, "Cluster-TCI-Bridge.exe"), "")
        Wait(Function() Ini().Contains("LastConnectionState=success"), 30)
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        Udp.Close()
    End Sub
End Class

''' <summary>A telnet client of a node or of the program's relay server, reading lines as they come.</summary>
Public Class NodeClient
    Private ReadOnly tcp As TcpClient, w As StreamWriter
    Private ReadOnly seen As New StringBuilder()

    Public Sub New(port As Integer)
        tcp = New TcpClient("127.0.0.1", port)
        w = New StreamWriter(tcp.GetStream(), Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
        Dim s = tcp.GetStream()
        Call New Thread(Sub()
                            Dim buf(4095) As Byte, n As Integer
                            Try
                                Do
                                    n = s.Read(buf, 0, buf.Length)
                                    If n <= 0 Then Exit Do
                                    SyncLock seen : seen.Append(Encoding.ASCII.GetString(buf, 0, n)) : End SyncLock
                                Loop
                            Catch
                            End Try
                        End Sub) With {.IsBackground = True}.Start()
    End Sub

    Public Shared Function Login(port As Integer, callsign As String) As NodeClient
        Dim c As New NodeClient(port)
        c.Expect("login:") : c.Send(callsign) : c.Expect("Hello")
        Return c
    End Function

    Public Sub Send(line As String)
        w.WriteLine(line)
    End Sub

    Public ReadOnly Property Text As String
        Get
            SyncLock seen : Return seen.ToString() : End SyncLock
        End Get
    End Property

    ''' <summary>Waits for a pattern in what came in so far and returns the text from the match on.</summary>
    Public Function Expect(pattern As String, Optional seconds As Integer = 10) As String
        Dim m As Match = Nothing
        ClusterFlowFixture.Wait(Function()
                                    m = Regex.Match(Text, pattern)
                                    Return m.Success
                                End Function, seconds)
        Return Text.Substring(m.Index)
    End Function

    Public Sub Close()
        tcp.Close()
    End Sub
End Class

''' <summary>The spots flow of 002 from a stand-in cluster node, one test per job. Spots other than the alert test's are
''' on a band/mode of a country all.adi has worked, so only that one is spoken (the announcer keeps 6 s between texts).</summary>
Public Class ClusterFlowTests
    Implements IClassFixture(Of ClusterFlowFixture)
    Private ReadOnly fx As ClusterFlowFixture

    Public Sub New(fixture As ClusterFlowFixture)
        fx = fixture
    End Sub

    <Fact>
    Public Sub ClusterLogsInAndAWrongPasswordIsRefused()
        Assert.Matches("(?s)\[Telnet\][^\[]*LastConnectionState=success", fx.Ini())
        ClusterFlowFixture.Wait(Function() fx.PwNodeOut.ToString().Contains("DL1ABC refused: wrong password"), 30)
        ClusterFlowFixture.Wait(Function() Regex.IsMatch(fx.Ini(), "(?s)\[Telnet1\][^\[]*LastConnectionState=error login"), 15)
        ' sh/dx/100 at login (SendSHDX=1) and sh/wwv: the WWV report posted before the start fills SunWeather
        ClusterFlowFixture.Wait(Function() fx.Log().Contains("SendData()=sh/dx/100"), 10)
        ClusterFlowFixture.Wait(Function() fx.Log().Contains("Updated SunWeather: Date=") AndAlso fx.Log().Contains("SFI=123, A=7, K=3, Forecast=No Storms"), 10)
    End Sub

    <Fact>
    Public Sub SpotReachesTheGridAndGoesOutAsUdp()
        Dim spotter = NodeClient.Login(ClusterFlowFixture.NodePort, "SP2GR")
        spotter.Send("DX 14033.0 SP9GRD grid & test")
        Dim xml = ""
        Do Until xml.Contains("<dxcall>SP9GRD</dxcall>")
            Dim got = fx.Udp.ReceiveAsync()
            Assert.True(got.Wait(10000), "no UDP datagram")
            xml = Encoding.UTF8.GetString(got.Result.Buffer)
        Loop
        Assert.Contains("<dxcall>SP9GRD</dxcall>", xml)
        Assert.Contains("<spottercall>SP2GR</spottercall>", xml)
        ' The comment's "&" is escaped, so the datagram is well-formed XML.
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xml)
        Assert.Equal("grid & test", doc.SelectSingleNode("/spot/comment").InnerText.Trim())
        ' On a comma-decimal Windows the frequency still goes out with a point.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim toXml = GetType(Form1).Assembly.GetType("Cluster_TCI_Bridge.helper").GetMethod("GetXMLForUDP")
            Assert.Contains("<frequency>7012.5</frequency>", CStr(toXml.Invoke(Nothing, {"SP9GRD", 7012.5, "CW", "40m", "1200Z", "SP2GR", ""})))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ClusterFlowFixture.Wait(Function() fx.Log().Contains("add2grid=True dx=SP9GRD"), 10)
        ClusterFlowFixture.Wait(Function() Regex.IsMatch(fx.Log(), "FlushPendingSpotEntries ENTER"), 10)
        spotter.Close()
    End Sub

    <Fact>
    Public Sub NewDxccSpotRaisesAlertAndIsSpoken()
        Dim spotter = NodeClient.Login(ClusterFlowFixture.NodePort, "SP2AL")
        spotter.Send("DX 21011.0 ZL1ALR cw")
        ClusterFlowFixture.Wait(Function() fx.Log().Contains("QSO-Log-Check: DX=ZL1ALR"), 10)
        Dim afterSpot = Function() fx.Log().Substring(fx.Log().IndexOf("QSO-Log-Check: DX=ZL1ALR"))
        Assert.Contains("isNewOne=True", afterSpot())
        ClusterFlowFixture.Wait(Function() afterSpot().Contains("SpotSpeechAnnouncer: speaking New one. Zulu Lima One Alpha Lima Romeo."), 30)
        ' with a sound server espeak-ng really plays it: the voice stand-in reports espeak-ng's errors as a failed speak
        If fx.HasPulse Then
            Threading.Thread.Sleep(4000)
            Assert.DoesNotContain("speak failed", afterSpot())
        End If
        spotter.Close()
    End Sub

    <Fact>
    Public Sub RelayClientGetsSpotsAndCc11AndForwardsItsDxLine()
        Dim relay As New NodeClient(ClusterFlowFixture.RelayPort)
        relay.Expect("Please enter your call") : relay.Send("DL2REL") : relay.Expect("Hello DL2REL")
        ' A second client still at the call prompt is not logged in and gets no spots.
        Dim waiting As New NodeClient(ClusterFlowFixture.RelayPort)
        waiting.Expect("Please enter your call")
        Dim spotter = NodeClient.Login(ClusterFlowFixture.NodePort, "SP2RL")
        spotter.Send("DX 14021.0 SP9RLA relay one")
        relay.Expect("DX de SP2RL:\s+14021\.0\s+SP9RLA\s+relay one")
        relay.Send("set/ve7cc")
        spotter.Send("DX 14015.0 SP9RLB relay two")
        relay.Expect("CC11\^14015\.0\^SP9RLB\^.*\^SP2RL\^")
        Assert.DoesNotContain("SP9RL", waiting.Text)
        waiting.Close()
        relay.Send("DX 14007.0 SP9FWD forwarded")
        spotter.Expect("DX de DL1ABC:\s+14007\.0\s+SP9FWD\s+forwarded")
        relay.Close() : spotter.Close()
    End Sub

    ''' <summary>In-process: a TelnetCluster as Form1 joins it (Form1.clusters), started and logged in.</summary>
    Private Function InProcessCluster(port As Integer, user As String, number As Integer) As TelnetCluster
        Dim forms = GetType(Form1).Assembly.GetType("Cluster_TCI_Bridge.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        CType(forms.GetType().GetProperty("Form1").GetValue(forms), Form1).inifile = Path.Combine(fx.Folder, "inproc.ini")
        Dim c As New TelnetCluster("127.0.0.1", port, user, "", False, number)
        Form1.clusters = New List(Of TelnetCluster) From {c}
        ' Started from the UI thread, as in the program: its continuations come back to this thread's Form1.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        c.Start()
        ClusterFlowFixture.Wait(Function() c.connected AndAlso c.TelnetStatusTxt = "connected", 10)
        Return c
    End Function

    <Fact>
    Public Sub SendSpotDialogAndStopButtonActOnTheirCluster()
        ' Driven through the send spot dialog.
        Dim c = InProcessCluster(ClusterFlowFixture.NodePort, "DL3SND", 5)
        Dim spotter = NodeClient.Login(ClusterFlowFixture.NodePort, "SP2SS")
        Using f As New sendspot() With {.cluster = c}
            f.Show()
            f.Controls.Find("tbCallsign", True)(0).Text = "SP9SND"
            f.Controls.Find("tbFreq", True)(0).Text = "14018,5"
            f.Controls.Find("tbComment", True)(0).Text = "from sendspot"
            CType(f.Controls.Find("Button1", True)(0), Button).PerformClick()
        End Using
        spotter.Expect("DX de DL3SND:\s+14018\.5\s+SP9SND\s+from sendspot")
        c.StopTelnetManual()
        Assert.Equal("stopped", c.TelnetStatusTxt)
        Assert.False(c.connected)
        Assert.Matches("(?s)\[Telnet5\][^\[]*LastConnectionState=success", File.ReadAllText(Path.Combine(fx.Folder, "inproc.ini")))
        spotter.Close()
    End Sub

    <Fact>
    Public Sub SpotLineSplitAcrossTwoReadsIsTaken()
        ' A node of this test's own whose spot line comes in two TCP segments.
        Dim node As New TcpListener(IPAddress.Loopback, 0)
        node.Start()
        Dim login = Task.Run(Function()
                                 Dim s = node.AcceptTcpClient().GetStream()
                                 Dim nw As New StreamWriter(s, Encoding.ASCII) With {.AutoFlush = True}
                                 nw.Write("login: ")
                                 Call New StreamReader(s, Encoding.ASCII).ReadLine()
                                 nw.Write("Hello DL3SPL" & vbCrLf)
                                 Return nw
                             End Function)
        Dim c = InProcessCluster(CType(node.LocalEndpoint, IPEndPoint).Port, "DL3SPL", 6)
        Dim w = login.Result
        w.Write("DX de SP2SPL:    14012.0  SP9ONE       whole line                     1200Z" & vbCrLf)
        ClusterFlowFixture.Wait(Function() c.SpotCount = 1, 10)
        w.Write("DX de SP2SPL:    14013.0  SP9TWO       split")
        ' The cluster reads the first part on its own (this thread runs its continuations while it waits).
        Dim partTwoAt = Date.Now.AddSeconds(1)
        ClusterFlowFixture.Wait(Function() Date.Now > partTwoAt, 5)
        w.Write(" line                     1201Z" & vbCrLf)
        ClusterFlowFixture.Wait(Function() c.SpotCount = 2, 10)
        c.StopTelnetManual()
        node.Stop()
    End Sub
End Class
