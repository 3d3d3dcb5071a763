' Runs a line-based command host over standard input and output that drives a single HamLib rig
' object for a calling program. Main sends READY, then reads lines, splits them on spaces and
' dispatches the lower-cased first word to a handler. Each handler replies through WriteResponse,
' so every reply sits between <BEGIN> and <END> lines. All rig handlers share the module-level rig
' field, which connect creates and disconnect clears. Connect must therefore come before freq,
' freqset, mode or modeset, which otherwise answer NO_RIG. The loop ends on exit or at end of
' input, and then disconnects.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Threading.Timer
Imports System.Text
Imports System.Runtime.CompilerServices

Module HamlibHost
    ''' <summary>
    ''' Nothing means no rig is open; connect replaces it, disconnect disposes and clears it, and
    ''' every query handler tests it first.
    ''' </summary>
    Dim rig As HamLib = Nothing ' Shared access across commands

    Sub Main()
        Console.OutputEncoding = Encoding.UTF8
        ' Use a stream reader that doesn't interpret control characters
        Dim stdin As New StreamReader(Console.OpenStandardInput(), Encoding.UTF8)

        ' Ready handshake
        Console.WriteLine("READY")
        ' Flushed so the parent sees READY at once, before it sends any command.
        Console.Out.Flush()

        While True
            Dim inputLine As String = stdin.ReadLine() ' Use ReadLine to read complete lines.
            ' ReadLine returns Nothing at end of input, which ends the loop the same way as exit.
            If inputLine Is Nothing Then Exit While

            inputLine = inputLine.Trim()
            If inputLine = "" Then Continue While ' Skip empty lines

            Dim tokens = inputLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' The trimmed line is non-empty here, so the split always yields at least one token;
            ' only the command word is case-folded, and the arguments keep their case.
            Dim command = tokens(0).ToLowerInvariant()
            Select Case command
                Case "exit"
                    Exit While

                Case "connect"
                    ' connect 116 /dev/ttyUSB0 19200
                    Try
                        ' CInt throws on a non-numeric model or baud, and the Catch turns that
                        ' into CONNECT_ERROR. Missing arguments fall back to defaults, e.g.
                        ' "connect 116" uses port COM1 at 9600 baud.
                        Dim model As Integer = If(tokens.Length > 1, CInt(tokens(1)), 1) ' Dummy rig default
                        Dim port As String = If(tokens.Length > 2, tokens(2), "COM1")
                        Dim baud As Integer = If(tokens.Length > 3, CInt(tokens(3)), 9600)
                        HandleConnect(port, baud, model)
                    Catch ex As Exception
                        WriteResponse($"CONNECT_ERROR={ex.Message}")
                    End Try

                Case "disconnect"
                    HandleDisconnect()

                Case "freq"
                    Dim vfoIndex As Integer = 0
                    ' A token that does not parse leaves vfoIndex at 0, so "freq x" queries VFO 0.
                    If tokens.Length > 1 Then Integer.TryParse(tokens(1), vfoIndex)
                    HandleGetFrequency(vfoIndex)

                Case "list"
                    HandleListRigs()

                Case "freqset"
                    ' Both VFO and frequency are required; a failed parse gives 0 for that value,
                    ' e.g. "freqset 1 abc" passes 0 to VFO 1.
                    If tokens.Length >= 3 Then
                        Dim vfo As Integer
                        Dim freq As Double
                        Integer.TryParse(tokens(1), vfo)
                        Double.TryParse(tokens(2), freq)
                        HandleSetFrequency(vfo, freq)
                    Else
                        WriteResponse("FREQSET_ERROR=InvalidParameters")
                    End If

                Case "modeset"
                    If tokens.Length >= 3 Then
                        Dim vfo As Integer
                        Integer.TryParse(tokens(1), vfo)
                        Dim modeName As String = tokens(2).ToUpperInvariant()
                        HandleSetMode(vfo, modeName)
                    Else
                        WriteResponse("MODESET_ERROR=InvalidParameters")
                    End If

                Case "mode"
                    Dim vfoIndex As Integer = 0
                    If tokens.Length > 1 Then Integer.TryParse(tokens(1), vfoIndex)
                    HandleGetMode(vfoIndex)

                Case Else
                    ' Echoes the trimmed input so the caller can match the reply to its request.
                    WriteResponse($"UNKNOWN:{inputLine}")
            End Select
        End While

        ' Runs after both exit and end of input, so the parent always gets a final DISCONNECTED or
        ' NO_RIG reply.
        HandleDisconnect() ' Ensure disconnection when exiting loop
    End Sub

    ''' <summary>
    ''' Each of the three lines is flushed on its own, so a reader waiting on the pipe gets the
    ''' markers and the message without buffering delay. The message has to be a single line,
    ''' because a newline inside it would split the framed block.
    ''' </summary>
    Private Sub WriteResponse(message As String)
        Console.WriteLine("<BEGIN>")
        Console.Out.Flush()
        Console.WriteLine(message)
        Console.Out.Flush()
        Console.WriteLine("<END>")
        Console.Out.Flush()
    End Sub


    Private Sub HandleConnect(port As String, baud As Integer, model As Integer)
        Try
            ' DEBUG: show exactly which model, port and baud we’re using
            Console.WriteLine($"DEBUG: entering HandleConnect(model={model}, port={port}, baud={baud})")
            ' DEBUG lines are written outside the <BEGIN>/<END> frame, so a reader that keeps only
            ' framed text skips them.
            Console.Out.Flush()

            ' A rig from an earlier connect is released first, so its port and handle do not stay open.
            rig?.Dispose()
            ' rig is assigned before Connect runs. If Connect throws, the new unconnected object
            ' stays in rig, and later queries reach it instead of answering NO_RIG.
            rig = New HamLib()
            Dim result = rig.Connect(model, port, baud)

            ' DEBUG: show the return
            Console.WriteLine($"DEBUG: rig.Connect() returned {result}")

            ' Report the result to the calling program
            WriteResponse($"CONNECT={result}")
        Catch ex As Exception
            WriteResponse($"CONNECT_ERROR={ex.Message}")
        End Try
    End Sub

    Private Sub HandleDisconnect()
        Try
            If rig IsNot Nothing Then
                rig.Dispose()
                ' Cleared after Dispose, so a second disconnect reports NO_RIG rather than
                ' disposing the same object again.
                rig = Nothing
                WriteResponse("DISCONNECTED")
            Else
                WriteResponse("NO_RIG")
            End If
        Catch ex As Exception
            WriteResponse($"DISCONNECT_ERROR={ex.Message}")
        End Try
    End Sub

    Private Sub HandleGetFrequency(vfoIndex As Integer)
        Try
            If rig Is Nothing Then
                WriteResponse("NO_RIG")
                Return
            End If
            Dim freq = rig.GetFrequency(vfoIndex)
            ' The reply key carries the VFO index, e.g. a query for VFO 1 answers FREQ1=value.
            WriteResponse($"FREQ{vfoIndex}={freq}")
        Catch ex As Exception
            WriteResponse($"FREQ{vfoIndex}_ERROR={ex.Message}")
        End Try
    End Sub

    Private Sub HandleGetMode(vfoIndex As Integer)
        Try
            If rig Is Nothing Then
                WriteResponse("NO_RIG")
                Return
            End If
            Dim Vmode = rig.GetMode(vfoIndex)
            ' Same key pattern as frequency, e.g. MODE0=value for VFO 0.
            WriteResponse($"MODE{vfoIndex}={Vmode}")
        Catch ex As Exception
            WriteResponse($"MODE{vfoIndex}_ERROR={ex.Message}")
        End Try
    End Sub

    Private Sub HandleListRigs()
        Try
            ' Fetch the rig list using the existing function.
            Dim rigs As List(Of HamLib.RigInfo) = HamLib.GetRigList()

            ' Prepare the path for riglist.txt.
            Dim filePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "riglist.txt")

            ' Passing False overwrites any earlier riglist.txt. Each line is
            ' model;manufacturer;name, sorted by manufacturer and then by name.
            Using writer As New StreamWriter(filePath, False, Encoding.UTF8)
                For Each rigEntry In rigs.OrderBy(Function(x) x.Manufacturer).ThenBy(Function(x) x.Name)
                    writer.WriteLine($"{rigEntry.Model};{rigEntry.Manufacturer};{rigEntry.Name}")
                Next
            End Using

            ' Only the file path is returned, and it uses a colon separator rather than the equals
            ' sign used by the other replies.
            WriteResponse($"LIST_SAVED:{filePath}")
        Catch ex As Exception
            WriteResponse($"LIST_ERROR:{ex.Message}")
        End Try
    End Sub

    Private Sub HandleSetFrequency(vfoIndex As Integer, freqHz As Double)
        Try
            If rig Is Nothing Then
                WriteResponse("NO_RIG")
                Return
            End If

            Console.WriteLine($"DEBUG: HandleSetFrequency(vfo={vfoIndex}, freq={freqHz})")
            Console.Out.Flush()

            Dim result = rig.SetFrequency(vfoIndex, freqHz)
            ' A zero result is success; any other value is passed back as the error code in the
            ' reply.
            If result = 0 Then
                WriteResponse($"FREQSET{vfoIndex}=OK")
            Else
                WriteResponse($"FREQSET{vfoIndex}_ERROR={result}")
            End If
        Catch ex As Exception
            ' Exceptions reply without the VFO index, unlike the result-code error above.
            WriteResponse($"FREQSET_ERROR={ex.Message}")
        End Try
    End Sub

    Private Sub HandleSetMode(vfoIndex As Integer, modeName As String)
        Try
            If rig Is Nothing Then
                WriteResponse("NO_RIG")
                Return
            End If

            Dim modeValue As Integer
            ' modeName is already upper-cased by Main. Several names collapse onto one value: CWL
            ' and CWU both send CW, SAM sends AM rather than RIG_MODE_SAM, and FT8 and FT4 send
            ' PKTUSB.
            Select Case modeName.ToUpperInvariant()
                Case "USB" : modeValue = RigMode.RIG_MODE_USB
                Case "LSB" : modeValue = RigMode.RIG_MODE_LSB
                Case "CW" : modeValue = RigMode.RIG_MODE_CW
                Case "CWL" : modeValue = RigMode.RIG_MODE_CW
                Case "CWU" : modeValue = RigMode.RIG_MODE_CW
                Case "CWR" : modeValue = RigMode.RIG_MODE_CWR  ' CW Reversed mode (RIG_MODE_CWR = 1 << 7)
                Case "FM" : modeValue = RigMode.RIG_MODE_FM
                Case "AM" : modeValue = RigMode.RIG_MODE_AM
                Case "SAM" : modeValue = RigMode.RIG_MODE_AM
                Case "DIGU" : modeValue = RigMode.RIG_MODE_PKTUSB
                Case "DATAU" : modeValue = RigMode.RIG_MODE_PKTUSB
                Case "PKTUSB" : modeValue = RigMode.RIG_MODE_PKTUSB
                ' Additional digital modes
                Case "FT8" : modeValue = RigMode.RIG_MODE_PKTUSB  ' Biased to USB
                ' For example, "modeset 0 ft8" becomes FT8 and maps to RIG_MODE_PKTUSB = 1 << 11 =
                ' 2048, so SetMode(0, 2048) is called.
                Case "FT4" : modeValue = RigMode.RIG_MODE_PKTUSB  ' Biased to USB
                Case "DIGL" : modeValue = RigMode.RIG_MODE_PKTLSB
                Case "DATAL" : modeValue = RigMode.RIG_MODE_PKTLSB
                Case "PKTLSB" : modeValue = RigMode.RIG_MODE_PKTLSB
                Case "RTTY" : modeValue = RigMode.RIG_MODE_RTTY ' RIG_MODE_RTTY = 1 << 4
                Case Else
                    ' An unknown name is rejected here, before any call reaches the rig.
                    WriteResponse($"MODESET_ERROR=UnknownMode:{modeName}")
                    Return
            End Select

            ' Send the Modeset command
            Console.WriteLine($"DEBUG: HandleSetMode(vfo={vfoIndex}, mode={modeValue} ({modeName})")
            Console.Out.Flush()

            Dim result = rig.SetMode(vfoIndex, modeValue)

            ' Same convention as frequency setting: zero is OK, and any other value is reported
            ' with the VFO index.
            If result = 0 Then
                WriteResponse($"MODESET{vfoIndex}=OK")
            Else
                WriteResponse($"MODESET{vfoIndex}_ERROR={result}")
            End If
        Catch ex As Exception
            WriteResponse($"MODESET_ERROR={ex.Message}")
        End Try
    End Sub

End Module

''' <summary>
''' Each mode is a single bit, so values double from AM = 1 up to DSB = 1 &lt;&lt; 19 = 524288 and
''' can be combined with Or; NONE is 0.
''' </summary>
Public Enum RigMode
    RIG_MODE_NONE = 0
    RIG_MODE_AM = 1 << 0
    RIG_MODE_CW = 1 << 1
    RIG_MODE_USB = 1 << 2
    RIG_MODE_LSB = 1 << 3
    RIG_MODE_RTTY = 1 << 4
    RIG_MODE_FM = 1 << 5
    RIG_MODE_WFM = 1 << 6
    RIG_MODE_CWR = 1 << 7
    RIG_MODE_RTTYR = 1 << 8
    RIG_MODE_AMS = 1 << 9
    RIG_MODE_PKTLSB = 1 << 10
    RIG_MODE_PKTUSB = 1 << 11
    RIG_MODE_PKTFM = 1 << 12
    RIG_MODE_ECSSUSB = 1 << 13
    RIG_MODE_ECSSLSB = 1 << 14
    RIG_MODE_FAX = 1 << 15
    RIG_MODE_SAM = 1 << 16
    RIG_MODE_SAL = 1 << 17
    RIG_MODE_SAH = 1 << 18
    RIG_MODE_DSB = 1 << 19

End Enum
