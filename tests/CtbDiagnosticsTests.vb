Imports System.IO.Compression
Imports CtbDiagnostics

''' <summary>
''' 001's jobs on a folder laid out as 002's output folder: the INI, the Logs folder and the exe.
''' </summary>
Public Class CtbDiagnosticsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own GUID-named folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "ctbdiag-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly ini As String = Path.Combine(folder, "Cluster-TCI-Bridge.ini")

    ''' <summary>
    ''' Only Logs is created. The INI is left absent, so each test can first check the missing-INI
    ''' case.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(folder, "Logs"))
    End Sub

    ''' <summary>
    ''' Runs after each test and removes the folder with everything the test and the code under test
    ''' wrote into it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' File i gets a digit suffix i and a last-write time that rises with i. Higher index means
    ''' newer, so name order and time order agree.
    ''' </summary>
    Private Sub AddLogs(count As Integer)
        For i = 1 To count
            File.WriteAllText(Path.Combine(folder, "Logs", $"Cluster-TCI-Bridge_2026120{i}.log"), $"log {i}")
            File.SetLastWriteTimeUtc(Path.Combine(folder, "Logs", $"Cluster-TCI-Bridge_2026120{i}.log"), New Date(2026, 12, i))
        Next
    End Sub

    <Fact>
    Public Sub InspectReadsMiscAndCountsLogs()
        Assert.False(DiagnosticReadiness.Inspect(folder).IniExists)
        ' Debug=0 sits under [General] and "debug = 1" sits lowercase and spaced under [misc].
        ' DebugEnabled is expected true, so Inspect must read the Misc section case-insensitively
        ' and trim around "=".
        File.WriteAllText(ini, "[General]" & vbCrLf & "Debug=0" & vbCrLf & "[misc]" & vbCrLf & "debug = 1" & vbCrLf & "LogLevel=extended" & vbCrLf)
        AddLogs(2)
        Dim state = DiagnosticReadiness.Inspect(folder)
        Assert.Equal("", state.InspectionError)
        Assert.True(state.IniExists AndAlso state.DebugEnabled AndAlso state.ExtendedLogging)
        Assert.Equal(2, state.LogCount)
    End Sub

    <Fact>
    Public Sub EnableLoggingWritesMiscKeys()
        ' With no INI, EnableLogging must throw and must not create the file.
        Assert.Throws(Of FileNotFoundException)(Sub() DiagnosticReadiness.EnableLogging(folder))
        Assert.False(File.Exists(ini))
        ' The [Telnet] key checks that lines outside Misc survive the rewrite.
        File.WriteAllText(ini, "[Misc]" & vbCrLf & "Debug=0" & vbCrLf & "[Telnet]" & vbCrLf & "IP=127.0.0.1" & vbCrLf)
        DiagnosticReadiness.EnableLogging(folder)
        Dim lines = File.ReadAllLines(ini)
        Assert.Contains("Debug=1", lines)
        Assert.Contains("LogLevel=Extended", lines)
        Assert.Contains("IP=127.0.0.1", lines)
    End Sub

    <Fact>
    Public Sub CreateZipCollectsSettingsLogsAndReport()
        File.WriteAllText(ini, "[Misc]" & vbCrLf & "Debug=1" & vbCrLf)
        ' Four logs are written, but only the three newest (suffixes 4, 3, 2) are expected in the
        ' ZIP, newest first.
        AddLogs(4)
        Dim target = Path.Combine(folder, "report.zip")
        Assert.Equal("Some items were unavailable; see report.txt inside the ZIP.", ReportCollector.CreateZip(folder, target))
        ' No *.partial file may remain in the folder after CreateZip returns.
        Assert.Empty(Directory.GetFiles(folder, "*.partial"))
        Using zip = ZipFile.OpenRead(target)
            Dim names = zip.Entries.Select(Function(e) e.FullName).ToList()
            Assert.Contains("settings/Cluster-TCI-Bridge.ini", names)
            Assert.Contains("file-inventory.txt", names)
            Assert.Equal({"logs/Cluster-TCI-Bridge_20261204.log", "logs/Cluster-TCI-Bridge_20261203.log", "logs/Cluster-TCI-Bridge_20261202.log"},
                         names.Where(Function(n) n.StartsWith("logs/")))
            Assert.Contains("README.txt", names)
            Assert.Contains("events/Windows-Application-events.txt", names)
            Dim report = New StreamReader(zip.GetEntry("report.txt").Open()).ReadToEnd()
            Assert.Contains("Debug file logging enabled: True", report)
            Assert.Contains("- Windows event collection incomplete: ", report)
        End Using
    End Sub
End Class
