Imports System.Runtime.InteropServices

''' <summary>
''' Provides console and file logging, plus a structured extended-diagnostic
''' mode for upgrade preparation.
''' </summary>
Public Class Logger
    ''' <summary>
    ''' Per-thread re-entry guard: writing a first-chance report can itself raise and handle
    ''' exceptions on the same thread, which would fire this event again and recurse. Because it
    ''' is per-thread, other threads can still report while one is inside the handler.
    ''' </summary>
    <ThreadStatic>
    Private Shared reportingException As Boolean
    Private Shared firstChanceCount As Integer

    ''' <summary>
    ''' Native P/Invoke to allocate a Windows console for this GUI app.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function AllocConsole() As Boolean
    End Function

    ''' <summary>
    ''' Win32 values used by the system-menu and console-mode calls below.
    ''' </summary>
    Private Const SC_CLOSE As UInteger = &HF060
    Private Const MF_BYCOMMAND As UInteger = 0
    Private Const STD_INPUT_HANDLE As Integer = -10
    Private Const ENABLE_QUICK_EDIT_MODE As UInteger = &H40
    Private Const ENABLE_EXTENDED_FLAGS As UInteger = &H80

    ''' <summary>
    ''' Native P/Invoke to detach from the console. Existing logging output is
    ''' no longer written to a console after this is invoked.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function FreeConsole() As Boolean
    End Function

    ''' <summary>
    ''' Native P/Invoke to get a handle for our newly opened console.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Private Shared Function GetConsoleWindow() As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function GetStdHandle(ByVal nStdHandle As Integer) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function GetConsoleMode(ByVal hConsoleHandle As IntPtr, ByRef lpMode As UInteger) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function SetConsoleMode(ByVal hConsoleHandle As IntPtr, ByVal dwMode As UInteger) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetSystemMenu(ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DeleteMenu(ByVal hMenu As IntPtr, ByVal uPosition As UInteger, ByVal uFlags As UInteger) As Boolean
    End Function

    Private Shared _debugEnabled As Boolean = False

    Private Shared _debugConsole As Boolean = False
    Private Shared _consoleInitialized As Boolean = False
    Private Shared _keepConsoleOpen As Boolean = False
    Private Shared _logFilePath As String = ""
    Private Shared _fileStream As System.IO.FileStream
    Private Shared _streamWriter As System.IO.StreamWriter
    Private Shared _minimumLogLevel As LogOutputFilter = LogOutputFilter.All
    Private Shared ReadOnly _logLock As New Object()

    Private Shared logMem As Boolean = False
    Private Shared managedMB As Double
    Private Shared workingMB As Double
    Private Shared privateMB As Double

    Shared Sub New()
        AddHandler AppDomain.CurrentDomain.FirstChanceException,
            Sub(sender, e)
                ' The guard is tested before it is set, so an exception raised while reporting
                ' on this thread is dropped rather than reported.
                If ExtendedEnabled AndAlso Not reportingException Then
                    reportingException = True
                    Try
                        Dim count As Integer = Threading.Interlocked.Increment(firstChanceCount)
                        If count <= 200 Then
                            WriteExtended("FIRST-CHANCE (may be handled) #" & count & " " & e.Exception.ToString())
                        End If
                        ' Only the 201st event writes this notice, so it appears once; the
                        ' counter keeps rising and later events write nothing.
                        If count = 201 Then
                            WriteExtended("First-chance exception limit reached (200); further first-chance events suppressed for this process.")
                        End If
                    Catch
                    Finally
                        ' Cleared in Finally so that a failed report does not silence later
                        ' exceptions on this thread.
                        reportingException = False
                    End Try
                End If
            End Sub

        AddHandler AppDomain.CurrentDomain.AssemblyLoad,
            Sub(sender, e)
                If ExtendedEnabled Then
                    Try
                        ' Location throws for dynamic assemblies, so those are reported as
                        ' "dynamic" instead.
                        WriteExtended("Assembly loaded " & e.LoadedAssembly.FullName & "; path=" & If(e.LoadedAssembly.IsDynamic, "dynamic", e.LoadedAssembly.Location))
                    Catch
                    End Try
                End If
            End Sub

        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(sender, e)
                WriteExtended("UNHANDLED terminating=" & e.IsTerminating & " " & Convert.ToString(e.ExceptionObject))
            End Sub
    End Sub

    ''' <summary>
    ''' Master switch for debug mode.
    ''' Setting this to False will force-disable console logging.
    ''' </summary>
    Public Shared Property DebugEnabled() As Boolean
        Get
            Return _debugEnabled
        End Get
        Set(ByVal value As Boolean)
            ' An unchanged value returns early, so repeated sets do not reopen the file or
            ' repeat the snapshot.
            If _debugEnabled = value Then Return
            _debugEnabled = value
            If _debugEnabled Then
                ' The file must be open before the environment snapshot is written; otherwise
                ' the snapshot reaches only the console.
                InitializeLogFile()
                LogExtendedEnvironment()
            Else
                CloseLogFile()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Public Property to control the debugging console.
    ''' Setting to True shows the console. Setting to False hides it.
    ''' </summary>
    ''' 
    Public Shared Property DebugConsole() As Boolean
        Get
            Return _debugConsole
        End Get
        Set(ByVal value As Boolean)
            If _debugConsole = value Then Return
            _debugConsole = value
            If _debugConsole Then
                OpenConsole()
                WriteToConsole("Debugging console enabled.", LogLevel.DebugLevel)
            Else
                ' The console stays while the keep flag is set, and OpenConsole always sets
                ' it.
                If _keepConsoleOpen = False Then
                    CloseConsole()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Selects which nested diagnostic level is emitted to console/file.
    ''' </summary>
    Public Shared Property MinimumLogLevel() As LogOutputFilter
        Get
            Return _minimumLogLevel
        End Get
        Set(ByVal value As LogOutputFilter)
            _minimumLogLevel = value
            If ExtendedEnabled Then
                LogExtendedEnvironment()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Initializes the debugging console window.
    ''' Allocates a new console in the current process if one is not already open.
    ''' Disables and removes the default close button ("X") on the console window,
    ''' preventing the user from closing it directly.
    ''' </summary>
    Private Shared Sub OpenConsole()
        If Not _consoleInitialized Then
            ' If the process already has a console, none is allocated, _consoleInitialized
            ' stays False and the close button is left in place. CloseConsole then never frees
            ' that console.
            If GetConsoleWindow() = IntPtr.Zero Then
                AllocConsole()
                Dim consoleHandle As IntPtr = GetConsoleWindow()
                If consoleHandle <> IntPtr.Zero Then
                    Dim hMenu As IntPtr = GetSystemMenu(consoleHandle, False)
                    DeleteMenu(hMenu, SC_CLOSE, MF_BYCOMMAND) ' Disable close button
                    DisableConsoleQuickEdit()
                End If
                ' Set even when no window handle came back, so a failed allocation is not
                ' retried.
                _consoleInitialized = True
                ' Every console opened here starts pinned. Setting DebugConsole to False does
                ' not close it until ReleaseConsole clears this flag.
                _keepConsoleOpen = True ' Prevent accidental console closure
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disables Windows console QuickEdit mode so that a single click inside
    ''' the debug console no longer enters "Selection" mode and freezes waitable
    ''' output until Enter or Escape is pressed. This is GUI-session scoped and
    ''' only affects the attached console owned by this process.
    ''' </summary>
    Private Shared Sub DisableConsoleQuickEdit()
        Try
            Dim inputHandle As IntPtr = GetStdHandle(STD_INPUT_HANDLE)
            ' GetStdHandle signals failure with INVALID_HANDLE_VALUE (-1), and with zero when
            ' no handle exists. Both cases leave the mode untouched.
            If inputHandle = IntPtr.Zero OrElse inputHandle = New IntPtr(-1) Then Return

            Dim consoleMode As UInteger = 0
            If Not GetConsoleMode(inputHandle, consoleMode) Then Return

            ' ENABLE_EXTENDED_FLAGS must be set for a cleared QuickEdit bit to take effect.
            ' For example, mode &H1F7 becomes (&H1F7 Or &H80) And Not &H40 = &H1B7.
            consoleMode = (consoleMode Or ENABLE_EXTENDED_FLAGS) And Not ENABLE_QUICK_EDIT_MODE
            SetConsoleMode(inputHandle, consoleMode)
        Catch
            ' Best-effort: QuickEdit tweak should never affect logging.
        End Try
    End Sub

    ''' <summary>
    ''' Closes the debugging console window and detaches from the console.
    ''' </summary>
    Private Shared Sub CloseConsole()
        ' Both conditions are required: only a console this class allocated is freed, and
        ' never while it is pinned.
        If _consoleInitialized = True AndAlso _keepConsoleOpen = False Then
            If GetConsoleWindow() <> IntPtr.Zero Then
                FreeConsole()
                _consoleInitialized = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Initializes the log file for writing debug logs.
    ''' Creates the Logs subfolder next to the executable if it doesn't exist.
    ''' Sets up the log file with a timestamp-based name.
    ''' </summary>
    Private Shared Sub InitializeLogFile()
        Try
            ' A file is created only once per enable. CloseLogFile clears the path, so
            ' re-enabling starts a new timestamped file.
            If String.IsNullOrEmpty(_logFilePath) Then
                Dim logDir As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs")
                If Not System.IO.Directory.Exists(logDir) Then
                    System.IO.Directory.CreateDirectory(logDir)
                End If

                ' Names have one-second resolution. Two enables within the same second reuse
                ' one name, and FileMode.Append adds to that file.
                Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                _logFilePath = System.IO.Path.Combine(logDir, String.Format("{0}_{1}.log", Application.ProductName, timestamp))

                ' Initialize stream objects and enable auto-flush
                _fileStream = New System.IO.FileStream(_logFilePath, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.Read)
                ' AutoFlush puts each line on disk as it is written. FileShare.Read lets
                ' viewers open the file while it is held.
                _streamWriter = New System.IO.StreamWriter(_fileStream) With {.AutoFlush = True}
            End If
        Catch ex As Exception
            ' This error only reaches the console when DebugConsole is on; otherwise it is
            ' dropped. With no writer, WriteDebug skips file output.
            WriteToConsole(String.Format("Error initializing log file: {0}", ex.Message), LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the log file.
    ''' </summary>
    Private Shared Sub CloseLogFile()
        Try
            ' Takes the same lock as the writers, so a close cannot interleave with a
            ' WriteLine.
            SyncLock _logLock
                If _streamWriter IsNot Nothing Then _streamWriter.Close()
                If _fileStream IsNot Nothing Then _fileStream.Close()
                _streamWriter = Nothing
                _fileStream = Nothing
                ' Clearing the path lets the next InitializeLogFile create a fresh file.
                _logFilePath = ""
            End SyncLock
        Catch ex As Exception
            WriteToConsole(String.Format("Error closing log file: {0}", ex.Message), LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Maps LogLevel enumeration to its string equivalent.
    ''' </summary>
    Private Shared Function GetLevelName(ByVal level As LogLevel) As String
        Select Case level
            Case LogLevel.Info : Return "INFO"
            Case LogLevel.Error : Return "ERROR"
            Case LogLevel.Warn : Return "WARN"
            Case LogLevel.Trace : Return "TRACE"
            Case LogLevel.State : Return "STATE"
            Case LogLevel.Mem : Return "MEM"
            Case Else : Return "DEBUG"
        End Select
    End Function

    ''' <summary>
    ''' Logs a debug message along with its severity level.
    ''' </summary>
    ''' <param name="message">The debug message to log.</param>
    ''' <param name="code">Integer level code cast to LogLevel.</param>
    Public Shared Sub WriteDebug(ByVal message As String, ByVal code As Integer)
        ' Any integer is accepted without a range check. Values outside the enum print as
        ' DEBUG in white.
        WriteDebug(message, DirectCast(code, LogLevel))
    End Sub

    ''' <summary>
    ''' Logs a debug message along with its severity level.
    ''' </summary>
    ''' <param name="message">The debug message to log.</param>
    ''' <param name="level">The severity level.</param>
    Public Shared Sub WriteDebug(ByVal message As String, Optional ByVal level As LogLevel = LogLevel.DebugLevel)
        ' Returns only when both file and console output are off. Console output works without
        ' a log file.
        If Not DebugEnabled And Not DebugConsole Then Return
        If Not ShouldLog(level) Then Return

        Try
            Dim levelName As String = GetLevelName(level)
            Dim logMessage As String = String.Format("{0:dd.MM.yyyy HH:mm:ss.fff} {1} {2}", DateTime.Now, levelName, message)

            ' Figures are sampled on every message. GC.GetTotalMemory(False) does not force a
            ' collection. For example, 52428800 bytes / 1024 / 1024 = 50 MB; results are
            ' Double, so fractions show.
            If logMem = True Then
                Dim p As Process = Process.GetCurrentProcess()
                managedMB = GC.GetTotalMemory(False) / 1024 / 1024
                workingMB = p.WorkingSet64 / 1024 / 1024
                privateMB = p.PrivateMemorySize64 / 1024 / 1024
            End If

            If DebugConsole Then
                WriteToConsole(logMessage, level)
                If logMem = True Then WriteToConsole($"MEM ANALYZE: managedMB={managedMB} | workingMB={workingMB} | privateMB={privateMB}", LogLevel.Mem)
            End If

            ' Checked outside the lock to avoid locking when file logging is off, then checked
            ' again inside because CloseLogFile may clear the writer in between.
            If DebugEnabled AndAlso Not String.IsNullOrEmpty(_logFilePath) AndAlso _streamWriter IsNot Nothing Then
                SyncLock _logLock
                    Try
                        If _streamWriter IsNot Nothing Then
                            _streamWriter.WriteLine(logMessage)
                            If logMem = True Then _streamWriter.WriteLine($"MEM ANALYZE: managedMB={managedMB} | workingMB={workingMB} | privateMB={privateMB}")
                        End If
                    Catch objDisposed As ObjectDisposedException
                        ' WriteToConsole takes _logLock again while this thread already holds
                        ' it. Monitor locks are re-entrant, so this does not deadlock.
                        WriteToConsole("Logger warning: log file handle disposed (multi-thread race).", LogLevel.Warn)
                    Catch ioEx As System.IO.IOException
                        WriteToConsole($"Logger I/O warning: {ioEx.Message}", LogLevel.Warn)
                    End Try
                End SyncLock
            End If
        Catch disposedEx As ObjectDisposedException
            ' Writer raced with CloseLogFile() — harmless at shutdown.
            WriteToConsole("Logger warning: log writer already closed.", LogLevel.Warn)
        Catch invalidEx As InvalidOperationException
            WriteToConsole($"Logger warning: {invalidEx.Message}", LogLevel.Warn)
        Catch ex As Exception
            WriteToConsole(String.Format("Error writing debug log: {0}", ex.Message), LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The Info filter passes Info, Warn, Error and State and drops Trace, Mem and Debug. All
    ''' and Extended fall to Case Else and pass every level.
    ''' </summary>
    Private Shared Function ShouldLog(ByVal level As LogLevel) As Boolean
        Select Case _minimumLogLevel
            Case LogOutputFilter.Info
                Return level = LogLevel.Info OrElse level = LogLevel.Warn OrElse level = LogLevel.Error OrElse level = LogLevel.State
            Case LogOutputFilter.Warn
                Return level = LogLevel.Warn OrElse level = LogLevel.Error
            Case LogOutputFilter.Error
                Return level = LogLevel.Error
            Case Else
                Return True
        End Select
    End Function

    Public Shared Function ParseOutputFilter(ByVal value As String) As LogOutputFilter
        ' Null, blank and unrecognised text all map to All. Matching ignores case and
        ' surrounding spaces.
        If String.IsNullOrWhiteSpace(value) Then Return LogOutputFilter.All
        Select Case value.Trim().ToUpperInvariant()
            Case "EXTENDED" : Return LogOutputFilter.Extended
            Case "INFO" : Return LogOutputFilter.Info
            Case "WARN" : Return LogOutputFilter.Warn
            Case "ERROR" : Return LogOutputFilter.Error
            Case Else : Return LogOutputFilter.All
        End Select
    End Function

    Public Shared Function GetOutputFilterName(ByVal value As LogOutputFilter) As String
        Select Case value
            Case LogOutputFilter.Extended : Return "Extended"
            Case LogOutputFilter.Info : Return "Info"
            Case LogOutputFilter.Warn : Return "Warn"
            Case LogOutputFilter.Error : Return "Error"
            Case Else : Return "All"
        End Select
    End Function

    Public Shared ReadOnly Property ExtendedEnabled() As Boolean
        Get
            ' Extended output needs file logging on. The Extended filter with only the console
            ' enabled produces nothing.
            Return _debugEnabled AndAlso _minimumLogLevel = LogOutputFilter.Extended
        End Get
    End Property

    Public Shared Sub WriteExtended(ByVal message As String)
        ' Written at State level so that it passes every filter except Warn and Error. The
        ' thread id lets interleaved threads be told apart.
        If ExtendedEnabled Then WriteDebug("EXTENDED thread=" & Threading.Thread.CurrentThread.ManagedThreadId & " " & message, LogLevel.State)
    End Sub

    ''' <summary>
    ''' Emits an upgrade-oriented environment snapshot in extended mode. The
    ''' output includes framework, OS, registry, process, assembly, and
    ''' configuration facts that help isolate version drift from behaviour bugs.
    ''' </summary>
    Public Shared Sub LogExtendedEnvironment()
        If Not ExtendedEnabled Then Return

        ' One Try covers the whole snapshot, so a failure (for example reading MainModule)
        ' skips every later section.
        Try
            WriteExtended("Environment base=" & AppDomain.CurrentDomain.BaseDirectory & "; config=" & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile & "; CLR=" & Environment.Version.ToString() & "; OS=" & Environment.OSVersion.ToString() & "; 64bitOS=" & Environment.Is64BitOperatingSystem & "; 64bitProcess=" & Environment.Is64BitProcess & "; culture=" & Globalization.CultureInfo.CurrentCulture.Name & "; processors=" & Environment.ProcessorCount)

            Using currentProcess As Process = Process.GetCurrentProcess()
                WriteExtended("Process pid=" & currentProcess.Id & "; exe=" & currentProcess.MainModule.FileName & "; workingBytes=" & currentProcess.WorkingSet64 & "; privateBytes=" & currentProcess.PrivateMemorySize64 & "; handles=" & currentProcess.HandleCount)
            End Using

            ' Missing keys are skipped. Each key is probed for all seven value names, and only
            ' values that exist are logged.
            For Each hardwareKeyName As String In {"SOFTWARE\Microsoft\Windows NT\CurrentVersion", "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full", "HARDWARE\DESCRIPTION\System\CentralProcessor\0"}
                Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(hardwareKeyName)
                    If key Is Nothing Then Continue For
                    For Each valueName As String In {"ProductName", "DisplayVersion", "CurrentBuildNumber", "UBR", "Release", "ProcessorNameString", "Identifier"}
                        Dim value As Object = key.GetValue(valueName)
                        If value IsNot Nothing Then WriteExtended(hardwareKeyName & " " & valueName & "=" & Convert.ToString(value))
                    Next
                End Using
            Next

            For Each assembly As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                ' Caught per assembly so that one failing entry does not end the listing.
                Try
                    WriteExtended("Assembly " & assembly.FullName & "; path=" & If(assembly.IsDynamic, "dynamic", assembly.Location))
                Catch ex As Exception
                    WriteExtended("Assembly inspection: " & ex.ToString())
                End Try
            Next

            Dim configFile As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
            WriteExtended("Configuration exists=" & IO.File.Exists(configFile))
            If IO.File.Exists(configFile) Then
                ' With no XmlResolver, external DTDs and entities referenced by the config
                ' file are not fetched during Load.
                Dim configDoc As New Xml.XmlDocument() With {.XmlResolver = Nothing}
                configDoc.Load(configFile)
                ' local-name() matches assemblyBinding whatever XML namespace it is declared
                ' in.
                For Each bindingNode As Xml.XmlNode In configDoc.SelectNodes("//*[local-name()='assemblyBinding']")
                    WriteExtended("Assembly bindings: " & bindingNode.OuterXml)
                Next
            End If
        Catch ex As Exception
            WriteExtended("Environment inspection failed: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Writes a formatted and color-coded message to the Console.
    ''' Each log level has a unique color and character signature for readability.
    ''' Opens a console if it is not already opened.
    ''' </summary>
    ''' <param name="message">The message to write to console.</param>
    ''' <param name="code">Integer level code cast to LogLevel.</param>
    Private Shared Sub WriteToConsole(ByVal message As String, ByVal code As Integer)
        WriteToConsole(message, DirectCast(code, LogLevel))
    End Sub

    ''' <summary>
    ''' Writes a formatted and color-coded message to the Console.
    ''' Each log level has a unique color and character signature for readability.
    ''' Opens a console if it is not already opened.
    ''' </summary>
    ''' <param name="message">The message to write to console.</param>
    ''' <param name="level">The log level determining the visual style.</param>
    Private Shared Sub WriteToConsole(ByVal message As String, ByVal level As LogLevel)
        If DebugConsole Then
            ' After the first call this is a no-op, because _consoleInitialized stays set.
            OpenConsole()
            Try
                ' Shares the file lock, so setting the colour and writing the line happen as
                ' one step and concurrent threads cannot mix colours.
                SyncLock _logLock
                    ' Reset first so that a colour left by an earlier line or a failed write
                    ' does not carry over.
                    Console.ResetColor()
                    Select Case level
                        Case LogLevel.Error : Console.ForegroundColor = ConsoleColor.Red
                        Case LogLevel.Info : Console.ForegroundColor = ConsoleColor.Green
                        Case LogLevel.Warn : Console.ForegroundColor = ConsoleColor.DarkYellow
                        Case LogLevel.Trace : Console.ForegroundColor = ConsoleColor.Magenta
                        Case LogLevel.State : Console.ForegroundColor = ConsoleColor.Cyan
                        Case LogLevel.Mem : Console.ForegroundColor = ConsoleColor.Yellow
                        Case Else : Console.ForegroundColor = ConsoleColor.White
                    End Select
                    Console.WriteLine(message)
                End SyncLock
            Catch
                ' Ignore console write errors
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Allows disabling console window "Close" button by the user.
    ''' Deny user to close the console window before application closes.
    ''' </summary>
    Public Shared Sub KeepConsoleOpen()
        _keepConsoleOpen = True
        OpenConsole()
    End Sub

    ''' <summary>
    ''' Allows in case of region since function CloseConsole will close it.
    ''' Releases the console window "Close" button by the user.
    ''' </summary>
    Public Shared Sub ReleaseConsole()
        ' The flag must be cleared first, because CloseConsole refuses to act while it is set.
        ' If DebugConsole is still True, the next console write allocates a new console.
        _keepConsoleOpen = False
        CloseConsole()
    End Sub

End Class
