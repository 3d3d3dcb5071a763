' Wraps the native Hamlib library through P/Invoke to list the radio models it supports, connect
' to one radio on a port, and read or set that radio's frequency and mode. One native handle in
' _rig is created by Connect, which runs the open on a worker thread with a 5 second limit. It is
' released by Dispose, or by the timeout continuation when a connect hangs. Reads run their native
' call on a worker under callLock and wait 500 ms, so a radio that does not answer yields a
' fallback value instead of blocking the caller. rigLock guards whole connect and teardown
' sequences, callLock guards single native calls on the handle, and teardown always takes rigLock
' before callLock.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices

Public Class HamLib
    Implements IDisposable

    ''' <summary>
    ''' Called by native code once per registered model. The lambda in GetRigList returns 1 for
    ''' every entry, including null ones, which Hamlib takes as a signal to keep enumerating.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Private Delegate Function RigListCallback(capsPtr As IntPtr, user_data As IntPtr) As Integer

    ''' <summary>
    ''' Mirrors only the leading fields of the native capabilities struct. PtrToStructure reads from
    ''' the start of that struct, so the order and types here must match the native layout's first
    ''' members.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure rig_caps
        Public rig_model As Integer
        Public model_name As IntPtr
        Public mfg_name As IntPtr
        Public version As IntPtr
    End Structure

    ''' <summary>
    ''' Every import uses Cdecl. Native strings come back as IntPtr and are converted with
    ''' PtrToStringAnsi, so the marshaller never tries to free memory that Hamlib owns.
    ''' </summary>
    <DllImport("libhamlib-4.dll", EntryPoint:="rig_set_debug", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub rig_set_debug(level As Integer)
    End Sub

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_load_all_backends", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub rig_load_all_backends()
    End Sub

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_version", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)>
    Private Shared Function rig_version() As IntPtr
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_init", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_init(model As Integer) As IntPtr
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_open", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_open(rig As IntPtr) As Integer
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_close", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_close(rig As IntPtr) As Integer
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_cleanup", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub rig_cleanup(rig As IntPtr)
    End Sub

    ''' <summary>
    ''' freq is written through the reference. A return code of 0 is the only result the callers
    ''' here treat as success.
    ''' </summary>
    <DllImport("libhamlib-4.dll", EntryPoint:="rig_get_freq", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_get_freq(rig As IntPtr, vfo As Integer, ByRef freq As Double) As Integer
    End Function

    ''' <summary>
    ''' Unlike the other imports this one is Public, so code outside the class can call it with its
    ''' own handle.
    ''' </summary>
    <DllImport("libhamlib-4.dll", EntryPoint:="rig_set_freq", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rig_set_freq(rig As IntPtr, vfo As Integer, freq As Double) As Integer
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_set_vfo", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_set_vfo(rig As IntPtr, vfo As Integer) As Integer
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_list_foreach", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_list_foreach(callback As RigListCallback, user_data As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The token it returns is opaque here and is only passed straight on to rig_set_conf.
    ''' </summary>
    <DllImport("libhamlib-4.dll", EntryPoint:="rig_token_lookup", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)>
    Private Shared Function rig_token_lookup(rig As IntPtr, <MarshalAs(UnmanagedType.LPStr)> name As String) As IntPtr
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_set_conf", CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Ansi)>
    Private Shared Function rig_set_conf(rig As IntPtr, token As IntPtr, <MarshalAs(UnmanagedType.LPStr)> val As String) As Integer
    End Function

    ''' <summary>
    ''' Here vfo is unsigned and mode is a 64-bit unsigned value, while the frequency calls take vfo
    ''' as Integer.
    ''' </summary>
    <DllImport("libhamlib-4.dll", EntryPoint:="rig_set_mode", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_set_mode(rig As IntPtr, vfo As UInteger, mode As ULong, width As Long) As Integer
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rig_get_mode", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rig_get_mode(rig As IntPtr, vfo As UInteger, ByRef mode As ULong, ByRef width As Long) As Integer
    End Function

    <DllImport("libhamlib-4.dll", EntryPoint:="rigerror", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function rigerror(errnum As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Every public read and write maps a caller index of 1 to RIG_VFO_B and any other value to
    ''' RIG_VFO_A. RIG_VFO_CURR is not used inside this class.
    ''' </summary>
    Public Const RIG_VFO_A As Integer = 1
    Public Const RIG_VFO_B As Integer = 2
    Public Const RIG_VFO_CURR As Integer = 128

    ''' <summary>
    ''' IntPtr.Zero means no open rig. Every public read and write checks this first and returns its
    ''' fallback value without calling native code.
    ''' </summary>
    Private _rig As IntPtr = IntPtr.Zero
    ' A read that timed out still runs on its worker; the handle is closed only once it returns.
    Private ReadOnly callLock As New Object
    ''' <summary>
    ''' Set only after rig_init succeeds and never reset afterwards. GetCurrentRigInfo treats 0 as
    ''' "nothing connected yet".
    ''' </summary>
    Private _currentModel As Integer = 0

    ''' <summary>
    ''' SetMode passes RIG_PASSBAND_NOCHANGE (-1) as the width, so changing the mode leaves the
    ''' radio's filter width as it is.
    ''' </summary>
    Public Const RIG_PASSBAND_NORMAL As Integer = 0
    Public Const RIG_PASSBAND_NOCHANGE As Long = -1

    ''' <summary>
    ''' Cache for GetCurrentRigInfo. A caller can assign it directly, and it is then returned as is
    ''' without a lookup.
    ''' </summary>
    Public Property CurrentRigInfo As RigInfo = Nothing

    ''' <summary>
    ''' Loads the backends with debug output silenced before asking for the version. Every failure
    ''' is returned as text rather than thrown, so the caller always gets a string.
    ''' </summary>
    Public Shared Function GetLibraryVersion() As String
        Try
            rig_set_debug(0)
            rig_load_all_backends()

            Dim ptr As IntPtr = rig_version()
            If ptr = IntPtr.Zero Then
                Return "(null)"
            End If

            Return Marshal.PtrToStringAnsi(ptr)
        Catch ex As System.Exception
            Return $"[ERROR] {ex.Message}"
        End Try
    End Function

    ' safe version of GetRigList: Fill the list inside the callback!
    Private Shared rigLock As New Object

    ''' <summary>
    ''' Builds the list from inside the native enumeration, because each caps pointer is read while
    ''' the callback runs.
    ''' </summary>
    Public Shared Function GetRigList() As List(Of RigInfo)
        Dim results As New List(Of RigInfo)()

        Try
            rig_load_all_backends()

            Dim cb As RigListCallback = Function(capsPtr As IntPtr, user_data As IntPtr) As Integer
                                            ' Skips a null entry but still returns 1 so
                                            ' enumeration goes on to the next model.
                                            If capsPtr = IntPtr.Zero Then Return 1

                                            Try
                                                ' Copies the leading fields into a managed struct.
                                                ' The name pointers are then converted to strings
                                                ' right away.
                                                Dim caps As rig_caps = Marshal.PtrToStructure(Of rig_caps)(capsPtr)

                                                Dim mfg As String = Marshal.PtrToStringAnsi(caps.mfg_name)
                                                Dim model As String = Marshal.PtrToStringAnsi(caps.model_name)

                                                ' For example, a caps entry with rig_model 1 becomes
                                                ' a RigInfo with Model 1 and the two strings read
                                                ' from mfg_name and model_name.
                                                results.Add(New RigInfo() With {.Model = caps.rig_model, .Manufacturer = mfg, .Name = model})
                                            Catch
                                                ' Proceed with next rig even if cast fails
                                            End Try

                                            Return 1
                                        End Function

            rig_list_foreach(cb, IntPtr.Zero)
            ' Keeps the delegate reachable until rig_list_foreach has returned, so native code
            ' never calls a collected callback.
            GC.KeepAlive(cb)
        Catch ex As System.Exception
            ' Errors are only logged. Any entries added before the failure are still returned, and
            ' the result is an empty list if nothing was read.
            Console.WriteLine($"Hamlib.GetRigList() error: {ex.Message}")
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Returns True only when ConnectInternal finishes within 5 seconds and reports success. A
    ''' timeout, a failure or an exception all give False.
    ''' </summary>
    Public Function Connect(model As Integer, port As String, baud As Integer) As Boolean
        Try
            ' Fully off-thread execution so Task.Wait() is safe.
            Dim task As Task(Of Boolean) = Task.Run(Function()
                                                        Return ConnectInternal(model, port, baud)
                                                    End Function)

            ' Give rig_open 5 seconds (you can adjust this)
            Dim completed As Boolean = task.Wait(5000)

            ' The worker cannot be cancelled. The method returns now while rig_open keeps running
            ' on the worker.
            If Not completed Then
                Console.WriteLine("Hamlib.Connect(): timeout (rig_open did not return)")

                ' rig_open still runs on the worker with this handle, so it is closed and freed
                ' only once the worker returns.
                task.ContinueWith(Sub(t)
                                      ' Takes the locks in the same order as Dispose. If
                                      ' ConnectInternal already cleared _rig after a failed open,
                                      ' the check below skips the close.
                                      SyncLock rigLock
                                          SyncLock callLock
                                              Try
                                                  If _rig <> IntPtr.Zero Then
                                                      rig_close(_rig)
                                                      rig_cleanup(_rig)
                                                      _rig = IntPtr.Zero
                                                  End If

                                              Catch

                                              End Try
                                          End SyncLock
                                      End SyncLock
                                  End Sub)

                Return False
            End If

            ' Safe to read because the wait above completed. ConnectInternal catches its own
            ' exceptions, so this normally yields its Boolean result.
            Return task.Result

        Catch ex As AggregateException
            ' Logs the wrapper's message and reports the connect as failed.
            Console.WriteLine($"Hamlib.Connect(): aggregate exception: {ex.Message}")
            Return False

        Catch ex As System.Exception
            Console.WriteLine($"Hamlib.Connect(): outer exception: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Holds the shared rigLock for the whole sequence, so connects from any instance run one at a
    ''' time and cannot overlap teardown.
    ''' </summary>
    Private Function ConnectInternal(model As Integer, port As String, baud As Integer) As Boolean
        SyncLock rigLock
            Try
                ' Give Windows driver time to finish COM interrupt registration
                Threading.Thread.Sleep(100)

                ' Reloads the backends and silences debug output on every connect, as
                ' GetLibraryVersion and InitializeLibrary also do.
                rig_set_debug(0)
                rig_load_all_backends()

                ' Reconnecting releases the previous handle first, so only one native rig is ever
                ' held by this instance.
                If _rig <> IntPtr.Zero Then
                    rig_close(_rig)
                    rig_cleanup(_rig)
                End If
                ' A zero handle here means the model number was not accepted, and no port settings
                ' are attempted.
                _rig = rig_init(model)
                If _rig = IntPtr.Zero Then
                    Console.WriteLine($"Hamlib.Connect(): rig_init failed for model={model}")
                    Return False
                End If

                ' Set before the port is configured, so it keeps this model even if the open later
                ' fails.
                _currentModel = model ' Store it so GetCurrentRigInfo works later
                Console.WriteLine($"Hamlib.Connect(): rig_init returned handle={_rig}")

                ' Set port
                Dim tkPort As IntPtr = rig_token_lookup(_rig, "rig_pathname")
                ' Return codes of both set_conf calls are only logged, and the open is attempted
                ' whatever they are.
                Dim rcPort = rig_set_conf(_rig, tkPort, port)

                ' Set baud (COM ports only)
                Dim rcBaud As Integer = 0
                ' A port such as "com3" matches because the check ignores case, so the baud is
                ' applied. Any port not starting with COM keeps rcBaud at 0 and no speed is set.
                If port.StartsWith("COM", StringComparison.OrdinalIgnoreCase) Then
                    Dim tkSpeed As IntPtr = rig_token_lookup(_rig, "serial_speed")
                    rcBaud = rig_set_conf(_rig, tkSpeed, baud.ToString())
                End If

                Console.WriteLine($"Hamlib.Connect(): port={port}, baud={baud}, rc1={rcPort}, rc2={rcBaud}")

                ' Actually open the rig
                Dim rc = rig_open(_rig)

                ' On a failed open only rig_cleanup runs, because there is no open connection to
                ' close.
                If rc <> 0 Then
                    ' Convert Hamlib error code to readable text
                    Dim errPtr = rigerror(rc)
                    Dim msg = If(errPtr <> IntPtr.Zero, Marshal.PtrToStringAnsi(errPtr), $"Error {rc}")
                    Console.WriteLine($"Hamlib.Connect(): rig_open failed rc={rc} ({msg})")
                    rig_cleanup(_rig)
                    _rig = IntPtr.Zero
                    Return False
                End If

                Console.WriteLine($"Hamlib.Connect(): rig connected successfully rc={rc}")

                ' rig_open can "succeed" on a wrong/invalid port
                ' but the rig will never become available
                ' as sanity check we check for 0 Hz

                Dim freq As Double = GetFrequency(0)
                ' GetFrequency(0) reads VFO A. It returns 0 on timeout, on a nonzero code or on a
                ' non-positive reading, so all of these close the rig.
                If freq <= 0 Then
                    Console.WriteLine("Hamlib.Connect(): sanity check failed (freq=0) -> closing again")

                    ' Waits for a timed-out sanity read to leave its native call before the handle
                    ' is freed.
                    SyncLock callLock
                        Try
                            rig_close(_rig)
                            rig_cleanup(_rig)

                        Catch ex As System.Exception
                            Console.WriteLine($"Hamlib.Connect(): sanity cleanup failed: {ex.Message}")

                        End Try

                        _rig = IntPtr.Zero
                    End SyncLock
                    Return False
                End If

                Return True

            Catch ex As System.Exception
                Console.WriteLine($"Hamlib.ConnectInternal() exception: {ex.Message}")
                Return False

            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Resolves model information without needing a connection object, and caches a successful
    ''' match.
    ''' </summary>
    Public Function GetCurrentRigInfo() As RigInfo
        ' 1. If we already connected via GUI selection, return it
        If CurrentRigInfo IsNot Nothing Then
            Return CurrentRigInfo

        End If

        ' 2. Otherwise map model number → RigInfo
        If _currentModel = 0 Then
            Console.WriteLine("GetCurrentRigInfo(): No model stored")
            Return Nothing

        End If

        Try
            ' GetRigList reloads the backends and enumerates every model, so the cache set below
            ' avoids repeating that on later calls.
            Dim match = GetRigList().FirstOrDefault(Function(r) r.Model = _currentModel)

            If match IsNot Nothing Then
                CurrentRigInfo = match
                Console.WriteLine($"GetCurrentRigInfo(): Found {match.Manufacturer} {match.Name} (model={match.Model})")
                Return match

            Else
                Console.WriteLine($"GetCurrentRigInfo(): Model {_currentModel} not found in rig list")
                ' This placeholder is not cached, so the next call searches the full list again.
                Return New RigInfo() With {.Model = _currentModel, .Manufacturer = "Unknown", .Name = "Unknown"}

            End If

        Catch ex As System.Exception
            Console.WriteLine($"GetCurrentRigInfo() exception: {ex.Message}")
            Return Nothing

        End Try
    End Function


    ''' <summary>
    ''' Returns "NONE" with no handle, "TIMEOUT" after 500 ms, "ERROR" on an exception or a nonzero
    ''' code, otherwise a mode name or UNKNOWN(n).
    ''' </summary>
    Public Function GetMode(vfoInt As Integer) As String
        Console.WriteLine($"GetMode - requesting vfo {vfoInt}")

        If _rig = IntPtr.Zero Then
            Console.WriteLine("GetMode - _rig = 0 → exit")
            Return "NONE"

        End If

        ' For example, vfoInt 1 reads RIG_VFO_B (2), and 0 or any other value reads RIG_VFO_A (1).
        Dim vfo As UInteger = If(vfoInt = 1, RIG_VFO_B, RIG_VFO_A)
        Dim width As Long = 0
        Dim mode As ULong = 0
        Dim rc As Integer = -1

        ' Run rig_get_mode() safely with timeout protection
        Try
            ' rc, mode and width are captured locals that the worker writes through the native
            ' call. They are read only after the wait below has completed.
            Dim t As Task(Of Boolean) = Task.Run(Function()
                                                     Try
                                                         SyncLock callLock
                                                             rc = rig_get_mode(_rig, vfo, mode, width)
                                                         End SyncLock
                                                         Return True
                                                     Catch ex As System.Exception
                                                         Console.WriteLine($"GetMode - inner exception: {ex.Message}")
                                                         Return False
                                                     End Try
                                                 End Function)

            ' If the wait times out, the method returns while the worker may still hold callLock.
            Dim success As Boolean = t.Wait(500)

            If Not success Then
                Console.WriteLine("GetMode - timeout in rig_get_mode()")
                Return "TIMEOUT"

            End If

        Catch ex As System.Exception
            Console.WriteLine($"GetMode - exception: {ex.Message}")
            Return "ERROR"

        End Try

        Console.WriteLine($"GetMode - rc={rc}, mode={mode}, width={width}")

        ' rc starts at -1, so a worker that failed before the native call also ends up here.
        If rc <> 0 Then
            Return "ERROR"

        End If

        ' Compares the raw value with RigMode constants. The packet modes are reported as "DIGU"
        ' and "DIGL", and any other value, such as a combination of modes, falls to UNKNOWN.
        Select Case mode

            Case RigMode.RIG_MODE_USB : Return "USB"
            Case RigMode.RIG_MODE_LSB : Return "LSB"
            Case RigMode.RIG_MODE_CW : Return "CW"
            Case RigMode.RIG_MODE_CWR : Return "CWR"
            Case RigMode.RIG_MODE_AM : Return "AM"
            Case RigMode.RIG_MODE_FM : Return "FM"
            Case RigMode.RIG_MODE_WFM : Return "WFM"
            Case RigMode.RIG_MODE_RTTY : Return "RTTY"
            Case RigMode.RIG_MODE_PKTUSB : Return "DIGU"
            Case RigMode.RIG_MODE_PKTLSB : Return "DIGL"
            Case Else : Return $"UNKNOWN({mode})"

        End Select
    End Function

    ''' <summary>
    ''' Returns the frequency in Hz. Every failure path returns 0, which is why ConnectInternal can
    ''' use 0 as its sanity signal.
    ''' </summary>
    Public Function GetFrequency(vfoInt As Integer) As Double
        Console.WriteLine($"GetFrequency - requesting vfo {vfoInt}")

        If _rig = IntPtr.Zero Then
            Console.WriteLine("GetFrequency - _rig zero => 0")
            Return 0.0

        End If

        Dim freq As Double = 0.0
        ' -999 is a value the native call is never expected to return. It stays only if the worker
        ' failed before the call, and that case maps to 0 below.
        Dim rc As Integer = -999
        Dim vfo As Integer = If(vfoInt = 1, RIG_VFO_B, RIG_VFO_A) ' invert vfo

        ' do the blocking rig query in a separate task with timeout handling
        Try
            Dim t As Task(Of Boolean) = Task.Run(Function()
                                                     Try
                                                         SyncLock callLock
                                                             rc = rig_get_freq(_rig, vfo, freq)
                                                         End SyncLock
                                                         Return True

                                                     Catch ex As System.Exception
                                                         Console.WriteLine($"GetFrequency - inner exception: {ex.Message}")
                                                         Return False

                                                     End Try
                                                 End Function)

            ' On timeout the worker keeps its callLock until the native call returns, so the next
            ' read waits behind it.
            Dim success As Boolean = t.Wait(500)

            If Not success Then
                Console.WriteLine("GetFrequency - timeout in rig_get_freq()")
                Return 0

            End If

        Catch ex As AggregateException
            Console.WriteLine($"GetFrequency - aggregate exception: {ex.Message}")
            Return 0

        Catch ex As System.Exception
            Console.WriteLine($"GetFrequency - exception: {ex.Message}")
            Return 0

        End Try

        Console.WriteLine($"GetFrequency - rc={rc}, freq={freq}")

        ' only Return result of a successful rig query
        If rc = 0 AndAlso freq > 0 Then
            ' Only a zero code together with a positive reading counts as a real frequency.
            Return freq

        Else
            Return 0

        End If
    End Function

    ''' <summary>
    ''' Calls the library directly on the caller's thread, with no worker, timeout or callLock, so
    ''' it blocks for as long as the radio takes.
    ''' </summary>
    Public Function SetFrequency(vfoIndex As Integer, freqHz As Double) As Integer
        If _rig = IntPtr.Zero Then Return -1
        Try
            ' Like GetFrequency, GetMode and SetMode, maps 1 to 2 and others to 1. Returns -1 with
            ' no handle, -99 on exception, otherwise the library's return code.
            Return rig_set_freq(_rig, If(vfoIndex = 1, RIG_VFO_B, RIG_VFO_A), freqHz)

        Catch ex As System.Exception
            Return -99

        End Try
    End Function

    ''' <summary>
    ''' Same handle check, VFO mapping and return codes as SetFrequency. Any nonzero code is also
    ''' logged as Hamlib's error text.
    ''' </summary>
    Public Function SetMode(vfoIndex As Integer, mode As Integer) As Integer
        If _rig = IntPtr.Zero Then Return -1
        Try
            Dim vfoForWrite As Integer = If(vfoIndex = 1, RIG_VFO_B, RIG_VFO_A)
            Dim width As Long = HamLib.RIG_PASSBAND_NOCHANGE

            Console.WriteLine($"DEBUG: rig_set_mode(vfo={vfoForWrite}, mode={mode}, width={width})")

            ' CUInt throws OverflowException for a negative mode, so SetMode(0, -1) returns -99. A
            ' non-negative mode is widened to the 64-bit parameter.
            Dim rc As Integer = rig_set_mode(_rig, CUInt(vfoForWrite), CUInt(mode), width)

            If rc <> 0 Then
                Dim errPtr = rigerror(rc)
                Dim msg = If(errPtr <> IntPtr.Zero, Marshal.PtrToStringAnsi(errPtr), $"Error {rc}")
                Console.WriteLine($"SetMode() error text: {msg}")

            Else
                Console.WriteLine("SetMode(): rig_set_mode() returned rc=0 OK")

            End If

            Return rc

        Catch ex As System.Exception
            Console.WriteLine($"SetMode() exception: {ex.Message}")
            Return -99

        End Try
    End Function

    ''' <summary>
    ''' One entry of the model list. ToString and DisplayName both give the manufacturer and the
    ''' name separated by a single space.
    ''' </summary>
    Public Class RigInfo
        Public Property Model As Integer

        Public Property Manufacturer As String

        Public Property Name As String

        Public Overrides Function ToString() As String
            Return $"{Manufacturer} {Name}"

        End Function

        Public ReadOnly Property DisplayName As String
            Get
                Return $"{Manufacturer} {Name}"

            End Get
        End Property
    End Class

    ''' <summary>
    ''' Loads the backends with debug output silenced and enumerates the model list once, only to
    ''' log how many models are available.
    ''' </summary>
    Public Shared Sub InitializeLibrary()
        Try
            rig_set_debug(0)
            rig_load_all_backends()

            Dim rigs = GetRigList()
            Console.WriteLine($"Hamlib.InitializeLibrary(): {rigs.Count} rigs available.")

        Catch ex As System.Exception
            Console.WriteLine($"Hamlib.InitializeLibrary() error: {ex.Message}")

        End Try
    End Sub

    ''' <summary>
    ''' Set before any lock is taken, so a second Dispose call returns at once even while the first
    ''' is still waiting.
    ''' </summary>
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Takes rigLock then callLock, so the close waits for a hung connect or read to leave native
    ''' code.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not disposedValue Then
            disposedValue = True
            ' A connect that timed out may still be in rig_open on this handle, and a read that
            ' timed out in its native call; closing waits for both.
            SyncLock rigLock
                SyncLock callLock
                    Try
                        If _rig <> IntPtr.Zero Then
                            Console.WriteLine("Hamlib.Dispose(): closing rig")

                            ' close and cleanup must be treated as separate steps
                            ' because rig_close() crashes especially with the genious, pw1 and demomode rig

                            Try
                                rig_close(_rig)

                            Catch ex As System.Exception
                                Console.WriteLine($"Hamlib.Dispose(): rig_close() failed: {ex.Message}")

                            End Try

                            Try
                                rig_cleanup(_rig)

                            Catch ex As System.Exception
                                Console.WriteLine($"Hamlib.Dispose(): rig_cleanup() failed: {ex.Message}")

                            End Try

                            ' Cleared even if close or cleanup threw, so a later call never
                            ' touches this handle again.
                            _rig = IntPtr.Zero
                        End If

                    Catch ex As System.Exception
                        Console.WriteLine($"Hamlib.Dispose() fatal: {ex.Message}")

                    End Try
                End SyncLock
            End SyncLock
        End If
    End Sub

End Class
