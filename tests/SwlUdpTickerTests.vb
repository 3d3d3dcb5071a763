Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' 002 run from its own start in a temp copy of out/ with a hand-made EiBi swl.csv, pointed at the stand-in TCI server;
''' the SWL window opens at start (Autostart), the ticker is on, the UDP listener, pass-through and PSTRotator are set
''' to loopback ports.
''' </summary>
Public Class SwlUdpTickerFixture
    Inherits ProgramFolderFixture
    ''' <summary>
    ''' The INI below points the program's TCI, UDP receiver, pass-through and rotator settings at
    ''' these ports.
    ''' </summary>
    Public Const TciPort As Integer = 22051, RxPort As Integer = 22052, PassPort As Integer = 22053, PstPort As Integer = 22054
    ''' <summary>
    ''' Receives the TCI server's standard output through Start; TciText reads it under the same
    ''' lock.
    ''' </summary>
    Public ReadOnly Tci As New StringBuilder()
    Public App As Process, TciProc As Process

    Public Sub New()
        MyBase.New("ctbswl-")
        ' A header and four entries follow. The 7205 line has no time span and is skipped, so 3
        ' entries are imported. The last entry airs three to four hours ahead of now; at 14:20
        ' UTC, for example, it reads "1700-1800", so it is not on air.
        File.WriteAllText(Path.Combine(Folder, "swl.csv"), String.Join(vbCrLf,
            "kHz:75;Time(UTC):93;Days:59;ITU:49;Station:201;Lng:49;Target:62;Remarks:135;P:35;Start:60;Stop:60;",
            "6070;0000-2400;;CAN;CFRX Toronto;E;NAm;;1;;;",
            "7205;;;;a line without its time span is skipped;;;;;;;",
            "9420;0000-2400;;GRC;Voice of Greece;Gr;Eu;;1;;;",
            $"13760;{Date.UtcNow.AddHours(3):HH}00-{Date.UtcNow.AddHours(4):HH}00;;KRE;KCBS Pyongyang;K;Eu;;1;;;", ""))
        File.WriteAllText(Path.Combine(Folder, "Cluster-TCI-Bridge.ini"), String.Join(vbCrLf,
            "[General]", "RadioType=TCI", "[TCI]", "IP=127.0.0.1", $"Port={TciPort}", "[Misc]", "Debug=1", "LogLevel=Extended", "Locator=JO31",
            "[SWL]", "Enabled=1", "Autostart=1", "[Ticker]", "TickerEnabled=1",
            "[UDPRX]", "Enabled=1", "IP=127.0.0.1", $"Port={RxPort}", "[UDPPassThru]", "Enabled=1", "IP=127.0.0.1", $"Port={PassPort}",
            "[PSTRotator]", "Enabled=1", "IP=127.0.0.1", $"Port={PstPort}", ""))
        ' A constructor that throws leaves no object for anyone to dispose, so the processes
        ' started so far are ended here before the exception is rethrown.
        Try
            TciProc = Start(Path.Combine(outDir, "stubs", "TciServer.exe"), TciPort.ToString(), Tci)
            App = Start(Path.Combine(Folder, "Cluster-TCI-Bridge.exe"), "")
            ' All tests need the loaded list, so construction waits up to 40 s for it.
            Wait(Function() Log().Contains("LoadSWLDataAsync: Completed"), 40)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public Function TciText() As String
        SyncLock Tci : Return Tci.ToString() : End SyncLock
    End Function

End Class

Public Class SwlUdpTickerTests
    Implements IClassFixture(Of SwlUdpTickerFixture)
    Private ReadOnly fx As SwlUdpTickerFixture

    Public Sub New(fixture As SwlUdpTickerFixture)
        fx = fixture
    End Sub

    <Fact>
    Public Sub SwlWindowOpensWithTheLocalList()
        ' The path and the count of 3 must match the list written by the fixture.
        Assert.Contains("Completed " & Path.Combine(fx.Folder, "swl.csv") & "! Imported entries, total now: 3", fx.Log())
        ' The window's step-size box writes its index back to [SWL] once SWL_Load has run.
        SwlUdpTickerFixture.Wait(Function() fx.Ini().Contains("StepSize=2"), 20)
    End Sub

    <Fact>
    Public Sub SwlWindowFollowsTheRadiosVfo()
        ' The VFO command is sent only after the SWL window has loaded.
        SwlUdpTickerFixture.Wait(Function() fx.Ini().Contains("StepSize=2"), 20)
        ' Writes a command to the TCI server's standard input; the frequency is given in Hz.
        fx.TciProc.StandardInput.WriteLine("vfo 0 0 9420000")
        fx.TciProc.StandardInput.Flush()
        ' The unescaped dots in "9.420.0" match any character, so the separator in the logged
        ' frequency may vary.
        SwlUdpTickerFixture.Wait(Function() Text.RegularExpressions.Regex.IsMatch(fx.Log(), "SWL - freqUiUpdateTimer_Tick\(\): applying freq=9.420.0 band=31m"), 10)
    End Sub

    <Fact>
    Public Sub SwlTaskSpotsStationsOnAirToTci()
        ' The task waits one minute after the list is loaded, then spots what is on air now.
        SwlUdpTickerFixture.Wait(Function() fx.Log().Contains("swl spots sent. Next run"), 90)
        ' Read only after the log reports the run, so the sink already holds the spots.
        Dim t = fx.TciText()
        ' Both 0000-2400 entries are on air and are spotted; the entry three hours ahead is not.
        Assert.Contains("RX SPOT:CFRX Toronto,AM,6070000,", t)
        Assert.Contains("RX SPOT:Voice of Greece,AM,9420000,", t)
        Assert.DoesNotContain("KCBS", t)
        Assert.Contains("2 swl spots sent", fx.Log())
    End Sub

    <Fact>
    Public Sub AzimuthDatagramIsTakenAndPassedThrough()
        ' The receiver binds the pass-through port before the datagram is sent, so the forwarded
        ' copy is caught.
        Using rx As New UdpClient(New IPEndPoint(IPAddress.Loopback, SwlUdpTickerFixture.PassPort)), tx As New UdpClient()
            ' Receive throws SocketException if no datagram arrives within 5 s.
            rx.Client.ReceiveTimeout = 5000
            Dim msg = Encoding.ASCII.GetBytes("AZ:045")
            tx.Send(msg, msg.Length, New IPEndPoint(IPAddress.Loopback, SwlUdpTickerFixture.RxPort))
            Dim from As IPEndPoint = Nothing
            Assert.Equal("AZ:045", Encoding.ASCII.GetString(rx.Receive(from)))
        End Using
        ' "045" is parsed into the value 45.
        SwlUdpTickerFixture.Wait(Function() fx.Log().Contains("ParseReceivedUDP MATCH value=45"), 5)
    End Sub

    <Fact>
    Public Sub TickerWithoutBrowserRuntimeLeavesTheProgramRunning()
        ' The ticker's browser fails to initialize; after that the program must keep running with
        ' the setting kept.
        SwlUdpTickerFixture.Wait(Function() fx.Log().Contains("TickerWebView: InitializeBrowserAsync() error"), 30)
        Threading.Thread.Sleep(1000)
        Assert.False(fx.App.HasExited)
        Assert.Contains("TickerEnabled=1", fx.Ini())
    End Sub
End Class

Public Class SwlCsvUpdateTests
    ''' <summary>DataFileUpdate's validate-and-replace path on swl.csv, the candidates served from loopback.</summary>
    <Fact>
    Public Sub SwlCsvIsReplacedOnlyByAValidStationList()
        ' A private temp folder, so the single-file check at the end sees only what the update
        ' left behind.
        Dim dir = Path.Combine(Path.GetTempPath(), "ctbswlupd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim target = Path.Combine(dir, "swl.csv")
        Const header As String = "kHz:75;Time(UTC):93;Days:59;ITU:49;Station:201;Lng:49;Target:62;Remarks:135;P:35;Start:60;Stop:60;"
        File.WriteAllText(target, header & vbLf & "6070;0000-2400;;CAN;CFRX Toronto;E;NAm;;1;;;" & vbLf)
        ' bad.csv answers with HTML, which the SWL validator must reject; good.csv carries the
        ' valid header and one station.
        Dim pages As New Dictionary(Of String, String) From {
            {"/bad.csv", "<html>not found</html>"},
            {"/good.csv", header & vbCrLf & "9420;0000-2400;;GRC;Voice of Greece;Gr;Eu;;1;;;" & vbCrLf}}
        Dim http As New Net.HttpListener()
        http.Prefixes.Add("http://127.0.0.1:22060/")
        http.Start()
        ' Serves the pages on a background thread. An unknown path throws KeyNotFoundException,
        ' and http.Close makes GetContext throw; both end the loop through the empty Catch.
        Call New Threading.Thread(Sub()
                                      Try
                                          Do
                                              Dim c = http.GetContext()
                                              Dim body = Text.Encoding.ASCII.GetBytes(pages(c.Request.Url.AbsolutePath))
                                              c.Response.OutputStream.Write(body, 0, body.Length)
                                              c.Response.Close()
                                          Loop
                                      Catch
                                      End Try
                                  End Sub) With {.IsBackground = True}.Start()
        Try
            ' With only the invalid candidate there is no update, and the target file stays
            ' unchanged.
            Dim none = Cluster_TCI_Bridge.DataFileUpdate.PrepareAsync(target, {"http://127.0.0.1:22060/bad.csv"}, AddressOf Cluster_TCI_Bridge.DataFileUpdate.ValidateSwlCsv).Result
            Assert.Null(none)
            Assert.Contains("CFRX Toronto", File.ReadAllText(target))
            ' The invalid first candidate is passed over and the valid second one is taken.
            Using upd = Cluster_TCI_Bridge.DataFileUpdate.PrepareAsync(target, {"http://127.0.0.1:22060/bad.csv", "http://127.0.0.1:22060/good.csv"}, AddressOf Cluster_TCI_Bridge.DataFileUpdate.ValidateSwlCsv).Result
                Assert.True(upd.HasChanges)
                upd.Install()
            End Using
            Assert.Contains("Voice of Greece", File.ReadAllText(target))
            ' After Install only swl.csv remains in the folder, with no temporary or backup file
            ' beside it.
            Assert.Single(Directory.GetFiles(dir))
        Finally
            http.Close()
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
