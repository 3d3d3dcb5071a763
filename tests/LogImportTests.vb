Imports System.Data.SQLite
Imports System.Text.RegularExpressions

''' <summary>
''' QSO log import: Cluster-TCI-Bridge.exe started in a folder of its own with [QSOImport] Type set,
''' each log made here with a few QSOs (the schema each importer's SELECT reads), read back from its debug log;
''' and the worked/new colours of cluster spots as the program sends them to the stand-in TCI server.
''' Ports 27070-27073 (loopback) belong to these tests.
''' </summary>
Public Class LogImportTests
    ''' <summary>
    ''' Every path in these tests is built from the test output folder.
    ''' </summary>
    Private Shared ReadOnly BaseDir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Copies the whole output folder plus the shipped cty.dat into a GUID-named folder, so each
    ''' run's INI, log and imported files stay separate.
    ''' </summary>
    Private Shared Function NewAppFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "ctbimport-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f In Directory.GetFiles(BaseDir)
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(BaseDir, "..", "..", "002_ClusterTCIBridge", "src", "Resources", "cty.dat"), Path.Combine(folder, "cty.dat"))
        Return folder
    End Function

    ''' <summary>
    ''' Opening the connection creates the SQLite file. Statements then run in the given order, so
    ''' each CREATE must come before its INSERT.
    ''' </summary>
    Private Shared Sub MakeDb(file As String, ParamArray sql() As String)
        Using c As New SQLiteConnection($"Data Source={file};Version=3;")
            c.Open()
            For Each s In sql
                Using cmd As New SQLiteCommand(s, c)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Each field's :n gives its value length; for example, CALL:5 covers exactly five characters.
    ''' &lt;EOH&gt; ends the header and &lt;EOR&gt; ends each record.
    ''' </summary>
    Private Const Adif As String = "made by a test" & vbLf & "<EOH>" & vbLf &
        "<CALL:5>DL1AB <BAND:3>20m <MODE:3>SSB <QSO_DATE:8>20240101 <TIME_ON:4>1200 <EOR>" & vbLf &
        "<CALL:4>K1XX <BAND:3>40m <MODE:2>CW <QSO_DATE:8>20240102 <TIME_ON:4>1300 <EOR>" & vbLf &
        "<CALL:5>JA1AA <BAND:3>15m <MODE:3>FT8 <QSO_DATE:8>20240103 <TIME_ON:4>1400 <EOR>" & vbLf

    ''' <summary>Writes the log of the given import type into folder; returns the [QSOImport] lines naming it.</summary>
    Private Shared Function MakeLog(type As String, folder As String) As String
        ' The file name carries the type, so each log is distinct; dxlog appends 1 and 2 to it.
        Dim f = Path.Combine(folder, "log-" & type)
        ' The same three QSOs, in three countries, feed every SQL schema, matching the "3
        ' Callsigns, 3 Countries" assertion.
        Dim three = "('DL1AB','20m','SSB'),('K1XX','40m','CW'),('JA1AA','15m','FT8')"
        Select Case type
            Case "adif"
                File.WriteAllText(f, Adif)
                Return "AdifPath=" & f
            Case "log4om"
                ' Only callsign, band and mode are filled, so the date columns stay NULL and the
                ' importer must still count the rows.
                MakeDb(f, "CREATE TABLE LOG(qsoid INTEGER PRIMARY KEY, callsign TEXT, band TEXT, mode TEXT, qsodate TEXT)",
                       "INSERT INTO LOG(callsign, band, mode) VALUES " & three)
                Return "Log4OMPath=" & f
            Case "n1mm"
                ' Contest 3 is not chosen, so its QSO stays out.
                MakeDb(f, "CREATE TABLE DXLOG(ID INTEGER PRIMARY KEY, ContestNR INTEGER, Call TEXT, Mode TEXT, Band REAL)",
                       "INSERT INTO DXLOG(ContestNR, Call, Mode, Band) VALUES (1,'DL1AB','USB',14),(1,'K1XX','CW',7),(2,'JA1AA','FT8',21),(3,'VK2XYZ','CW',14)")
                ' Both keys are returned in one CRLF-joined string, so they become two INI lines.
                ' Contests 1 and 2 give 2 + 1 = 3 QSOs.
                Return "N1MMPath=" & f & vbCrLf & "N1MMContests=1,2"
            Case "dxlog"
                ' Two databases joined by ";".
                MakeDb(f & "1", "CREATE TABLE qsodata(callsign TEXT, qsotime TEXT, band TEXT, mode TEXT)",
                       "INSERT INTO qsodata VALUES ('DL1AB','2024-01-01 12:00','20','SSB'),('K1XX','2024-01-02 13:00','40','CW')")
                MakeDb(f & "2", "CREATE TABLE qsodata(callsign TEXT, qsotime TEXT, band TEXT, mode TEXT)",
                       "INSERT INTO qsodata VALUES ('JA1AA','2024-01-03 14:00','15','FT8')")
                ' Two database paths in one key, separated by ";": 2 + 1 = 3 calls together.
                Return $"DXLogPath={f}1;{f}2"
            Case "qlog"
                MakeDb(f, "CREATE TABLE contacts(id INTEGER PRIMARY KEY, callsign TEXT, band TEXT, mode TEXT, start_time TEXT, end_time TEXT)",
                       "INSERT INTO contacts(callsign, band, mode) VALUES " & three)
                Return "QLogPath=" & f
            Case "rumlogng"
                MakeDb(f, "CREATE TABLE logbook(id INTEGER PRIMARY KEY, callsign TEXT, band TEXT, mode TEXT, datetime TEXT)",
                       "INSERT INTO logbook(callsign, band, mode) VALUES " & three)
                Return "RUMLogNGPath=" & f
            Case "twigger"
                MakeDb(f, "CREATE TABLE adif_log(id INTEGER PRIMARY KEY, call TEXT, band TEXT, mode TEXT, qso_date TEXT, time_on TEXT)",
                       "INSERT INTO adif_log(call, band, mode) VALUES " & three)
                Return "TwiggerPath=" & f
            Case Else
                ' Access logs (loghx, swisslog, dxlab): no Jet engine here, any file stands for the .mdb.
                File.WriteAllText(f, "not an Access database")
                ' All three Access keys are written at once, so one INI serves loghx, swisslog and
                ' dxlab; the Type line decides which one is read.
                Return $"LogHXPath={f}{vbCrLf}LogHXTable=Log1{vbCrLf}SwisslogPath={f}{vbCrLf}DXLabPath={f}"
        End Select
    End Function

    ''' <summary>Starts the exe in folder with the INI text; returns the process.</summary>
    Private Shared Function StartApp(folder As String, qsoImport As String, Optional tciPort As Integer = 27072, Optional clusterPort As Integer = 27073) As Process
        ' qsoImport comes last, so all its lines, however many, fall under [QSOImport]. The
        ' default ports are ones the import tests never listen on.
        File.WriteAllText(Path.Combine(folder, "Cluster-TCI-Bridge.ini"),
            String.Join(vbCrLf, "[General]", "RadioType=TCI", "[Misc]", "Debug=1", "[TCI]", "IP=127.0.0.1", "Port=" & tciPort,
                        "[Telnet]", "Host=127.0.0.1", "Port=" & clusterPort, "User=DL1TST", "Auto=1", "[QSOImport]", qsoImport) & vbCrLf)
        ' The working directory is the copied folder, so the program's relative paths resolve
        ' there.
        Return Process.Start(New ProcessStartInfo(Path.Combine(folder, "Cluster-TCI-Bridge.exe")) With {.UseShellExecute = False, .WorkingDirectory = folder})
    End Function

    ''' <summary>The debug log's text once it matches pattern (or after 40 s).</summary>
    Private Shared Function WaitLog(folder As String, pattern As String) As String
        Dim text = ""
        Dim deadline = Date.Now.AddSeconds(40)
        ' Ends on a regex match or after 40 s, returning the text read last, so the caller's
        ' asserts fail with the real log content.
        Do While Date.Now < deadline AndAlso Not Regex.IsMatch(text, pattern)
            Threading.Thread.Sleep(300)
            ' Any *.log counts here, but it is read only when exactly one exists.
            Dim logs = If(Directory.Exists(Path.Combine(folder, "Logs")), Directory.GetFiles(Path.Combine(folder, "Logs"), "*.log"), {})
            If logs.Length = 1 Then
                Using r As New StreamReader(New FileStream(logs(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    text = r.ReadToEnd()
                End Using
            End If
        Loop
        Return text
    End Function

    ''' <summary>
    ''' The brackets are needed because Stop is a Visual Basic keyword. The wait after Kill lets the
    ''' process release its files before the folder is deleted.
    ''' </summary>
    Private Shared Sub [Stop](p As Process, folder As String)
        If Not p.HasExited Then p.Kill()
        p.WaitForExit(10000)
        Directory.Delete(folder, True)
    End Sub

    <Theory>
    <InlineData("adif")>
    <InlineData("log4om")>
    <InlineData("n1mm")>
    <InlineData("dxlog")>
    <InlineData("qlog")>
    <InlineData("rumlogng")>
    <InlineData("twigger")>
    Public Sub ImportFromProgramStartLoadsLog(type As String)
        Dim folder = NewAppFolder()
        ' The Type line plus MakeLog's path lines make up the whole [QSOImport] section.
        Dim p = StartApp(folder, "Type=" & type & vbCrLf & MakeLog(type, folder))
        Try
            ' \d+ ends the wait on any count; the exact count is asserted afterwards.
            Dim log = WaitLog(folder, "loaded: \d+ Callsigns, \d+ Countries")
            Assert.Contains("QSOImportType=" & type, log)
            ' Three calls in three countries (DL, K, JA): the countries come from the CTY data.
            Assert.Matches("loaded: 3 Callsigns, 3 Countries", log)
        Finally
            [Stop](p, folder)
        End Try
    End Sub

    <Theory>
    <InlineData("loghx", "LogHXImporter internal error")>
    <InlineData("swisslog", "SwisslogImporter failed")>
    <InlineData("dxlab", "DXLabImporter internal error")>
    Public Sub AccessLogFailureIsLoggedNotACrash(type As String, message As String)
        Dim folder = NewAppFolder()
        Dim p = StartApp(folder, "Type=" & type & vbCrLf & MakeLog(type, folder))
        Try
            ' The file is not an Access database, so the import fails. The error is expected in
            ' the log together with a zero summary.
            Dim log = WaitLog(folder, "loaded: \d+ Callsigns")
            Assert.Contains(message, log)
            Assert.Contains("loaded: 0 Callsigns, 0 Countries", log)
            ' The OleDb connection's finalizer throws as well; the program must outlive it.
            Threading.Thread.Sleep(4000)
            ' Checked only after the 4 s pause, so a later crash would still show here.
            Assert.False(p.HasExited)
        Finally
            [Stop](p, folder)
        End Try
    End Sub

    <Fact>
    Public Sub MissingLogFileIsReported()
        Dim folder = NewAppFolder()
        ' This path is never created.
        Dim p = StartApp(folder, "Type=qlog" & vbCrLf & "QLogPath=" & Path.Combine(folder, "nothere.db"))
        Try
            ' Expects the program to fall back to no import, shown by QSOImportType=none.
            Dim log = WaitLog(folder, "QSO import disabled")
            Assert.Contains("readIni() QLog file not found: " & Path.Combine(folder, "nothere.db"), log)
            Assert.Contains("QSOImportType=none", log)
        Finally
            [Stop](p, folder)
        End Try
    End Sub

    ''' <summary>
    ''' Cluster spots against an ADIF log (DL 20m SSB, K 40m CW, JA 15m FT8): a worked call, a new country and a
    ''' worked country on a new band, as coloured in the SPOT commands the program sends to the TCI stand-in.
    ''' </summary>
    <Fact>
    Public Sub SpotsColouredWorkedNewOneNewBand()
        Dim folder = NewAppFolder()
        Dim stubs = Path.Combine(BaseDir, "..", "stubs")
        ' Both processes append from their own asynchronous reader threads, hence every access to
        ' out is under SyncLock.
        Dim out As New List(Of String)  ' stdout lines of both stand-ins
        ' Launches an exe from the stubs folder with the port as its only argument and reads its
        ' stdout asynchronously into out.
        Dim start = Function(exe As String, port As String)
                        Dim pr = Process.Start(New ProcessStartInfo(Path.Combine(stubs, exe), port) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True})
                        AddHandler pr.OutputDataReceived, Sub(s, e)
                                                              ' A null e.Data marks the end of the stream and is
                                                              ' skipped.
                                                              If e.Data IsNot Nothing Then SyncLock out : out.Add(e.Data) : End SyncLock
                                                          End Sub
                        pr.BeginOutputReadLine()
                        Return pr
                    End Function
        ' Polls every 200 ms for up to 40 s for the first line starting with prefix. It returns ""
        ' on timeout, which the callers treat as failure. An earlier line with the same prefix
        ' wins over later ones.
        Dim seen = Function(prefix As String) As String
                       Dim deadline = Date.Now.AddSeconds(40)
                       Do While Date.Now < deadline
                           SyncLock out
                               Dim line = out.FirstOrDefault(Function(l) l.StartsWith(prefix))
                               If line IsNot Nothing Then Return line
                           End SyncLock
                           Threading.Thread.Sleep(200)
                       Loop
                       Return ""
                   End Function
        ' The cluster node listens on 27070 and the TCI process on 27071. StartApp therefore gets
        ' them as tciPort 27071 and clusterPort 27070.
        Dim node = start("DxClusterNode.exe", "27070")
        Dim tci = start("TciServer.exe", "27071")
        Dim p As Process = Nothing
        Try
            ' Gives both processes time to start listening before the program tries to connect.
            Threading.Thread.Sleep(1500)
            p = StartApp(folder, "Type=adif" & vbCrLf & MakeLog("adif", folder), 27071, 27070)
            ' Both listeners must report the program's connection before any spot is sent.
            Assert.NotEqual("", seen("DL1TST logged in"))
            Assert.NotEqual("", seen("CONNECT"))
            ' A second client logs in to the node with a call and sends three spots 300 ms apart,
            ' so each arrives as its own line.
            Using c As New Net.Sockets.TcpClient("127.0.0.1", 27070)
                Dim w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                w.WriteLine("DL9SPT")
                ' Against the ADIF log: DL1AB is worked. VK2XYZ's country is not in the log.
                ' DL2CD's country is logged only on 20m, while 7080.0 is on 40m.
                For Each spot In {"DX 14250.0 DL1AB worked", "DX 14025.0 VK2XYZ new one", "DX 7080.0 DL2CD new band"}
                    Threading.Thread.Sleep(300)
                    w.WriteLine(spot)
                Next
                Threading.Thread.Sleep(300)
            End Using
            ' Takes the fourth comma field of the SPOT line. The "0" prefix turns a missing field
            ' into 0 instead of an exception; for example, field "255" becomes "0255", which is
            ' 255.
            Dim colourOf = Function(cl As String) CInt("0" & seen("RX SPOT:" & cl & ",").Split(","c).ElementAtOrDefault(3))
            ' Only RGB is compared: And &HFFFFFF drops the alpha byte, so opaque red &HFFFF0000
            ' becomes &HFF0000, which is 16711680.
            Assert.Equal(Drawing.Color.MediumSeaGreen.ToArgb() And &HFFFFFF, colourOf("DL1AB"))
            Assert.Equal(Drawing.Color.Red.ToArgb() And &HFFFFFF, colourOf("VK2XYZ"))
            Assert.Equal(Drawing.Color.IndianRed.ToArgb() And &HFFFFFF, colourOf("DL2CD"))
        Finally
            For Each pr In {node, tci}
                If Not pr.HasExited Then pr.Kill()
                pr.WaitForExit(5000)
            Next
            ' If StartApp never returned, p is Nothing and only the folder is removed.
            If p IsNot Nothing Then [Stop](p, folder) Else Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' QSL user lists from fresh cached downloads in cache-hash (no download): the "L | E | C" mark of a spot.
    ''' </summary>
    <Fact>
    Public Sub QslUserMarksFromCachedLists()
        ' The lists are written fresh into cache-hash under the output folder, so LoadAsync is
        ' expected to use them without downloading.
        Dim cache = Path.Combine(BaseDir, "cache-hash")
        Directory.CreateDirectory(cache)
        ' The three .sqlite names are listed so the Finally deletes them along with the source
        ' lists, leaving nothing for later runs.
        Dim made = {"lotw-users.csv", "eqsl-users.txt", "clublog-users.v2.json", "lotwusers.sqlite", "eqslusers.sqlite", "clublogusers.sqlite"}.Select(Function(n) Path.Combine(cache, n)).ToArray()
        File.WriteAllText(made(0), "Call,Date,Time" & vbLf & "DL1AB,2024-01-01,12:00:00" & vbLf & "K1XX,2024-01-01,12:00:00" & vbLf)
        File.WriteAllText(made(1), "List of eQSL AG members" & vbLf & "DL1AB" & vbLf & "JA1AA" & vbLf)
        ' oqrs true for one call and false for another yields "C (OQRS)" and a plain "C".
        File.WriteAllText(made(2), "{""DL1AB"":{""oqrs"":true},""VK2XYZ"":{""oqrs"":false}}")
        Try
            Dim users As New Cluster_TCI_Bridge.QslUserSources()
            ' The Wait result is not checked; a load that has not finished shows up in the asserts
            ' below.
            users.LoadAsync().Wait(20000)
            ' The lowercase query expects a case-insensitive lookup. A call on all three lists
            ' gives "L | E | C (OQRS)", and a call on none gives "".
            Assert.Equal("L | E | C (OQRS)", users.GetUserSourcesShort("dl1ab"))
            Assert.Equal("C", users.GetUserSourcesShort("VK2XYZ"))
            Assert.Equal("E", users.GetUserSourcesShort("JA1AA"))
            Assert.Equal("", users.GetUserSourcesShort("G3ABC"))
        Finally
            For Each f In made
                File.Delete(f)
            Next
        End Try
    End Sub
End Class
