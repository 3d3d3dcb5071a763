Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Cluster_TCI_Bridge

''' <summary>
''' 002's TCI link (Form1.TCI: TciHelper/TciClient, TCIinterface) against the stand-in TCI server
''' (out/stubs/TciServer.exe) on loopback. Form1 is the program's default instance, created but not
''' shown, on its own thread with a message loop as the program's main form.
''' </summary>
Public Class TciTests
    Implements IDisposable

    ''' <summary>
    ''' The server executable is looked for in a stubs folder beside the test output directory;
    ''' GetFullPath resolves the "..".
    ''' </summary>
    Private Shared ReadOnly ServerExe As String =
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "stubs", "TciServer.exe"))
    ''' <summary>
    ''' Shared across instances; each test instance takes the next value by Interlocked.Increment,
    ''' so the first gets 18051, the next 18052, and no test reuses a port a previous server may
    ''' still hold.
    ''' </summary>
    Private Shared nextPort As Integer = 18050
    Private ReadOnly port As Integer = Interlocked.Increment(nextPort)
    ''' <summary>
    ''' Server stdout lines, appended on the process's output callback thread and read from the test
    ''' thread, so every access is under SyncLock lines.
    ''' </summary>
    Private ReadOnly lines As New List(Of String)
    ''' <summary>
    ''' GetTempFileName creates an empty file; it becomes the form's inifile so settings go there,
    ''' and Dispose deletes it.
    ''' </summary>
    Private ReadOnly ini As String = Path.GetTempFileName()
    Private server As Process
    Private form As Form1
    ''' <summary>
    ''' Written by the ConnectionStatusChanged handler as "state:text" and polled by WaitFor; it
    ''' starts empty so nothing matches before the first event.
    ''' </summary>
    Private lastStatus As String = ""

    ''' <summary>
    ''' The order matters: the server must be listening before OpenConnection, the shared Form1
    ''' flags are reset because the previous test's Dispose set isShuttingDown, and the UI thread
    ''' must exist before uiHost.Invoke.
    ''' </summary>
    Public Sub New()
        StartServer()
        Form1.RadioType = "TCI"
        Form1.isShuttingDown = False
        Form1.TCINoMode = False
        Form1.TCISpotNoMode = False
        EnsureUiThread()
        ' Invoke blocks until the lambda finishes on the UI thread, so the form is created there
        ' and its handle belongs to that thread.
        uiHost.Invoke(
            Sub()
                ' My.Forms.Form1, which the program's own code reaches as Form1.x.
                Dim myForms = GetType(Form1).Assembly.GetType("Cluster_TCI_Bridge.My.MyProject").GetProperty("Forms", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
                ' The My.Forms getter creates a new Form1 when none exists or the last one was
                ' disposed, so each test gets a fresh default instance.
                form = CType(myForms.GetType().GetProperty("Form1").GetValue(myForms), Form1)
                form.inifile = ini
                Form1.Current = form
                ' Reading Handle creates the window handle although the form is never shown;
                ' form.Invoke in OnUi needs it.
                Dim h = form.Handle
                TCIinterface.RegisterUiOwner(form)
                AddHandler form.TCI.ConnectionStatusChanged, Sub(state, text, source) lastStatus = state & ":" & text
                form.TCI.OpenConnection("127.0.0.1", port.ToString())
            End Sub)
        ' Setup succeeds only when the status is connected and the server has printed "TX ready";
        ' the failure message carries the status and every server line.
        Assert.True(WaitFor(Function() lastStatus = "running:connected" AndAlso Seen("TX ready")), "no connect: " & lastStatus & " | " & String.Join(" | ", lines))
    End Sub

    ''' <summary>
    ''' One thread with a message loop for all tests, as the program has one UI thread (Mono's
    ''' WinForms posts await continuations to the first such thread).
    ''' </summary>
    Private Shared uiHost As Control

    ''' <summary>
    ''' The first caller creates the thread; later calls return at once.
    ''' </summary>
    Private Shared Sub EnsureUiThread()
        If uiHost IsNot Nothing Then Return
        Dim ready As New ManualResetEventSlim()
        ' The Control's handle is created on the new thread, binding it there. Application.Run
        ' without a form then pumps messages for the life of the process. IsBackground keeps the
        ' thread from holding the process open.
        Dim ui As New Thread(Sub()
                                 uiHost = New Control()
                                 Dim h = uiHost.Handle
                                 ready.Set()
                                 Application.Run()
                             End Sub) With {.IsBackground = True}
        ' WinForms needs a single-threaded apartment.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ready.Wait(20000), "no UI thread")
    End Sub

    Private Sub StartServer()
        ' The port goes to the server as its argument. Stdin is redirected for Send, and stdout is
        ' redirected for Seen.
        Dim info As New ProcessStartInfo("mono", """" & ServerExe & """ " & port) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        server = Process.Start(info)
        ' The handler is attached before BeginOutputReadLine, so no line is missed. Null Data
        ' marks the end of the stream.
        AddHandler server.OutputDataReceived, Sub(s, e)
                                                  If e.Data IsNot Nothing Then SyncLock lines : lines.Add(e.Data) : End SyncLock
                                              End Sub
        server.BeginOutputReadLine()
        ' If the process exits, SpinUntil returns True early, but the Not HasExited term then
        ' makes up False.
        Dim up = SpinWait.SpinUntil(Function() Seen("listening") OrElse server.HasExited, 20000) AndAlso Not server.HasExited
        ' A failed constructor gets no Dispose: a stand-in left on its port would fail every later run.
        If Not up AndAlso Not server.HasExited Then server.Kill()
        Assert.True(up, "stand-in did not start on port " & port)
    End Sub

    ''' <summary>
    ''' This is a substring match over every line since the last Clear, so an earlier match stays
    ''' true until lines.Clear.
    ''' </summary>
    Private Function Seen(text As String) As Boolean
        SyncLock lines
            Return lines.Any(Function(l) l.Contains(text))
        End SyncLock
    End Function

    ''' <summary>
    ''' Only the lines the server received, those starting with "RX ", joined for assertion
    ''' messages.
    ''' </summary>
    Private Function Rx() As String
        SyncLock lines
            Return String.Join(" | ", lines.Where(Function(l) l.StartsWith("RX ")))
        End SyncLock
    End Function

    Private Shared Function WaitFor(cond As Func(Of Boolean)) As Boolean
        ' Returns whether cond became true within 8 seconds.
        Return SpinWait.SpinUntil(cond, 8000)
    End Function

    ''' <summary>Runs on the form's thread, where the user's clicks run.</summary>
    Private Sub OnUi(action As Action)
        ' Invoke is synchronous, so an exception in action surfaces in the test.
        form.Invoke(action)
    End Sub

    ''' <summary>Raises a control's own event (Click, DoubleClick, CellDoubleClick) as a user action does.</summary>
    Private Shared Sub Raise(target As Object, onMethod As String, args As EventArgs)
        ' The On* method is found by name and the runtime type of args. NonPublic is needed
        ' because these handlers are protected.
        target.GetType().GetMethod(onMethod, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
    End Sub

    Private Function Find(name As String) As Control
        ' Searches all nested controls; First throws if none has the name.
        Return form.Controls.Find(name, True).First()
    End Function

    ''' <summary>Fills Form1's spot grid with one spot, as the cluster code does.</summary>
    Private Sub AddGridSpot(dx As String, freq As Double, mode As String, country As String)
        OnUi(Sub()
                 ' InitSpotTable is non-public, so reflection is used to call it before rows are
                 ' added to the shared Form1.spotTable.
                 GetType(Form1).GetMethod("InitSpotTable", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, Nothing)
                 Form1.spotTable.Rows.Add(dx, Nothing, country, freq, mode, "20 M", DateTime.UtcNow, "DL9XX", "test")
             End Sub)
        ' Waits until the grid shows at least one row.
        Assert.True(WaitFor(Function() CType(Find("DataGridViewSpots"), DataGridView).Rows.Count > 0))
    End Sub

    Private Sub Send(command As String)
        ' The server takes text commands on stdin, for example "vfo 0 0 7012345".
        server.StandardInput.WriteLine(command)
    End Sub

    <Fact>
    Public Sub ConnectsShowsStatusAndReconnectsAfterServerRestart()
        Assert.True(WaitFor(Function() lastStatus = "running:connected"), lastStatus)
        ' After the kill, lines are cleared so that "CONNECT " can only come from the restarted
        ' server on the same port.
        server.Kill()
        Assert.True(WaitFor(Function() lastStatus.StartsWith("error:")), lastStatus)
        SyncLock lines : lines.Clear() : End SyncLock
        StartServer()
        Assert.True(WaitFor(Function() lastStatus = "running:connected" AndAlso Seen("CONNECT ")), lastStatus)
        Assert.True(form.commStateTCI)
    End Sub

    <Fact>
    Public Sub SpotGoesOutAsSpotLineWithColourAndSpotNoMode()
        OnUi(Sub() form.TCI.sendSpotAsync(True, "DL1ABC", 14025.1, "DL9XX", "cw test", 65280, "CW", 0, "EU", "Germany", DateTime.UtcNow, Nothing, False, 0, "EU", Nothing))
        ' The frequency is passed in kHz and expected in Hz: 14025.1 becomes 14025100. The colour
        ' 65280 passes through unchanged.
        Assert.True(WaitFor(Function() Seen("RX SPOT:DL1ABC,CW,14025100,65280,[json]{""spotter"":""DL9XX"",""comment"":""cw test""")), Rx())
        ' With TCISpotNoMode set, the mode field of the SPOT line is expected empty:
        ' "JA1XYZ,,7074000".
        Form1.TCISpotNoMode = True
        OnUi(Sub() form.TCI.sendSpotAsync(True, "JA1XYZ", 7074.0, "DL9XX", "ft8", 255, "FT8", 0, "AS", "Japan", DateTime.UtcNow, Nothing, False, 0, "EU", Nothing))
        Assert.True(WaitFor(Function() Seen("RX SPOT:JA1XYZ,,7074000,255,")), Rx())
    End Sub

    <Fact>
    Public Sub RadioVfoAndModeFeedTheFormAndRadioState()
        ' The values are in Hz, and the form is expected in kHz: 7012345 becomes 7012.345. The
        ' label text "345" matches the last three digits.
        Send("vfo 0 0 7012345")
        Send("vfo 0 1 7020000")
        Send("mode 0 cw")
        Assert.True(WaitFor(Function() form.FreqVFOA = 7012.345 AndAlso form.FreqVFOB = 7020 AndAlso form.modeVFOA = "cw"))
        Assert.Equal("345", Find("LblRX0small").Text)
        ' RadioState is read by reflection; 7012.345 with cw is expected as band "40 M" and mode
        ' group "CW".
        Dim radioState = GetType(Form1).Assembly.GetType("Cluster_TCI_Bridge.RadioState")
        Assert.Equal("40 M", radioState.GetProperty("CurrentBand").GetValue(Nothing))
        Assert.Equal("CW", radioState.GetProperty("CurrentModeGroup").GetValue(Nothing))
    End Sub

    <Fact>
    Public Sub DoubleClickOnGridSpotTunesTheRadio()
        AddGridSpot("DL1ABC", 14025.1, "CW", "Germany")
        ' A double-click on row 0, column 0 is expected to send spot_simulate_click, VFO and
        ' MODULATION, and then to update VFO A once the server reflects the change.
        OnUi(Sub() Raise(Find("DataGridViewSpots"), "OnCellDoubleClick", New DataGridViewCellEventArgs(0, 0)))
        Assert.True(WaitFor(Function() Seen("RX spot_simulate_click:DL1ABC,14025100;")), Rx())
        Assert.True(Seen("RX VFO:0,0,14025100;") AndAlso Seen("RX MODULATION:0,"))
        Assert.True(WaitFor(Function() form.FreqVFOA = 14025.1))
    End Sub

    <Fact>
    Public Sub ClickInMapPopupTunesTheRadio()
        Dim clu As New Cluster(50, 10, 5)
        clu.Spots.Add(New SpotInfo("Germany", "DK2XX", "DL9XX", 7025.5, "EU", "CW", "1200", 50, 10, DateTime.UtcNow))
        OnUi(Sub()
                 Dim popup As New CircleDetailData(clu)
                 Dim label = popup.Controls.OfType(Of Label)().First(Function(l) TypeOf l.Tag Is SpotInfo)
                 ' The popup's first label tagged with a SpotInfo is clicked with the left button,
                 ' as a user would.
                 Raise(label, "OnClick", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
             End Sub)
        Assert.True(WaitFor(Function() Seen("RX spot_simulate_click:DK2XX,7025500;") AndAlso Seen("RX MODULATION:0,")), Rx())
        Assert.True(Seen("RX VFO:0,0,7025500;"))
        Assert.True(WaitFor(Function() form.FreqVFOA = 7025.5))
    End Sub

    <Fact>
    Public Sub DoubleClickInAlertWindowTunesTheRadio()
        OnUi(Sub()
                 Dim notify As New FormNotify()
                 ' 21074.0 kHz is expected on the wire as 21074000 Hz.
                 notify.ShowNotification("DX", "VK2AB", "Australia", 21074.0, "FT8", -33, 151)
                 Dim list = CType(notify.Controls.Find("lstContent", True).First(), ListBox)
                 list.SelectedIndex = 0
                 Raise(list, "OnDoubleClick", EventArgs.Empty)
             End Sub)
        Assert.True(WaitFor(Function() Seen("RX MODULATION:0,")), Rx())
        Assert.True(Seen("RX VFO:0,0,21074000;") AndAlso Seen("RX spot_simulate_click:VK2AB,21074000;"))
        Assert.True(WaitFor(Function() form.FreqVFOA = 21074))
    End Sub

    <Fact>
    Public Sub DebugSendBoxAndSendAllSpots()
        OnUi(Sub()
                 ' Raw command text typed in tbSend is expected to reach the server unchanged and
                 ' to move VFO B to 7100.
                 Find("tbSend").Text = "VFO:0,1,7100000;"
                 Raise(Find("btnSend"), "OnClick", EventArgs.Empty)
             End Sub)
        Assert.True(WaitFor(Function() Seen("RX VFO:0,1,7100000;") AndAlso form.FreqVFOB = 7100))
        AddGridSpot("DL1ABC", 14025.1, "CW", "Germany")
        ' Button3 is expected to send the grid's spot as a SPOT line.
        OnUi(Sub() Raise(Find("Button3"), "OnClick", EventArgs.Empty))
        Assert.True(WaitFor(Function() Seen("RX SPOT:DL1ABC,CW,14025100,")), Rx())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Finally still kills the server, clears Form1.Current and deletes the temp ini when
        ' closing or disposing throws.
        Form1.isShuttingDown = True
        Try
            form.TCI.CloseConnection()
            OnUi(Sub() form.Dispose())
        Finally
            Form1.Current = Nothing
            If Not server.HasExited Then server.Kill()
            server.Dispose()
            File.Delete(ini)
        End Try
    End Sub
End Class
