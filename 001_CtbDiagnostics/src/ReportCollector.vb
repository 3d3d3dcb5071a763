' Builds a local support ZIP for Cluster-TCI-Bridge. CreateZip gathers environment and registry
' details plus the DiagnosticReadiness snapshot into a report buffer. It writes settings
' snapshots, a file inventory, the three newest logs and matching Application events into an
' archive at a temporary ".partial" path, then moves it onto the destination. Each helper catches
' its own failures and adds text to a shared issues list. That list is printed into report.txt and
' picks the returned status message. report.txt is written last so it carries the notes every
' earlier step appended.
Imports System.Diagnostics.Eventing.Reader
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Public NotInheritable Class ReportCollector
    Private Sub New()
    End Sub

    Public Shared Function CreateZip(sourceDirectory As String, destination As String) As String
        Dim report As New StringBuilder()
        Dim issues As New List(Of String)()
        Dim folder As String = Path.GetFullPath(sourceDirectory)
        Dim output As String = Path.GetFullPath(destination)
        ' The random suffix keeps concurrent runs and leftovers apart, since CreateNew below
        ' throws if the file already exists.
        Dim [partial] As String = output & "." & Guid.NewGuid().ToString("N") & ".partial"

        report.AppendLine("Cluster-TCI-Bridge diagnostic report")
        report.AppendLine("Created: " & DateTimeOffset.Now.ToString("O", CultureInfo.InvariantCulture))
        report.AppendLine("CTB folder: " & folder)
        report.AppendLine("Collector: " & GetType(ReportCollector).Assembly.GetName().Version.ToString())
        report.AppendLine("Windows: " & Environment.OSVersion.ToString())
        report.AppendLine("64-bit OS: " & Environment.Is64BitOperatingSystem.ToString())
        report.AppendLine("64-bit collector: " & Environment.Is64BitProcess.ToString())
        report.AppendLine("CLR: " & Environment.Version.ToString())

        Dim readiness As DiagnosticReadiness = DiagnosticReadiness.Inspect(folder)
        report.AppendLine("Debug file logging enabled: " & readiness.DebugEnabled.ToString())
        report.AppendLine("Log level Extended: " & readiness.ExtendedLogging.ToString())
        report.AppendLine("CTB log files found: " & readiness.LogCount.ToString())
        If readiness.InspectionError <> "" Then
            issues.Add("Logging precheck incomplete: " & readiness.InspectionError)
        End If

        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                If key IsNot Nothing Then
                    For Each name As String In {"ProductName", "DisplayVersion", "CurrentBuildNumber", "UBR"}
                        ' Convert.ToString turns a missing value (Nothing) into an empty string,
                        ' so absent values print as "Name: ".
                        report.AppendLine(name & ": " & Convert.ToString(key.GetValue(name), CultureInfo.InvariantCulture))
                    Next
                End If
            End Using
            Using dotnet As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                If dotnet IsNot Nothing Then
                    report.AppendLine(".NET Framework Release: " & Convert.ToString(dotnet.GetValue("Release"), CultureInfo.InvariantCulture))
                End If
            End Using
        Catch ex As Exception
            issues.Add("System registry details unavailable: " & ex.Message)
        End Try

        Try
            Using destinationStream As New FileStream([partial], FileMode.CreateNew, FileAccess.Write, FileShare.None)
                ' The archive must be disposed before the move below, because its central
                ' directory is written on dispose.
                Using zip As New ZipArchive(destinationStream, ZipArchiveMode.Create)
                    AddSnapshot(zip, Path.Combine(folder, "Cluster-TCI-Bridge.ini"), "settings/Cluster-TCI-Bridge.ini", report, issues)
                    AddSnapshot(zip, Path.Combine(folder, "Cluster-TCI-Bridge.exe.config"), "settings/Cluster-TCI-Bridge.exe.config", report, issues)
                    AddFileInventory(zip, folder, issues)

                    Try
                        Dim logsFolder As String = Path.Combine(folder, "Logs")
                        If Directory.Exists(logsFolder) Then
                            ' Newest by last write time, with name descending as a tiebreak when
                            ' times are equal; at most three files.
                            Dim logs As FileInfo() = New DirectoryInfo(logsFolder).
                                GetFiles("Cluster-TCI-Bridge_*.log").
                                OrderByDescending(Function(info) info.LastWriteTimeUtc).
                                ThenByDescending(Function(info) info.Name).
                                Take(3).
                                ToArray()
                            If logs.Length = 0 Then issues.Add("No CTB log files found in " & logsFolder)
                            For Each log As FileInfo In logs
                                AddSnapshot(zip, log.FullName, "logs/" & log.Name, report, issues)
                            Next
                        Else
                            issues.Add("Logs folder not found: " & logsFolder)
                        End If
                    Catch ex As Exception
                        issues.Add("Could not list CTB logs: " & ex.Message)
                    End Try

                    ' DescribeExecutable and AddEvents append to the report, so they must run
                    ' before report.txt is written.
                    Dim executable As String = Path.Combine(folder, "Cluster-TCI-Bridge.exe")
                    DescribeExecutable(executable, report, issues)
                    AddEvents(zip, report, issues)
                    report.AppendLine()
                    report.AppendLine("Collection notes / missing items:")
                    If issues.Count = 0 Then report.AppendLine("None.")
                    For Each issue As String In issues
                        report.AppendLine("- " & issue)
                    Next
                    report.AppendLine()
                    report.AppendLine("This archive was created locally. No data was uploaded or sent.")

                    WriteText(zip, "report.txt", report.ToString())
                    WriteText(zip, "README.txt", "Please attach this ZIP to your CTB support reply." & Environment.NewLine &
                              "Includes settings, the newest CTB logs and CTB-related Windows Application events." & Environment.NewLine &
                              "Missing or inaccessible items are listed in report.txt. Original files were not changed.")
                End Using
            End Using
            ' File.Replace requires an existing destination, so a first run uses Move instead.
            If File.Exists(output) Then File.Replace([partial], output, Nothing) Else File.Move([partial], output)
        Finally
            ' After a successful move the partial file is gone. On any earlier exception it is
            ' deleted here and the exception still leaves CreateZip.
            If File.Exists([partial]) Then File.Delete([partial])
        End Try

        If issues.Count <> 0 Then Return "Some items were unavailable; see report.txt inside the ZIP."
        Return "Collection completed."
    End Function

    ''' <summary>
    ''' Lists top-level .dll and .exe files in the CTB folder and its x86 and x64 subfolders,
    ''' skipping absent subfolders. Each entry gets size, UTC time, versions, assembly identity and
    ''' SHA-256. Per-file failures go into the inventory text with the full exception. Listing
    ''' failures go to issues.
    ''' </summary>
    Private Shared Sub AddFileInventory(zip As ZipArchive, folder As String, issues As List(Of String))
        Dim inventory As New StringBuilder()
        For Each roleFolder As String In {folder, Path.Combine(folder, "x86"), Path.Combine(folder, "x64")}
            If Not Directory.Exists(roleFolder) Then Continue For
            Try
                For Each candidate As FileInfo In New DirectoryInfo(roleFolder).
                        GetFiles().
                        Where(Function(f) f.Extension.Equals(".dll", StringComparison.OrdinalIgnoreCase) OrElse
                                         f.Extension.Equals(".exe", StringComparison.OrdinalIgnoreCase))
                    Try
                        Dim version As FileVersionInfo = FileVersionInfo.GetVersionInfo(candidate.FullName)
                        inventory.AppendLine(candidate.FullName & "; bytes=" & candidate.Length &
                                             "; modifiedUTC=" & candidate.LastWriteTimeUtc.ToString("O") &
                                             "; fileVersion=" & version.FileVersion &
                                             "; productVersion=" & version.ProductVersion)
                        Try
                            ' Non-managed files throw BadImageFormatException here. Any other
                            ' exception falls to the outer Catch and skips this file's hash.
                            inventory.AppendLine("  Assembly: " & System.Reflection.AssemblyName.GetAssemblyName(candidate.FullName).FullName)
                        Catch ex As BadImageFormatException
                            inventory.AppendLine("  Native executable/library (no managed assembly identity)")
                        End Try
                        ' These share flags let the hash read files another process holds open for
                        ' writing or deletion.
                        Using stream As New FileStream(candidate.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                            Using sha As SHA256 = SHA256.Create()
                                ' Uppercase hex with dashes removed, for example bytes 0A 1B
                                ' become "0A1B".
                                inventory.AppendLine("  SHA256: " & BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", ""))
                            End Using
                        End Using
                    Catch ex As Exception
                        inventory.AppendLine("  Inspection failed: " & ex.ToString())
                    End Try
                Next
            Catch ex As Exception
                issues.Add("File inventory incomplete for " & roleFolder & ": " & ex.Message)
            End Try
        Next
        WriteText(zip, "file-inventory.txt", inventory.ToString())
    End Sub

    ''' <summary>
    ''' Copies at most the length seen when the file was opened, so a log still being appended
    ''' cannot keep the loop running. A file that shrinks ends the loop early and is noted as an
    ''' issue.
    ''' </summary>
    Private Shared Sub AddSnapshot(zip As ZipArchive, source As String, entryName As String, notes As StringBuilder, issues As List(Of String))
        Try
            Using stream As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Dim length As Long = stream.Length
                ' The entry is created only after the open succeeded, so an unreadable file leaves
                ' no entry. A read failure midway leaves a partial entry and no "Included" note.
                Using output As Stream = zip.CreateEntry(entryName, CompressionLevel.Optimal).Open()
                    Dim remaining As Long = length
                    ' VB arrays take an upper bound, giving 65,536 bytes. A 100,000-byte file is
                    ' read as 65,536 then 34,464 bytes.
                    Dim buffer(65535) As Byte
                    Do While remaining > 0
                        Dim count As Integer = stream.Read(buffer, 0, CInt(Math.Min(CLng(buffer.Length), remaining)))
                        If count = 0 Then Exit Do
                        output.Write(buffer, 0, count)
                        remaining -= count
                    Loop
                    If remaining > 0 Then issues.Add("File shortened while collecting: " & source)
                End Using
                ' Reports the length taken at open, even when fewer bytes were copied.
                notes.AppendLine("Included: " & source & " (snapshot up to " & length.ToString(CultureInfo.InvariantCulture) & " bytes)")
            End Using
        Catch ex As Exception
            issues.Add("Could not collect " & source & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Failures reading the executable go to issues. Then every process named Cluster-TCI-Bridge is
    ''' listed, including ones started from other folders.
    ''' </summary>
    Private Shared Sub DescribeExecutable(executable As String, notes As StringBuilder, issues As List(Of String))
        Try
            Dim version As FileVersionInfo = FileVersionInfo.GetVersionInfo(executable)
            notes.AppendLine("CTB EXE: " & executable)
            notes.AppendLine("CTB file version: " & version.FileVersion)
            notes.AppendLine("CTB product version: " & version.ProductVersion)
            Using stream As New FileStream(executable, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using sha As SHA256 = SHA256.Create()
                    notes.AppendLine("CTB SHA256: " & BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", ""))
                End Using
            End Using
        Catch ex As Exception
            issues.Add("CTB executable details unavailable: " & ex.Message)
        End Try

        For Each runningProcess As Process In Process.GetProcessesByName("Cluster-TCI-Bridge")
            Using runningProcess
                Try
                    ' MainModule and StartTime can throw for processes this one cannot access;
                    ' that is noted in the report, not in issues.
                    notes.AppendLine("Running CTB: PID=" & runningProcess.Id.ToString() &
                                     "; path=" & runningProcess.MainModule.FileName &
                                     "; started=" & runningProcess.StartTime.ToString("O"))
                Catch ex As Exception
                    notes.AppendLine("Running CTB process details unavailable: " & ex.Message)
                End Try
            End Using
        Next
    End Sub

    ''' <summary>
    ''' A case-insensitive substring match on either the raw XML or the rendered text; a Nothing
    ''' argument simply does not match.
    ''' </summary>
    Public Shared Function IsCtbEvent(xml As String, description As String) As Boolean
        Return (xml IsNot Nothing AndAlso xml.IndexOf("Cluster-TCI-Bridge", StringComparison.OrdinalIgnoreCase) >= 0) OrElse
               (description IsNot Nothing AndAlso description.IndexOf("Cluster-TCI-Bridge", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Private Shared Function AddEvents(zip As ZipArchive, notes As StringBuilder, issues As List(Of String)) As Integer
        Dim collected As Integer = 0
        Dim summary As New StringBuilder()
        summary.AppendLine("CTB-related Windows Application events from the last 7 days (newest first).")
        summary.AppendLine("Event IDs: 1000, 1001, 1005, 1026. Matching events include rendered text and full XML.")
        Try
            ' The event reader lives in ReadEvents, so a runtime without System.Diagnostics.Eventing
            ' fails inside this Try and is noted like any other collection error.
            ReadEvents(zip, summary, collected)
            summary.AppendLine()
            summary.AppendLine("Matching events collected: " & collected.ToString())
            ' Equality with 100 means ReadEvents stopped at its cap, not that more events
            ' certainly exist.
            If collected = 100 Then summary.AppendLine("Collection limited to the 100 newest matching events.")
        Catch ex As Exception
            issues.Add("Windows event collection incomplete: " & ex.Message)
            summary.AppendLine("Event collection error: " & ex.ToString())
        End Try
        ' Written after the Try so the file always exists and holds any partial results plus the
        ' error.
        WriteText(zip, "events/Windows-Application-events.txt", summary.ToString())
        notes.AppendLine("CTB Windows events included: " & collected.ToString())
        Return collected
    End Function

    ''' <summary>
    ''' Reads Application events with IDs 1000, 1001, 1005 or 1026 newest first. Their age is at
    ''' most 604800000 ms, which is 7 × 24 × 3600 × 1000, or 7 days. Reading stops after 100 matches
    ''' or when ReadEvent returns Nothing at the end of results or after the 5-second wait.
    ''' collected is ByRef so the caller keeps the count even if an exception interrupts the loop.
    ''' </summary>
    Private Shared Sub ReadEvents(zip As ZipArchive, summary As StringBuilder, ByRef collected As Integer)
        Dim query As String = "*[System[(EventID=1000 or EventID=1001 or EventID=1005 or EventID=1026) and " &
                              "TimeCreated[timediff(@SystemTime) <= 604800000]]]"
        Dim eventQuery As New EventLogQuery("Application", PathType.LogName, query) With {.ReverseDirection = True}
        Using reader As New EventLogReader(eventQuery)
            Do While collected < 100
                Using eventRecord As EventRecord = reader.ReadEvent(TimeSpan.FromSeconds(5))
                    If eventRecord Is Nothing Then Exit Do
                    Dim xml As String = eventRecord.ToXml()
                    Dim description As String = ""
                    Try
                        description = eventRecord.FormatDescription()
                    Catch ex As Exception
                        description = "Event message could not be formatted: " & ex.Message
                    End Try
                    ' The text filter runs only after rendering, so non-matching events are read
                    ' and discarded without counting toward the cap.
                    If Not IsCtbEvent(xml, description) Then Continue Do
                    collected += 1
                    summary.AppendLine()
                    summary.AppendLine("Time: " & If(eventRecord.TimeCreated.HasValue, eventRecord.TimeCreated.Value.ToString("O"), "unknown"))
                    summary.AppendLine("Provider: " & eventRecord.ProviderName & "; Event ID: " & eventRecord.Id.ToString() & "; Record ID: " & eventRecord.RecordId.ToString())
                    summary.AppendLine(description)
                    ' For example, the seventh match with ID 1000 becomes
                    ' "events/007-event-1000.xml".
                    WriteText(zip, "events/" & collected.ToString("000") & "-event-" & eventRecord.Id.ToString() & ".xml", xml)
                End Using
            Loop
        End Using
    End Sub

    Private Shared Sub WriteText(zip As ZipArchive, name As String, text As String)
        ' UTF8Encoding(False) omits the byte-order mark. Disposing the writer closes the entry
        ' stream, which Create mode needs before the next entry can be created.
        Using writer As New StreamWriter(zip.CreateEntry(name, CompressionLevel.Optimal).Open(), New UTF8Encoding(False))
            writer.Write(text)
        End Using
    End Sub
End Class
