''' <summary>
''' HamlibManager as Form1 joins it (Connect from initApp's worker, the 500 ms poll, SetFrequency/SetMode as a
''' spot double-click sends them, Shutdown at program exit) against the real HamlibHost.exe and libhamlib's
''' Dummy rig (model 1), with Form1's band handler as Form1_Load registers it (ClearOnBandChange).
''' </summary>
Public Class HamlibTests
    Private Shared Function Band() As String
        ' RadioState is a Friend module of 002: read through reflection.
        Return GetType(Cluster_TCI_Bridge.HamlibManager).Assembly.GetType("Cluster_TCI_Bridge.RadioState").GetProperty("CurrentBand").GetValue(Nothing)
    End Function

    ''' <summary>Host processes started from the given folder (Mono runs the exe as "mono-sgen ... HamlibHost.exe").</summary>
    Private Shared Function HostsIn(dir As String) As Integer
        Return Directory.GetDirectories("/proc").Where(Function(d) Path.GetFileName(d).All(AddressOf Char.IsDigit)).Count(
            Function(d)
                Try
                    Return File.ReadAllText(Path.Combine(d, "cmdline")).Contains(Path.Combine(dir, "HamlibHost.exe"))
                Catch
                    Return False
                End Try
            End Function)
    End Function

    Private Shared Sub Wait(cond As Func(Of Boolean))
        Dim sw = Stopwatch.StartNew()
        Do Until cond()
            Assert.True(sw.ElapsedMilliseconds < 8000, "condition not met in 8 s")
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    <Fact>
    Public Sub DummyRigPolledTunedAndShutDown()
        ' The program finds the host in HamlibHost\ beside itself, as the build lays out out/.
        Dim hostDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HamlibHost")
        Directory.CreateDirectory(hostDir)
        For Each f In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "HamlibHost"), "HamlibHost.exe*")
            File.Copy(f, Path.Combine(hostDir, Path.GetFileName(f)), True)
        Next
        Dim freqs As New Collections.Concurrent.ConcurrentQueue(Of Double)
        Dim m As New Cluster_TCI_Bridge.HamlibManager()
        AddHandler m.FrequencyChanged, Sub(hz, vfo) freqs.Enqueue(hz)
        ' Form1 on this thread with its spot table; the poll's band change must clear it here, on the UI thread.
        Dim f1 As New Cluster_TCI_Bridge.Form1() With {.ClearOnBandChange = True}
        Dim h = f1.Handle
        GetType(Cluster_TCI_Bridge.Form1).GetMethod("InitSpotTable", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f1, Nothing)
        Dim bandEvent = GetType(Cluster_TCI_Bridge.HamlibManager).Assembly.GetType("Cluster_TCI_Bridge.RadioState").GetEvent("CurrentBandChanged")
        Dim onBand = [Delegate].CreateDelegate(bandEvent.EventHandlerType, f1, "OnCurrentBandChanged")
        bandEvent.AddEventHandler(Nothing, onBand)
        Cluster_TCI_Bridge.Form1.spotTable.Rows.Add("JA1ABC")
        Dim clearedOn = -1
        AddHandler Cluster_TCI_Bridge.Form1.spotTable.TableCleared, Sub(s, e) clearedOn = Threading.Thread.CurrentThread.ManagedThreadId
        Try
            Assert.True(m.Connect(1, "/dev/null", 9600, 8000))
            Assert.Equal(1, HostsIn(hostDir))
            ' The Dummy rig starts on 145 MHz: the poll reports it and its band.
            Wait(Function() freqs.Contains(145000000.0) AndAlso Band() = "2 M")
            Assert.True(m.SetFrequency(0, 14025000.0))
            Assert.True(m.SetMode(0, "CW"))
            Wait(Function() freqs.Contains(14025000.0) AndAlso Band() = "20 M" AndAlso clearedOn <> -1)
            Assert.Equal(Threading.Thread.CurrentThread.ManagedThreadId, clearedOn)
            Assert.Equal("CW", m.GetMode(0))
            m.Shutdown()
            Assert.False(m.IsConnected)
            Wait(Function() HostsIn(hostDir) = 0)
        Finally
            bandEvent.RemoveEventHandler(Nothing, onBand)
            f1.Dispose()
            m.Shutdown()
            Directory.Delete(hostDir, True)
        End Try
    End Sub
End Class
