Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports Cluster_TCI_Bridge

''' <summary>
''' 002 from its own start in a temp copy of out/: map autostart, web server, ISS with a TLE of today in the INI,
''' a stand-in node for spots and the stand-in TCI server.
''' </summary>
Public Class MapProgramFixture
    Inherits ProgramFolderFixture
    ''' <summary>
    ''' Fixed loopback ports shared by the INI below, Spot and Fetch, so a change here reaches all
    ''' three; they differ from the 2205x ports used by SwlUdpTickerFixture.
    ''' </summary>
    Public Const NodePort As Integer = 21050, TciPort As Integer = 21051, WebPort As Integer = 21052

    Public Sub New()
        MyBase.New("ctbmap-")
        ' The INI is written before the program starts so that it reads these values on load.
        ' TLELastUpdated is the current UTC time, and TleLine1 carries today's epoch, so the
        ' program keeps the INI elements and does not fetch new ones. The final "" makes the file
        ' end with a CrLf.
        File.WriteAllText(Path.Combine(Folder, "Cluster-TCI-Bridge.ini"), String.Join(vbCrLf,
            "[General]", "RadioType=TCI", "[TCI]", "IP=127.0.0.1", $"Port={TciPort}",
            "[Misc]", "Debug=1", "LogLevel=Extended", "Locator=JN58TD", "TelnetUser=DL1ABC", "EnableISS=1",
            "TLELine1=" & MapFormTests.TleLine1, "TLELine2=" & MapFormTests.TleLine2, "TLELastUpdated=" & DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"),
            "[Telnet]", "Auto=1", "Host=127.0.0.1", $"Port={NodePort}", "User=DL1ABC",
            "[Map]", "Autostart=1", "Greyline=1", "ISS=1",
            "[Webserver]", "Enabled=1", "IP=127.0.0.1", $"Port={WebPort}", "RenderSpots=1", "RenderGreyLine=1", ""))
        ' The node and TCI server start first so that the program's auto-connect finds them
        ' listening; Start pauses 400 ms after each process.
        Start(Path.Combine(outDir, "stubs", "DxClusterNode.exe"), NodePort.ToString())
        Start(Path.Combine(outDir, "stubs", "TciServer.exe"), TciPort.ToString())
        Start(Path.Combine(Folder, "Cluster-TCI-Bridge.exe"), "")
        ' Construction waits up to 40 s for both a finished spot draw and a successful connection
        ' recorded in the INI. On timeout, Wait throws TimeoutException and the fixture fails to
        ' build.
        Wait(Function() Log().Contains("Map_Paint: END draw-spots") AndAlso Ini().Contains("LastConnectionState=success"), 40)
    End Sub

    ''' <summary>Logs in to the stand-in node and posts the spots, which it relays to the program.</summary>
    Public Sub Spot(ParamArray spots As String())
        ' Connects as a client of the node on NodePort with CrLf line endings, flushing on every
        ' line.
        Using tcp As New TcpClient("127.0.0.1", NodePort), w As New StreamWriter(tcp.GetStream(), Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
            ' The first line is the login callsign; the pause gives the node time to take the
            ' login before any DX command arrives.
            w.WriteLine("SP2WX") : Threading.Thread.Sleep(300)
            ' Each argument becomes one "DX " command, so "14025 JA1ABC cw" is sent as "DX 14025
            ' JA1ABC cw".
            For Each s In spots : w.WriteLine("DX " & s) : Next
            ' The connection is held open briefly after the last line so the node can read it
            ' before the socket closes.
            Threading.Thread.Sleep(500)
        End Using
    End Sub

    ''' <summary>GET on the map web server: status and body.</summary>
    Public Function Fetch(query As String) As (Status As Integer, Type As String, Body As Byte())
        Dim req = CType(WebRequest.Create($"http://127.0.0.1:{WebPort}/{query}"), HttpWebRequest)
        req.Timeout = 30000
        ' HttpWebRequest throws WebException on 4xx and 5xx answers, so any tuple that comes back
        ' carries a success status.
        Using resp = CType(req.GetResponse(), HttpWebResponse), ms As New MemoryStream()
            resp.GetResponseStream().CopyTo(ms)
            Return (CInt(resp.StatusCode), resp.ContentType, ms.ToArray())
        End Using
    End Function

End Class

''' <summary>
''' xUnit gives every test in this class the same fixture instance, so the program runs once and all
''' tests share its state, including spots posted by earlier tests.
''' </summary>
Public Class MapProgramTests
    Implements IClassFixture(Of MapProgramFixture)
    Private ReadOnly fx As MapProgramFixture

    Public Sub New(fx As MapProgramFixture)
        Me.fx = fx
    End Sub

    ''' <summary>
    ''' Checks the length and the first four PNG signature bytes (0x89 'P' 'N' 'G'); an empty body
    ''' fails.
    ''' </summary>
    Private Shared Function IsPng(b As Byte()) As Boolean
        Return b.Length > 8 AndAlso b(0) = &H89 AndAlso b(1) = AscW("P"c) AndAlso b(2) = AscW("N"c) AndAlso b(3) = AscW("G"c)
    End Function

    <Fact>
    Public Sub WebServerRendersNodeSpotsOnTheMap()
        ' Fetched before any spots are posted; it is only checked to be a PNG.
        Dim before = fx.Fetch("?spots=1")
        fx.Spot("14025 JA1ABC cw", "7074 VK2XYZ ft8", "21200 PY2AA ssb")
        ' PY2AA is the last of the three spots, so seeing it in the log means all three reached
        ' the program; the extra pause leaves time for a redraw.
        MapProgramFixture.Wait(Function() fx.Log().Contains("PY2AA"), 15)
        Threading.Thread.Sleep(1500)
        ' Greyline is off in both requests, so the spots are the only thing that differs between
        ' the two images.
        Dim withSpots = fx.Fetch("?spots=1&greyline=0")
        Dim noSpots = fx.Fetch("?spots=0&greyline=0")
        Assert.Equal(200, withSpots.Status)
        Assert.Equal("image/png", withSpots.Type)
        Assert.True(IsPng(withSpots.Body) AndAlso IsPng(noSpots.Body) AndAlso IsPng(before.Body))
        Assert.NotEqual(Convert.ToBase64String(noSpots.Body), Convert.ToBase64String(withSpots.Body))
        ' hires with lat/lon/zoom crops the map; a non-Boolean iss ends in the code's catch: an empty answer.
        Using full = Image.FromStream(New MemoryStream(withSpots.Body)), crop = Image.FromStream(New MemoryStream(fx.Fetch("?hires=1&lat=50&lon=10&zoom=3").Body))
            ' A hires request centred on 50/10 at zoom 3 returns a cut-out, so it must come out
            ' narrower than the full map.
            Assert.True(crop.Width < full.Width)
        End Using
        Dim bad = fx.Fetch("?iss=abc")
        Assert.Equal(0, bad.Body.Length)
    End Sub

    <Fact>
    Public Sub WebServerBrightnessAndContrastChangeTheBaseMap()
        ' Every overlay is turned off, so only brightness and contrast can change the image.
        Dim q = "?spots=0&greyline=0&iss=0"
        Dim plain = Convert.ToBase64String(fx.Fetch(q).Body)
        ' Out of 0..200: the default image.
        Assert.Equal(plain, Convert.ToBase64String(fx.Fetch(q & "&brightness=500").Body))
        ' 50 lies inside 0..200, unlike 500 above, so it must change the image; 50 and contrast
        ' 150 must also differ from each other.
        Dim dark = Convert.ToBase64String(fx.Fetch(q & "&brightness=50").Body)
        Dim contrasty = Convert.ToBase64String(fx.Fetch(q & "&contrast=150").Body)
        Assert.NotEqual(plain, dark)
        Assert.NotEqual(plain, contrasty)
        Assert.NotEqual(dark, contrasty)
    End Sub

    <Fact>
    Public Sub MapOpensAtStartWithIssFromTheGivenTle()
        ' Up to 15 s for the first ISS position. The other log lines are checked only after this
        ' one, since they come earlier in start-up.
        MapProgramFixture.Wait(Function() fx.Log().Contains("first valid TLE/SGP4 position available"), 15)
        Dim log = fx.Log()
        Assert.Contains("UpdateTLEData: TLE data from today, using values from ini", log)
        Assert.Contains("Map_Paint: END draw-iss-position", log)
    End Sub
End Class

''' <summary>
''' The Map form as Form1's Map menu opens it (default instances of this thread), on a temp INI.
''' </summary>
Public Class MapFormTests
    ' ISS elements with today's epoch (the stand-in One_Sgp4 propagates them).
    Public Shared ReadOnly TleLine1 As String = "1 25544U 98067A   " & DateTime.UtcNow.ToString("yy") & DateTime.UtcNow.DayOfYear.ToString("000") & ".00000000 -.00002182  00000-0 -11606-4 0  2927"
    ''' <summary>
    ''' Paired with TleLine1; the fixture's INI and the ISS test both use these lines.
    ''' </summary>
    Public Const TleLine2 As String = "2 25544  51.6416 247.4627 0006703 130.5360 325.0288 15.72125391563537"

    ''' <summary>Form1's default instance of this thread (what Form1.x means inside 002), on a fresh INI.</summary>
    Private Shared Function MainForm(iniText As String) As Form1
        ' Reaches My.MyProject.Forms, which is non-public and static, through reflection. This
        ' yields the default Form1 of the calling thread, the same object that Form1.x refers to
        ' inside the program.
        Dim forms = GetType(Form1).Assembly.GetType("Cluster_TCI_Bridge.My.MyProject").GetProperty("Forms", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim f1 = CType(forms.GetType().GetProperty("Form1").GetValue(forms), Form1)
        ' A unique temp INI for each call, so tests never share settings files.
        f1.inifile = Path.Combine(Path.GetTempPath(), "ctbmapform-" & Guid.NewGuid().ToString("N") & ".ini")
        File.WriteAllText(f1.inifile, iniText)
        ' Sets the shared Current and ISSManager to this instance so that code reached through the
        ' Map form works on it.
        Form1.Current = f1
        Form1.ISSManager = New ISSDataManager(f1)
        Return f1
    End Function

    ''' <summary>
    ''' Searches only the ToolStrips placed directly in owner.Controls and returns the first match,
    ''' or Nothing; a PerformClick on Nothing then throws NullReferenceException.
    ''' </summary>
    Private Shared Function Item(owner As Control, name As String) As ToolStripItem
        For Each strip In owner.Controls.OfType(Of ToolStrip)()
            Dim found = Find(strip.Items, name)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A depth-first walk that recurses into drop-down items, so nested menu entries are found too.
    ''' </summary>
    Private Shared Function Find(items As ToolStripItemCollection, name As String) As ToolStripItem
        For Each i As ToolStripItem In items
            If i.Name = name Then Return i
            Dim sub1 = If(TypeOf i Is ToolStripDropDownItem, Find(CType(i, ToolStripDropDownItem).DropDownItems, name), Nothing)
            If sub1 IsNot Nothing Then Return sub1
        Next
        Return Nothing
    End Function

    Private Shared Function Ctl(Of T As Control)(owner As Control, name As String) As T
        ' Searches child controls recursively; (0) throws when no control has the name and takes
        ' the first when several do.
        Return CType(owner.Controls.Find(name, True)(0), T)
    End Function

    Private Shared Function OpenMap(f1 As Form1) As Map
        Item(f1, "TSMenuItemMap").PerformClick()
        ' Last throws InvalidOperationException if no visible Map form is open after the click.
        Dim m = Application.OpenForms.OfType(Of Map)().Last(Function(x) x.Visible)
        Dim until = DateTime.UtcNow.AddSeconds(2)
        ' Pumps messages for 2 s so the form's load and paint handlers run before the test reads
        ' its state.
        Do While DateTime.UtcNow < until : Application.DoEvents() : Threading.Thread.Sleep(50) : Loop
        Return m
    End Function

    ''' <summary>
    ''' Reads the file anew on each call. Section headers are compared after Trim, a key must start
    ''' at column 0, the first match wins, and "" means the key was not found.
    ''' </summary>
    Private Shared Function IniValue(f1 As Form1, section As String, key As String) As String
        Dim inSection = False
        For Each l In File.ReadAllLines(f1.inifile)
            If l.StartsWith("[") Then
                inSection = (l.Trim() = "[" & section & "]")
            ElseIf inSection AndAlso l.StartsWith(key & "=") Then
                Return l.Substring(key.Length + 1).Trim()
            End If
        Next
        Return ""
    End Function

    <Fact>
    Public Sub TogglesCloseAndReopenKeepTheirSettings()
        Dim f1 = MainForm("[Map]" & vbCrLf & "Style=map_topo" & vbCrLf)
        Try
            Dim m = OpenMap(f1)
            Item(m, "TSMenuCQ").PerformClick()
            Item(m, "TSMenuCities").PerformClick()
            Item(m, "TSMenuItemGreyline").PerformClick()
            ' These values are already in the INI right after the clicks, before the form closes.
            Assert.Equal("1", IniValue(f1, "Map", "CQzones"))
            Assert.Equal("1", IniValue(f1, "Map", "Cities"))
            Assert.True(m.ShowCQ AndAlso m.ShowCities)
            Ctl(Of NumericUpDown)(m, "numPropMinutesBack").Value = 45
            Ctl(Of RadioButton)(m, "rbPropModeCW").Checked = True
            m.Close()
            ' Lets the closing handlers finish, so the settings written on close are on disk
            ' before the next reads.
            Application.DoEvents()
            Assert.True(m.IsDisposed)
            Assert.Equal("45", IniValue(f1, "Map", "PropMinutesBack"))
            Assert.Equal("CW", IniValue(f1, "Map", "PropMode"))
            Assert.NotEqual("", IniValue(f1, "Geometry-Map", "Width"))
            Dim m2 = OpenMap(f1)
            ' Reopening builds a new Map form rather than reusing the disposed one, so 45 and CW
            ' must come back from the INI.
            Assert.NotSame(m, m2)
            Assert.True(m2.ShowCQ AndAlso m2.ShowCities)
            ' 45D because NumericUpDown.Value is a Decimal.
            Assert.Equal(45D, Ctl(Of NumericUpDown)(m2, "numPropMinutesBack").Value)
            Assert.True(Ctl(Of RadioButton)(m2, "rbPropModeCW").Checked)
            Assert.Equal("map_topo", m2.mapstyle)
            m2.Close()
        Finally
            ' Runs even when an assert fails, so the default form and its temp INI are always
            ' cleaned up.
            f1.Dispose()
            File.Delete(f1.inifile)
        End Try
    End Sub

    <Fact>
    Public Sub GreylineSimulatorBarsMoveTheGreyline()
        Dim f1 = MainForm("[Map]" & vbCrLf & "Greyline=1" & vbCrLf)
        Try
            Dim m = OpenMap(f1)
            Item(m, "TSMenuItemSim").PerformClick()
            Application.DoEvents()
            Dim sim = Application.OpenForms.OfType(Of GreylineSim)().Last()
            ' Setting TrackBar.Value raises only ValueChanged, so the protected OnScroll is
            ' invoked through reflection to run the simulator's Scroll handler as a user drag
            ' would. A new drawer then paints a 360x180 bitmap, which is returned as base64 for
            ' comparison.
            Dim drawAt = Function(minutes As Integer) As String
                             Dim bar = Ctl(Of TrackBar)(sim, "TrackBar1")
                             bar.Value = minutes
                             GetType(TrackBar).GetMethod("OnScroll", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bar, {EventArgs.Empty})
                             Using bmp As New Bitmap(360, 180), g = Graphics.FromImage(bmp), ms As New MemoryStream()
                                 Call New GreylineDrawer().DrawGreyline2(g, 360, 180, PointF.Empty, Color.Black, Nothing, False, False)
                                 bmp.Save(ms, Imaging.ImageFormat.Png)
                                 Return Convert.ToBase64String(ms.ToArray())
                             End Using
                         End Function
            ' 0 minutes gives simulated hour 0, and 720 minutes gives hour 12.
            Dim midnight = drawAt(0)
            Assert.Equal(0, sim.currentUtcTimeSim.Hour)
            Dim noon = drawAt(720)
            Assert.Equal(12, sim.currentUtcTimeSim.Hour)
            Assert.True(m.simulation)
            Assert.NotEqual(midnight, noon)
            ' Drawing again at 720 must match exactly, so the image depends only on the simulated
            ' time.
            Assert.Equal(noon, drawAt(720))
            sim.Close()
            ' Closing the simulator clears the map's simulation flag.
            Assert.False(m.simulation)
            m.Close()
        Finally
            f1.Dispose()
            File.Delete(f1.inifile)
        End Try
    End Sub

    <Fact>
    Public Sub IssPositionAndPassPredictionFromTle()
        Dim f1 = MainForm("[Misc]" & vbCrLf & "TLELine1=" & TleLine1 & vbCrLf & "TLELine2=" & TleLine2 & vbCrLf &
                          "TLELastUpdated=" & DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf)
        Try
            ' Home position for pass prediction; the elevation and distance ranges below are
            ' checked against it.
            f1.homelocatorLat = 50.1 : f1.homelocatorLon = 8.7
            Dim iss = Form1.ISSManager
            ' .Result blocks until the update finishes and must report true for the INI elements.
            Assert.True(iss.UpdateTLEDataAsync().Result)
            iss.TLEDataAvailable = True
            ' Starts the updates, reads one position and stops again, so no update task keeps
            ' running after the test.
            iss.StartISSUpdatesAsync().Wait()
            Dim pos = iss.GetISSPosition()
            iss.StopISSUpdates()
            Assert.InRange(pos.Latitude, -52.0, 52.0)
            Assert.InRange(pos.Longitude, -180.0, 180.0)
            ' Asks for 92 minutes in 1-minute steps. Both ends are included, so minutes 0 through
            ' 92 give 93 points, 60 s apart.
            Dim course = iss.PredictFuturePositions(92, 1)
            Assert.Equal(93, course.Count)
            Assert.Equal(60.0, (course(1).Time - course(0).Time).TotalSeconds, 3)
            For Each p In course
                Assert.InRange(p.SatAz, 0.0, 360.0)
                Assert.InRange(p.SatEl, -90.0, 90.0)
                Assert.InRange(p.SatDist, 300.0, 14000.0)
                ' A point counts as visible exactly when its elevation is above zero.
                Assert.Equal(p.SatEl > 0, p.Visible)
            Next
            ' A footprint west of the antimeridian wraps to east longitudes.
            For Each pt In iss.GetISSVisibilityPoints(2250, 10, -179, 80)
                ' Each point must come back normalized to ±180, even for a footprint centred at
                ' -179.
                Assert.InRange(pt.Longitude, -180.0, 180.0)
            Next
        Finally
            f1.Dispose()
            File.Delete(f1.inifile)
        End Try
    End Sub
End Class
