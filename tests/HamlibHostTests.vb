''' <summary>
''' Runs out/HamlibHost/HamlibHost.exe as 002 does (stdin commands, framed replies) against the
''' real libhamlib and its Dummy rig (model 1).
''' </summary>
Public Class HamlibHostTests
    Private Shared ReadOnly HostExe As String =
        Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "HamlibHost", "HamlibHost.exe"))

    ''' <summary>Every line the last Run read, replies and log lines alike.</summary>
    Private Shared output As List(Of String)

    ''' <summary>Feeds the lines, closes stdin and returns the text of every reply block.</summary>
    Private Shared Function Run(ParamArray commands As String()) As List(Of String)
        Dim info As New ProcessStartInfo(HostExe) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Assert.Equal("READY", p.StandardOutput.ReadLine().Trim(ChrW(&HFEFF)))
            For Each c In commands
                p.StandardInput.WriteLine(c)
            Next
            p.StandardInput.Close()
            Dim lines = p.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.None).Select(Function(l) l.Trim()).ToList()
            output = lines
            Assert.True(p.WaitForExit(20000))
            Dim replies As New List(Of String)
            For i = 0 To lines.Count - 2
                If lines(i) = "<BEGIN>" Then replies.Add(lines(i + 1))
            Next
            Return replies
        End Using
    End Function

    <Fact>
    Public Sub ConnectTwiceAndDisconnect()
        Assert.Equal({"CONNECT=True", "CONNECT=True", "DISCONNECTED", "NO_RIG", "NO_RIG"},
                     Run("connect 1 /dev/null 9600", "connect 1 /dev/null 9600", "disconnect", "freq 0", "exit"))
        ' The first rig is closed when the second connect replaces it, the second at disconnect.
        Assert.Equal(2, output.LongCount(Function(l) l = "Hamlib.Dispose(): closing rig"))
    End Sub

    <Fact>
    Public Sub FailedOpenLeavesNoRig()
        ' Hamlib model 3073 is a serial radio; the port does not exist, so rig_open fails.
        Assert.Equal({"CONNECT=False", "MODE0=NONE", "DISCONNECTED"}, Run("connect 3073 /dev/ttyNOPE 19200", "mode 0"))
    End Sub

    <Fact>
    Public Sub FreqsetEachVfoReadsBack()
        Dim r = Run("connect 1 /dev/null 9600", "freqset 0 14074000", "freqset 1 7074000", "freq 0", "freq 1")
        Assert.Equal({"FREQSET0=OK", "FREQSET1=OK", "FREQ0=14074000", "FREQ1=7074000"}, r.Skip(1).Take(4))
    End Sub

    <Fact>
    Public Sub ModesetEachVfoReadsBack()
        Dim r = Run("connect 1 /dev/null 9600", "modeset 0 CW", "modeset 1 DIGU", "mode 0", "mode 1", "modeset 0 RTTY", "mode 0")
        Assert.Equal({"MODESET0=OK", "MODESET1=OK", "MODE0=CW", "MODE1=DIGU", "MODESET0=OK", "MODE0=RTTY"}, r.Skip(1).Take(6))
    End Sub

    <Fact>
    Public Sub ListWritesRigListBesideExe()
        Dim file = Path.Combine(Path.GetDirectoryName(HostExe), "riglist.txt")
        Assert.Equal("LIST_SAVED:" & file, Run("list")(0))
        Assert.Contains("1;Hamlib;Dummy", IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub ErrorRepliesKeepTheHostRunning()
        Assert.Equal({"NO_RIG", "UNKNOWN:hello there", "CONNECT_ERROR=Conversion from string ""abc"" to type 'Integer' is not valid.",
                      "CONNECT=True", "FREQSET_ERROR=InvalidParameters", "MODESET_ERROR=InvalidParameters",
                      "MODESET_ERROR=UnknownMode:XYZ", "DISCONNECTED"},
                     Run("freq 0", "hello there", "connect abc", "connect 1 /dev/null 9600", "freqset 0", "modeset 1", "modeset 0 xyz"))
    End Sub
End Class
