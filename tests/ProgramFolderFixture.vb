Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' A temp copy of out/ with the shipped cty.dat, in which 002 starts from its own start and the
''' stand-ins run as processes; the program's INI and logs are read back from it.
''' </summary>
Public MustInherit Class ProgramFolderFixture
    Implements IDisposable
    ''' <summary>
    ''' A unique temp folder for each fixture; the program starts here with it as its working
    ''' directory.
    ''' </summary>
    Public ReadOnly Folder As String
    ''' <summary>
    ''' The parent of the test binaries' folder; the program files and stubs/ are found relative to
    ''' it.
    ''' </summary>
    Protected ReadOnly outDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    ''' <summary>
    ''' Every started process is kept here so Dispose can end it.
    ''' </summary>
    Private ReadOnly procs As New List(Of Process)

    Protected Sub New(prefix As String)
        Folder = Path.Combine(Path.GetTempPath(), prefix & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        ' Copies only the files directly in outDir, not subfolders; the folder is new, so
        ' File.Copy never meets an existing file.
        For Each f In Directory.GetFiles(outDir) : File.Copy(f, Path.Combine(Folder, Path.GetFileName(f))) : Next
        File.Copy(Path.Combine(outDir, "..", "002_ClusterTCIBridge", "src", "Resources", "cty.dat"), Path.Combine(Folder, "cty.dat"))
    End Sub

    ''' <summary>Starts an exe under mono (any other program as it is) in the folder; its output lines go to sink.</summary>
    Protected Function Start(exe As String, args As String, Optional sink As StringBuilder = Nothing) As Process
        ' An .exe runs under mono with its path quoted; any other program runs as it is.
        Dim psi As New ProcessStartInfo(If(exe.EndsWith(".exe"), "mono", exe), If(exe.EndsWith(".exe"), $"""{exe}"" {args}", args)) With {
            .UseShellExecute = False, .WorkingDirectory = Folder, .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True}
        ' MONO_IOMAP=all lets Mono resolve file paths regardless of letter case.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("PULSE_RUNTIME_PATH") = Path.Combine(Folder, "pulse")
        Dim p = Process.Start(psi)
        ' Only standard output reaches the sink, and only under a lock on it; null Data marks the
        ' end of the stream.
        AddHandler p.OutputDataReceived, Sub(s, e) If sink IsNot Nothing AndAlso e.Data IsNot Nothing Then SyncLock sink : sink.AppendLine(e.Data) : End SyncLock
        ' Both streams are read asynchronously so that a full pipe cannot block the child;
        ' standard error is read but dropped.
        p.BeginOutputReadLine() : p.BeginErrorReadLine()
        procs.Add(p)
        Threading.Thread.Sleep(400)
        Return p
    End Function

    Public Function Ini() As String
        Return ReadShared(Path.Combine(Folder, "Cluster-TCI-Bridge.ini"))
    End Function

    Public Function Log() As String
        If Not Directory.Exists(Path.Combine(Folder, "Logs")) Then Return ""
        Return String.Concat(Directory.GetFiles(Path.Combine(Folder, "Logs"), "*.log").Select(AddressOf ReadShared))
    End Function

    Private Shared Function ReadShared(f As String) As String
        If Not File.Exists(f) Then Return ""
        ' ReadWrite and Delete sharing let the file be read while the program still holds it open
        ' for writing.
        Using s As New FileStream(f, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete), r As New StreamReader(s)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Polls every 100 ms and pumps WinForms messages in between; it throws TimeoutException once
    ''' the time has passed.
    ''' </summary>
    Public Shared Sub Wait(cond As Func(Of Boolean), seconds As Integer)
        Dim until = DateTime.UtcNow.AddSeconds(seconds)
        Do Until cond()
            If DateTime.UtcNow > until Then Throw New TimeoutException("condition not met in " & seconds & " s")
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>
    ''' Each kill and wait is guarded on its own, so one failure does not stop the other processes
    ''' or the folder removal.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        For Each p In procs
            Try
                If Not p.HasExited Then p.Kill()
                p.WaitForExit(3000)
            Catch
            End Try
        Next
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub
End Class
