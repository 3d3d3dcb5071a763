' Bridges spots to a radio's TCI server over a WebSocket and reads what the server sends back.
' OpenConnection or reConnect connect one shared ClientWebSocket through Connect, wait briefly,
' then run StartListen, which passes incoming text to parseTCI until the socket leaves the Open
' state. sendSpot builds a SPOT line for sendTci, which queues the bytes behind earlier sends and
' flashes the TCI LED on Form1 through the fade timer. State is shared with Form1 through
' commStateTCI, status text, tcidevice and Timer2: paths that find the socket not open clear the
' state and start Timer2, and paths that find it open stop it. When TCIDisabled is set, sending
' and connecting return early.
Imports System.Net
Imports System.Net.WebSockets
Imports System.Threading
Imports System.Security
Imports System.Threading.Tasks

Public Class TCICore

  ''' <summary>
  ''' Set only inside the receive loop and cleared when StartListen ends, so a second StartListen
  ''' call returns at once while a loop is reading.
  ''' </summary>
  Public listenerRunning As Boolean
  Private WithEvents fadeTimer As New System.Windows.Forms.Timer
  Dim ws As New ClientWebSocket
  ''' <summary>
  ''' Tail of the send queue: each new SendAsync starts only after the previous send task finishes,
  ''' whether that task succeeded or failed, so two sends never overlap on the socket.
  ''' </summary>
  Private sendChain As Task = Task.FromResult(True)

  Dim fadeStep As Integer = 5
  Dim greenColor As Color = Color.Lime
  Dim darkGreyColor As Color = Color.DimGray

  Dim fading As Boolean = False

  Private Const TimerInterval As Integer = 50 ' ms
  ''' <summary>
  ''' One millisecond above FadeDuration, so the tick's falling branch is reached only when the
  ''' modulo wraps, and the first tick past 400 ms ends the flash.
  ''' </summary>
  Private Const TotalDuration As Integer = 401 ' ms
  Private Const FadeDuration As Integer = 400 ' ms

  Dim fadeElapsedMs As Integer = 0

  Public Sub Initialize()
    fadeTimer.Interval = TimerInterval
    fadeTimer.Stop()

  End Sub

  Public Function getWSState()
    Return ws.State
  End Function

  ''' <summary>
  ''' Abort drops the socket without a close handshake and leaves it unusable, so a later connection
  ''' needs reConnect, which creates a new socket. Errors are ignored.
  ''' </summary>
  Public Sub CloseConnection()
		Try
			ws.Abort()
			Form1.Timer2.Stop()

		Catch ex As Exception

		End Try

	End Sub


    Public Sub sendSpot(dx, freqKHZ, spotter, comm, colorValueRGB)
    Dim txt = ""

    ' The spotter is appended before cleaning, so CleanComment applies to the combined text.
    comm = comm & " (Spotter " & spotter & ")"
    comm = helper.CleanComment(comm)

    ' kHz to Hz, e.g. 14074.5 becomes 14074500.
    Dim lFreq As Long = freqKHZ * 1000
    Dim lFreq_str As String = lFreq.ToString("F0")


    ' A spot is sent only when dx and spotter are non-empty and the frequency is positive;
    ' otherwise nothing is sent, counted or logged.
    If Not String.IsNullOrEmpty(dx) Then
      If freqKHZ > 0 Then
        If Not String.IsNullOrEmpty(spotter) Then
          txt = $"SPOT:{dx},"",{lFreq_str},{colorValueRGB},{comm};"
          sendTci(txt)

          ' commStateTCI was just set by sendTci, so the counter rises only when the frame was
          ' queued on an open socket.
          If Form1.commStateTCI Then
            Form1.LblSpotsSentTCI.Text = CInt(Form1.LblSpotsSentTCI.Text) + 1
          End If
          Form1.RichTextBox1.AppendText(txt + vbCrLf)
          Form1.RichTextBox1.ScrollToCaret()
        End If
      End If
    End If

  End Sub


  Public Function sendTci(txt As String) As Boolean
    If Form1.TCIDisabled Then
      Return False
    End If


    helper.writeDebug("TCICore: sendTCI() txt=" & txt, 0)

    '-------------------------
    If ws.State = WebSocketState.Open Then
      helper.writeDebug("TCICore: sendTCI() websocket open", 0)
      sendTci =  True
      Dim send As Byte() = System.Text.Encoding.UTF8.GetBytes(txt)

      ' The send is not awaited, so True means the frame was queued for SendAsync, not that the
      ' radio received it.
      Dim sock = ws
      sendChain = sendChain.ContinueWith(Function(t) sock.SendAsync(New ArraySegment(Of Byte)(send), WebSocketMessageType.Text, True, CancellationToken.None)).Unwrap()
      sendTci =  True

      Form1.writeConnStatus("running", "connected", "TCI")
      Form1.commStateTCI = True

      helper.writeDebug("TCICore: sendTCI() data sent=" & txt, 0)

      If Form1.Timer2.Enabled = True Then
        helper.writeDebug("TCICore: sendTCI() stopping connect timer", 0)
        Form1.Timer2.Stop()
      End If

      SetLEDTCIColor(greenColor)
      ' fadeElapsedMs is not reset here, so a send during a flash keeps the current fade position
      ' rather than starting a new full flash.
      fading = True
      fadeTimer.Start()

    Else
      helper.writeDebug("TCICore: sendTCI() websocket NOT OPEN", 2)
      Form1.writeConnStatus("error", "NO CONNECTION! (try reconnect)", "TCI")
      Form1.commStateTCI = False

      ' Clearing tcidevice marks the device as unknown until the next connection.
      tcidevice = ""


      sendTci =  False

      If Form1.Timer2.Enabled = False Then
        helper.writeDebug("TCICore: sendTCI() starting connect timer", 0)
        Form1.Timer2.Start()
      End If

    End If

  End Function

  ''' <summary>
  ''' Each tick adds 50 ms, so fadeElapsedMs runs 50, 100 … 400, giving alpha 0.125 … 1.0 from green
  ''' to grey. At 450 it reaches TotalDuration, the timer stops and the LED is left dark grey: about
  ''' 9 ticks per flash.
  ''' </summary>
  Private Sub fadeTimer_Tick(sender As Object, e As EventArgs) Handles fadeTimer.Tick

    If fading Then
      fadeElapsedMs += TimerInterval
      ' Example: at 450 ms, 450 Mod 401 = 49, so alpha is 49/400 ≈ 0.12 for one tick before the
      ' check below resets to dark grey.
      Dim currentTime As Integer = fadeElapsedMs Mod TotalDuration

      Dim alpha As Double
      If currentTime <= FadeDuration Then
        alpha = Math.Min(currentTime / FadeDuration, 1.0)
      Else
        alpha = Math.Min((TotalDuration - currentTime) / FadeDuration, 1.0)
      End If

      Dim interpolatedColor As Color = interpolateColor(greenColor, darkGreyColor, alpha)
      SetLEDTCIColor(interpolatedColor)

      If fadeElapsedMs >= TotalDuration Then
        fadeElapsedMs = 0
        fadeTimer.Stop()
        SetLEDTCIColor(darkGreyColor)
      End If
    End If

  End Sub


  Private Sub SetLEDTCIColor(newColor As Color)
    Form1.LEDTCIColor = newColor
    Form1.PanelLEDTCI.Invalidate()
  End Sub


  ''' <summary>
  ''' Example: Lime (0,255,0) to DimGray (105,105,105) at alpha 0.5 gives 52.5, 180, 52.5.
  ''' Convert.ToByte rounds halves to even, so the result is (52,180,52).
  ''' </summary>
  Public Function interpolateColor(firstColor As Color, secondColor As Color, alpha As Double) As Color

    'alpha = 0 -> firstColor
    'alpha = 1 -> secondColor

    ' check bounds
    alpha = Math.Max(0, Math.Min(1, alpha))

    ' interpolate individual colour components
    Dim r As Double = (1 - alpha) * Convert.ToInt32(firstColor.R) + alpha * Convert.ToInt32(secondColor.R)
    Dim b As Double = (1 - alpha) * Convert.ToInt32(firstColor.B) + alpha * Convert.ToInt32(secondColor.B)
    Dim g As Double = (1 - alpha) * Convert.ToInt32(firstColor.G) + alpha * Convert.ToInt32(secondColor.G)

    Return Color.FromArgb(255, Convert.ToByte(r), Convert.ToByte(g), Convert.ToByte(b))
  End Function

  ''' <summary>
  ''' Connection failures are caught and only reported in the status. Callers learn the outcome by
  ''' checking ws.State after a short delay.
  ''' </summary>
  Public Async Function Connect(ip As String, port As String) As Task
    If Form1.TCIDisabled Then
      Return
    End If

    writeDebug("TCICore: connect() ip=" & ip & " port=" & port, 0)
    Dim hoststr = "ws://" + ip + ":" + port
    writeDebug("TCICore: connect() hoststr=" & hoststr, 0)


    Dim host As Uri = New Uri(hoststr)
    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

    writeDebug("TCICore: connect() awaiting connectAsync", 0)

    Try
      Await ws.ConnectAsync(host, CancellationToken.None)

    Catch ex As Exception
      If Form1.TCIDisabled Then
        Form1.writeConnStatus("", "disabled", "TCI")
      Else
        Form1.writeConnStatus("error", "NO CONNECTION! (try reconnect)", "TCI")
		  End If
    End Try


  End Function

  ''' <summary>
  ''' A ClientWebSocket can connect only once, so a new instance replaces ws before connecting. As
  ''' an Async Sub it cannot be awaited, and the caller continues at the first Await.
  ''' </summary>
  Public Async Sub reConnect(ip As String, port As String)

    If Form1.TCIDisabled Then
      Return
    End If

    writeDebug("TCICore: reConnect() ip=" & ip & " port=" & port, 0)


    ws = New ClientWebSocket

    writeDebug("TCICore: reConnect() calling connect()", 0)

    Await Connect(ip, port)

    ' This status is written after Connect returns and stays until the state check below replaces
    ' it. On failure, the text from Connect is overwritten and stays as RECONNECTING.
    Form1.writeConnStatus("error", "RECONNECTING...", "TCI")

    writeDebug("TCICore: reConnect() waiting 300ms", 0)

    Await Task.Delay(300)

    writeDebug("TCICore: reConnect() we waited", 0)

    If ws.State = WebSocketState.Open Then
      writeDebug("TCICore: reConnect() websocket is open. connected.", 1)

      Form1.commStateTCI = True
      Form1.writeConnStatus("running", "connected", "TCI")

      If Form1.Timer2.Enabled = True Then
        Form1.Timer2.Stop()
        writeDebug("TCICore: reConnect() stopping connect timer", 0)
      End If


      writeDebug("TCICore: reConnect() calling startListen()", 0)

      Await StartListen()

    End If


  End Sub

    ''' <summary>
    ''' Uses the existing ws rather than a new one, so it works only while that socket has never
    ''' been connected or aborted.
    ''' </summary>
    Public Async Sub OpenConnection(ip As String, port As String)

    If Form1.TCIDisabled Then
      Form1.writeConnStatus("", "- - -", "TCI")
      Return
    End If


    writeDebug("TCICore: openConnection() initconnectToTCI() ip=" & ip & " port=" & port, 0)

    writeDebug("TCICore: calling connect()", 0)


    Await Connect(ip, port)

    Form1.writeConnStatus("", "CONNECTING...", "TCI")

    If Form1.Timer2.Enabled = True Then
      Form1.Timer2.Stop()
      writeDebug("TCICore: openConnection() stopping connect timer", 0)
    End If

    writeDebug("TCICore: openConnection() wait 300ms for websocket connecting", 0)

    Await Task.Delay(300)

    writeDebug("TCICore: openConnection() we waited. ws.State=" & ws.State.ToString, 0)


    If ws.State = WebSocketState.Open Then
      writeDebug("TCICore: openConnection() websocket IS open", 1)

      ' The greeting goes through sendTci, so it also sets the connected state and flashes the LED
      ' before StartListen runs.
      sendTci("Here is Cluster-TCI-Bridge by ZENRIDOR. Nice to see you!")

      Form1.writeConnStatus("running", "connected", "TCI")
      Form1.commStateTCI = True

      If Form1.Timer2.Enabled = True Then
        writeDebug("TCICore: openConnection() stopping connect timer", 0)
        Form1.Timer2.Stop()
      End If

      writeDebug("TCICore: openConnection() startListener", 0)

      Await StartListen()

    Else

      writeDebug("TCICore: openConnection() websocket is not open", 2)

      ' If the socket is still connecting, only the status text and a 50 ms pause differ. Both
      ' branches then mark the link down and start Timer2.
      If ws.State = WebSocketState.Connecting Then
        Form1.writeConnStatus("", "connecting", "TCI")
        Await Task.Delay(50)

      Else
        Form1.writeConnStatus("error", "NO CONNECTION! (try reconnect)", "TCI")

      End If

      Form1.commStateTCI = False
      tcidevice = ""

      If Form1.Timer2.Enabled = False Then
        writeDebug("TCICore: openConnection() starting connect timer", 0)
        Form1.Timer2.Start()
      End If


    End If


  End Sub

  Public Async Function StartListen() As Task
    writeDebug("TCICore: startListener() init", 0)
    If listenerRunning = True Then
      Return
    End If

    Try

      If ws.State = WebSocketState.Open Then
        writeDebug("TCICore: startListener() websocket open. connected.", 0)

        Form1.writeConnStatus("running", "connected", "TCI")
        Form1.commStateTCI = True

        If Form1.Timer2.Enabled = True Then
          writeDebug("TCICore: startListener() stopping connect timer", 0)
          Form1.Timer2.Stop()
        End If

      Else
        writeDebug("TCICore: startListener() websocket not open", 2)
        Form1.writeConnStatus("error", "NO CONNECTION! (try reconnect)", "TCI")
        Form1.commStateTCI = False
        tcidevice = ""

        If Form1.Timer2.Enabled = False Then
          writeDebug("TCICore: startListener() start connect timer", 0)
          Form1.Timer2.Start()
        End If
        End If

        writeDebug("TCICore: startListener() Waiting for incoming TCI data while websocket is open...", 0)

      ' The outer loop runs once per message. After a Close frame the socket is no longer Open, so
      ' the loop ends, and it also ends once TCIDisabled is set.
      Do While (ws.State = WebSocketState.Open And Form1.TCIDisabled = False)

        Form1.commStateTCI = True
        listenerRunning = True

        ' This one 1024-byte array is reused for every read, and each read decodes only the first
        ' result.Count bytes.
        Dim buffer = New ArraySegment(Of Byte)(New Byte(1023) {})

        Do While True
          writeDebug("TCICore: startListener() reading data from buffer", 0)

          Dim result As WebSocketReceiveResult = Await ws.ReceiveAsync(New ArraySegment(Of Byte)(buffer.Array), CancellationToken.None)

          If result.MessageType = WebSocketMessageType.Close Then
            writeDebug("TCICore: startListener() websocket closed!", 2)
            Form1.writeConnStatus("error", "NO CONNECTION! (try reconnect)", "TCI")
            Form1.commStateTCI = False
            tcidevice = ""

            If Form1.Timer2.Enabled = False Then
              writeDebug("TCICore: startListener() start connect timer", 0)
              Form1.Timer2.Start()
            End If

            Exit Do

          Else
            If Form1.Timer2.Enabled = True Then
              writeDebug("TCICore: startListener() websocket open. stop connect timer", 0)
              Form1.Timer2.Stop()
            End If

            ' Each chunk is decoded and parsed on its own, so a message longer than 1024 bytes
            ' reaches parseTCI as several pieces.
            Dim txt As String = System.Text.Encoding.UTF8.GetString(buffer.Array, 0, result.Count)

            Form1.receivedTxt.Text += txt + vbCrLf

            writeDebug("TCICore: startListener() received from TCI=" & txt, 0)

            parseTCI(txt)
            txt = ""

            ' A message that has not ended keeps the inner loop reading its next chunk. A complete
            ' message returns control to the outer state check.
            If result.EndOfMessage Then Exit Do

          End If

        Loop
      Loop

      writeDebug("TCICore: startListener() websocket NOT OPEN ... listener stopped", 2)
      listenerRunning = False

    Catch ex As Exception

      ' When TCI is disabled, the exception is expected from shutting the socket down, so the
      ' status and Timer2 are left alone.
      If Form1.TCIDisabled = False Then
        writeDebug("TCICore: startListener() DIED !!!! Exception ex=" & ex.Message, 2)
        Form1.writeConnStatus("error", "NO CONNECTION! (try reconnect)", "TCI")
        Form1.commStateTCI = False
        tcidevice = ""

        If Form1.Timer2.Enabled = False Then
          Form1.Timer2.Start()
        End If
      Else
        writeDebug("TCICore: startListener() DIED with exception, but ok (TCI disabled)", 2)

      End If


      listenerRunning = False
    End Try

    listenerRunning = False
  End Function


End Class
