''' <summary>
''' Starts Cluster-TCI-Bridge.exe (its application class and Form1_Load) in a folder of its own, as
''' the README's start command does, and reads back what it wrote beside itself.
''' </summary>
Public Class ClusterTCIBridgeStartTests
    <Fact>
    Public Sub StartWritesVersionAndLog()
        ' A fresh GUID-named folder per run keeps runs apart, and the exe writes its INI and Logs
        ' folder beside itself there.
        Dim folder = Path.Combine(Path.GetTempPath(), "ctbstart-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' Every file of the test output folder is copied, so the exe finds its dependencies next
        ' to it.
        For Each f In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        ' The shipped country file, so that no download prompt stops the start.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "002_ClusterTCIBridge", "src", "Resources", "cty.dat"),
                  Path.Combine(folder, "cty.dat"))
        Dim ini = Path.Combine(folder, "Cluster-TCI-Bridge.ini")
        ' Debug=1 is what makes the program write the log read below. The INI has no [TCI] section
        ' and no Version key, so the asserts after the loop pass only if the program adds them on
        ' start.
        File.WriteAllText(ini, "[General]" & vbCrLf & "RadioType=TCI" & vbCrLf & "[Misc]" & vbCrLf & "Debug=1" & vbCrLf &
                          "[Telnet]" & vbCrLf & "Host=127.0.0.1" & vbCrLf & "Port=1" & vbCrLf & "User=DL1TST" & vbCrLf & "Auto=1" & vbCrLf)
        Dim p = Process.Start(New ProcessStartInfo(Path.Combine(folder, "Cluster-TCI-Bridge.exe")) With {.UseShellExecute = False, .WorkingDirectory = folder})
        Try
            Dim logText = ""
            Dim deadline = Date.Now.AddSeconds(60)
            ' Polls every 500 ms for up to 60 s. A timeout is not reported here; the asserts after
            ' the loop fail instead.
            Do While Date.Now < deadline AndAlso Not logText.Contains("Form1: Load() LoadUserMaps()")
                Threading.Thread.Sleep(500)
                Dim logs = If(Directory.Exists(Path.Combine(folder, "Logs")), Directory.GetFiles(Path.Combine(folder, "Logs"), "Cluster-TCI-Bridge_*.log"), {})
                ' The log is read only when exactly one matching file exists; with zero or
                ' several, logText keeps its last value.
                If logs.Length = 1 Then
                    ' FileShare.ReadWrite lets the file be opened while the running program still
                    ' has it open for writing.
                    Using r As New StreamReader(New FileStream(logs(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        logText = r.ReadToEnd()
                    End Using
                End If
            Loop
            Assert.Contains("Form1: Load() Start Debug Log", logText)
            Assert.Contains("Form1: Load() LoadUserMaps()", logText)
            Dim lines = File.ReadAllLines(ini)
            Assert.Contains("Version=1.0.0", lines)
            Assert.Contains("[TCI]", lines)
            Assert.False(p.HasExited)
        Finally
            ' The process must be gone before the folder holding its exe and open log can be
            ' deleted.
            If Not p.HasExited Then p.Kill()
            p.WaitForExit(10000)
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
