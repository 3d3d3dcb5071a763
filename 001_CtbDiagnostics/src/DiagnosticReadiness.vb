' Reads and changes the diagnostic logging settings of Cluster-TCI-Bridge through the Win32
' private-profile (INI) functions. Inspect takes a snapshot of the state: whether the INI exists,
' whether its Misc section has Debug=1 and LogLevel=Extended, and how many matching log files sit
' in the Logs subfolder. EnableLogging first checks that the INI exists and that no matching
' process is running. It then writes both values and calls Inspect again to confirm they read
' back.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public NotInheritable Class DiagnosticReadiness
    Public Property IniExists As Boolean
    Public Property DebugEnabled As Boolean
    Public Property ExtendedLogging As Boolean
    Public Property LogCount As Integer
    ''' <summary>
    ''' Stays empty unless Inspect caught an exception, so callers test it against "" to detect an
    ''' incomplete snapshot.
    ''' </summary>
    Public Property InspectionError As String = ""

    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function GetPrivateProfileString(section As String, key As String, defaultValue As String,
                                                   result As StringBuilder, size As Integer,
                                                   fileName As String) As Integer
    End Function

    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function WritePrivateProfileString(section As String, key As String, value As String,
                                                     fileName As String) As Boolean
    End Function

    ''' <summary>
    ''' Missing keys, and a missing file, come back as the empty default, and the API's return count
    ''' is ignored. Values longer than the 256-character buffer are cut short.
    ''' </summary>
    Private Shared Function ReadValue(fileName As String, key As String) As String
        Dim value As New StringBuilder(256)
        GetPrivateProfileString("Misc", key, "", value, value.Capacity, fileName)
        Return value.ToString()
    End Function

    Public Shared Function Inspect(folder As String) As DiagnosticReadiness
        Dim result As New DiagnosticReadiness()
        Try
            Dim ini As String = Path.Combine(folder, "Cluster-TCI-Bridge.ini")
            result.IniExists = File.Exists(ini)
            If result.IniExists Then
                ' Only the exact text "1" counts as enabled, while the LogLevel match below
                ' ignores case.
                result.DebugEnabled = ReadValue(ini, "Debug") = "1"
                result.ExtendedLogging = String.Equals(ReadValue(ini, "LogLevel"), "Extended",
                                                       StringComparison.OrdinalIgnoreCase)
            End If
            Dim logs As String = Path.Combine(folder, "Logs")
            If Directory.Exists(logs) Then
                ' Counts only top-level files matching the pattern; subfolders are not searched.
                result.LogCount = Directory.GetFiles(logs, "Cluster-TCI-Bridge_*.log").Length
            End If
        Catch ex As Exception
            result.InspectionError = ex.Message
        End Try
        Return result
    End Function

    Public Shared Function IsCtbRunning(folder As String) As Boolean
        Dim executable As String = Path.GetFullPath(Path.Combine(folder, "Cluster-TCI-Bridge.exe"))
        ' A process with the same name but a different path is ignored. If its path cannot be
        ' read, the process is treated as running, so EnableLogging refuses rather than risk
        ' writing while CTB is open.
        For Each runningProcess As Process In Process.GetProcessesByName("Cluster-TCI-Bridge")
            ' Disposes each Process object, including when Return leaves the loop early.
            Using runningProcess
                Try
                    If String.Equals(runningProcess.MainModule.FileName, executable, StringComparison.OrdinalIgnoreCase) Then
                        Return True
                    End If
                Catch
                    Return True
                End Try
            End Using
        Next
        Return False
    End Function

    Public Shared Sub EnableLogging(folder As String)
        Dim ini As String = Path.GetFullPath(Path.Combine(folder, "Cluster-TCI-Bridge.ini"))
        If Not File.Exists(ini) Then
            Throw New FileNotFoundException("CTB settings were not found. Run this tool from the same folder as CTB.", ini)
        End If
        If IsCtbRunning(folder) Then
            Throw New InvalidOperationException(
                "Please close CTB completely, then click Enable debug logging again. This prevents CTB from overwriting the change.")
        End If
        ' OrElse skips the Debug write if the LogLevel write already failed.
        If Not WritePrivateProfileString("Misc", "LogLevel", "Extended", ini) OrElse
           Not WritePrivateProfileString("Misc", "Debug", "1", ini) Then
            Throw New IOException("Could not enable logging. Please check write access to " & ini)
        End If

        ' Reads the values back through Inspect. If Inspect caught an exception, both flags stay
        ' False and this check fails too.
        Dim result As DiagnosticReadiness = Inspect(folder)
        If Not result.DebugEnabled OrElse Not result.ExtendedLogging Then
            Throw New IOException("The logging settings could not be verified. Please check write access to " & ini)
        End If
    End Sub
End Class
