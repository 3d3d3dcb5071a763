' Maintains one TCP telnet session to a DX cluster node: it logs in, reads the node's text, turns
' spot and solar-weather lines into data for the main form, and reconnects after failures. Start
' runs InitializeTelnetAsync and TelnetConnectAsync for the login, then tcpListenerPassive reads
' data while MonitorConnectionAsync watches for a closed peer. Failures lead either to
' CheckConnectionAvailabilityAsync, which probes with back-off and logs in again, or to
' StartReconnectLoop, which calls Start every 30 s. All these loops share the flags connected,
' disconnectrequested, connectionexception, dupeLoginDetected, TelnetManuallyStopped, reconnecting
' and listenerrunning, and each loop stops when one of them says so.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Security.Cryptography

''' <summary>
''' One instance serves one cluster entry. TelnetNumber picks its INI section and prefixes its lines
''' in the raw log, and it is recorded as the last active cluster when a batch of spots arrives, so
''' several instances can run side by side.
''' </summary>
Public Class TelnetCluster

    ''' <summary>
    ''' Shared by every instance and advanced with Interlocked.Increment, so spots from several
    ''' clusters get one strictly rising sequence, which the grid uses as its secondary sort key.
    ''' </summary>
    Private Shared _spotSequenceCounter As Long
    Public TelnetClient As TcpClient
    Public ThisStream As NetworkStream
    Public receivedspot As Boolean
    Public TelnetStatus As Integer  '0= now or retrying to connect, 1 = connected, 2 = not connected/stopped
    Public TelnetStatusTxt As String
    ''' <summary>
    ''' Maps a frequency plus the spot comment to a mode name; an empty result is stored as an empty
    ''' mode.
    ''' </summary>
    Private FreqMan As New FrequencyManager
    ''' <summary>
    ''' True only after the node's welcome text or a &lt;nologin&gt; connect. The listener, monitor,
    ''' reconnect and probe loops all stop or skip work based on it.
    ''' </summary>
    Public connected As Boolean  'connected to node
    ''' <summary>
    ''' Set by StopTelnet and by the listener on a dupe login. It ends the listener and login loops
    ''' and blocks reconnects from MonitorConnectionAsync and the probe loop until Start clears it.
    ''' </summary>
    Public disconnectrequested As Boolean = False
    ''' <summary>
    ''' Checked by StartReconnectLoop and by Start(False); cleared by Start(True) and again when a
    ''' login succeeds.
    ''' </summary>
    Public TelnetManuallyStopped As Boolean = False     'connection was stopped manually. Don't ramp up reconnect loops anymore.
    ''' <summary>
    ''' While set, MonitorConnectionAsync does not overwrite the status shown after a lost
    ''' connection; Start clears it.
    ''' </summary>
    Public SilentStop As Boolean = False     'for disabling or no internet connection
    ''' <summary>
    ''' Set by every failed attempt in TelnetConnectAsync, which ends both login loops after one
    ''' try; Start and the availability probe reset it before the next login.
    ''' </summary>
    Private connectionexception As Boolean 'stop relogin when the telnet node doesnt respond
    ''' <summary>
    ''' Once set, no automatic path retries: StartCheckingConnectToTelnet, the probe loop and
    ''' StartReconnectLoop all exit on it, and only Start clears it.
    ''' </summary>
    Private dupeLoginDetected As Boolean = False
    ''' <summary>
    ''' Last state written to the INI file, kept so that repeated identical states cause no file
    ''' writes.
    ''' </summary>
    Private lastPersistedConnectionState As String = String.Empty
    ''' <summary>
    ''' Date.MinValue makes the first CanSendShDx100 check pass, because the elapsed time is then
    ''' enormous.
    ''' </summary>
    Private lastShDx100SentUtc As Date = Date.MinValue
    ''' <summary>
    ''' One-shot request: Start sends sh/dx/100 on the next successful connect even when SendSHDX is
    ''' off, then clears the flag.
    ''' </summary>
    Public Send100OnNextConnect As Boolean = False
    ''' <summary>
    ''' Drives the LED fade after a spot batch; its own Tick handler stops and resets it once the
    ''' fade time has passed.
    ''' </summary>
    Private WithEvents fadeTimer As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Sends a keep-alive command. Its interval is set in Start; it is started after a successful
    ''' connect and stopped on manual stop or on a failed attempt.
    ''' </summary>
    Private WithEvents heartbeatTimer As New System.Windows.Forms.Timer()
    ''' <summary>
    ''' Strips a trailing dash-number suffix so that the same station spotting through several node
    ''' connections resolves to one callsign; null or blank input is returned unchanged.
    ''' </summary>
    Private Shared Function NormalizeSpotterCallsign(ByVal rawSpotter As String) As String
        If String.IsNullOrWhiteSpace(rawSpotter) Then
            Return rawSpotter
        End If
        ' Example: "N0CALL-2" becomes "N0CALL". Only digits after the last dash are removed, so
        ' "N0CALL-#" stays as it is.
        Return Regex.Replace(rawSpotter.Trim(), "-\d+$", "")
    End Function

    Private _SpotCount As Integer
    ''' <summary>
    ''' Counts spot lines that parsed and passed the 450000 kHz limit, before the duplicate and age
    ''' checks; Start and StopTelnetManual reset it to zero.
    ''' </summary>
    Public Property SpotCount As Integer
        Get
            Return _SpotCount
        End Get
        Set(value As Integer)
            _SpotCount = value
        End Set
    End Property

    Private _TelnetHost As String
    Public Property TelnetHost As String
        Get
            Return _TelnetHost
        End Get
        Set(value As String)
            _TelnetHost = value
        End Set
    End Property

    Private _TelnetPort As Integer
    Public Property TelnetPort As Integer
        Get
            Return _TelnetPort
        End Get
        Set(value As Integer)
            _TelnetPort = value
        End Set
    End Property

    Private _TelnetUser As String
    ''' <summary>
    ''' The literal value &lt;nologin&gt; skips the login dialogue entirely. The value is also used
    ''' to recognise own spots and the skimmer greeting.
    ''' </summary>
    Public Property TelnetUser As String
        Get
            Return _TelnetUser
        End Get
        Set(value As String)
            _TelnetUser = value
        End Set
    End Property

    Private _TelnetNumber As Integer
    Public Property TelnetNumber As Integer
        Get
            Return _TelnetNumber
        End Get
        Set(value As Integer)
            _TelnetNumber = value
        End Set
    End Property

    Private _TelnetPassword As String
    ''' <summary>
    ''' Sent with logging off, so the debug log shows asterisks instead of the password.
    ''' </summary>
    Public Property TelnetPassword As String
        Get
            Return _TelnetPassword
        End Get
        Set(value As String)
            _TelnetPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed from TelnetUser at the start of every TelnetConnectAsync call.
    ''' </summary>
    Private NoWelcome As Boolean = False

    Private _SendSHDX As Boolean
    ''' <summary>
    ''' When True, Start sends sh/dx/100 after each successful connect, subject to the 15 s cooldown
    ''' shared with Send100OnNextConnect.
    ''' </summary>
    Public Property SendSHDX As Boolean
        Get
            Return _SendSHDX
        End Get
        Set(value As Boolean)
            _SendSHDX = value
        End Set
    End Property

    ''' <summary>
    ''' Guard for StartReconnectLoop so that only one reconnect loop runs. While it is True, the
    ''' availability probe loop also stops.
    ''' </summary>
    Private reconnecting As Boolean = False
    ''' <summary>
    ''' Guard for tcpListenerPassive so that one reader runs per instance. It is reset in that
    ''' function's Finally block, so a new listener can start after any exit.
    ''' </summary>
    Private listenerrunning As Boolean = False
    ''' <summary>
    ''' Holds the unterminated tail of the previous read so that a spot line split across two reads
    ''' is parsed whole; it is cleared each time the listener starts.
    ''' </summary>
    Private pendingLineFragment As String = ""


    Dim fadeStep As Integer = 5
    Dim greenColor As Color = Color.Lime
    Dim darkGreyColor As Color = Color.DimGray
    Private fading As Boolean = False
    ''' <summary>
    ''' With a 50 ms tick and a 401 ms total, a fade runs nine ticks. Eight ticks raise
    ''' fadeElapsedMs to 400 and alpha from 0.125 to 1.0, and the ninth reaches 450, which passes
    ''' 401 and ends the fade.
    ''' </summary>
    Private Const TimerInterval As Integer = 50 ' milliseconds
    Private Const TotalDuration As Integer = 401 ' milliseconds 
    Private Const FadeDuration As Integer = 400 ' milliseconds
    ''' <summary>
    ''' Milliseconds into the current fade; reset to zero when the fade ends.
    ''' </summary>
    Private fadeElapsedMs As Integer = 0
    ''' <summary>
    ''' Counts heartbeat ticks over the whole life of the instance. It is never reset here, so only
    ''' the very first tick is skipped.
    ''' </summary>
    Dim heartbeatTick As Integer = 0

    ''' <summary>
    ''' Example: a TelnetNumber of 0 or less gives section "Telnet", and TelnetNumber 2 gives
    ''' "Telnet2".
    ''' </summary>
    Private Function GetIniSectionName() As String
        If TelnetNumber <= 0 Then
            Return "Telnet"
        End If
        Return $"Telnet{TelnetNumber}"
    End Function

    ''' <summary>
    ''' Writes the state and a local timestamp to this cluster's INI section, but only when the
    ''' state differs from the one last written. Any write error is logged, not thrown.
    ''' </summary>
    Private Sub PersistLastConnectionStateIfChanged(stateText As String)
        Try
            If String.IsNullOrWhiteSpace(stateText) Then Return
            ' The comparison ignores case, so "Offline" after "offline" is not written again.
            If String.Equals(lastPersistedConnectionState, stateText, StringComparison.OrdinalIgnoreCase) Then Return

            ' The cache is updated before the write. If the write fails, the same state is not
            ' attempted again until a different state has come in between.
            lastPersistedConnectionState = stateText
            INI_WriteValueToFile(GetIniSectionName(), "LastConnectionState", stateText, Form1.inifile)
            INI_WriteValueToFile(GetIniSectionName(), "LastConnectionStateTime", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"), Form1.inifile)
        Catch ex As Exception
            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): PersistLastConnectionStateIfChanged() failed: {ex.Message}", Loglevel.Warn)
        End Try
    End Sub

    Public Function CanSendShDx100(Optional cooldownSeconds As Integer = 15) As Boolean
        ' Example: with the default 15 s, a call 10 s after MarkShDx100Sent returns False and one
        ' 20 s after returns True; before any send it returns True.
        Return (DateTime.UtcNow - lastShDx100SentUtc).TotalSeconds >= cooldownSeconds
    End Function

    ''' <summary>
    ''' Callers pair this with a passing CanSendShDx100 check, as Start does, so the cooldown counts
    ''' from the actual send.
    ''' </summary>
    Public Sub MarkShDx100Sent()
        lastShDx100SentUtc = DateTime.UtcNow
    End Sub
    ''' <summary>
    ''' Stores the settings only. Timers, sockets and state flags stay at their defaults until
    ''' Initialize and Start are called.
    ''' </summary>
    Sub New(host As String, port As Integer, user As String, password As String, sendshdx As Boolean, nr As Integer)
        TelnetHost = host
        TelnetPort = port
        TelnetUser = user
        TelnetPassword = password
        TelnetNumber = nr
        SpotCount = 0
        Me.SendSHDX = sendshdx ' Me: VB names are case-blind, so the bare name is the parameter itself
    End Sub

    ''' <summary>
    ''' Only the fade interval is set here. The heartbeat interval is set in Start, so Start must
    ''' run before the heartbeat timer ticks at its intended rate.
    ''' </summary>
    Sub Initialize()
        fadeTimer.Interval = TimerInterval
        fadeTimer.Stop() ' Ensure the timer is not running initially
        heartbeatTimer.Stop() ' Ensure the timer is not running initially
    End Sub

    ''' <summary>
    ''' Leaves every setting at its default, so TelnetNumber 0 maps to the plain Telnet INI section.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Marks the session as stopped and closes the stream and the socket, each in its own Try so
    ''' that one failing close does not skip the other. It neither stops the heartbeat timer nor
    ''' starts any reconnect.
    ''' </summary>
    Public Sub StopTelnet()
        Try
            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): StopTelnet() called", Loglevel.Info)
            ' The flags are set before anything is closed, so the listener and monitor loops,
            ' which read these flags, treat the resulting I/O errors as a requested stop.
            disconnectrequested = True
            connected = False
            TelnetStatusTxt = "stopped"
            TelnetStatus = 2

            Try
                If ThisStream IsNot Nothing Then
                    ThisStream.Close()
                    ThisStream.Dispose()
                    WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): stream closed", Loglevel.Info)
                End If
            Catch ex As Exception
                WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): stream close failed: {ex.Message}", Loglevel.Warn)
            End Try

            ' Close is called whether or not the socket still reports Connected; the Connected
            ' check only decides whether to log.
            If TelnetClient IsNot Nothing Then
                Try
                    If TelnetClient.Connected Then
                        WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): closing TelnetClient socket", Loglevel.Info)
                    End If
                    TelnetClient.Close()
                Catch ex As Exception
                    WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): error closing TelnetClient: {ex.Message}", Loglevel.Warn)
                End Try
            End If
        Catch ex As Exception
            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): StopTelnet() failed: {ex.Message}", Loglevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' User-initiated stop. The manual and silent flags make StartReconnectLoop and Start(False)
    ''' give up and keep MonitorConnectionAsync from rewriting the status; the UI is told before the
    ''' heartbeat stops.
    ''' </summary>
    Public Sub StopTelnetManual()
        SpotCount = 0
        TelnetManuallyStopped = True
        SilentStop = True
        reconnecting = False ' Important for restart
        StopTelnet()
        Form1.OnClusterStatusChanged(Me)
        heartbeatTimer.Stop()
    End Sub


    ''' <summary>
    ''' Starts the background availability probe after a failed login or connect, unless a duplicate
    ''' login was seen.
    ''' </summary>
    Private Sub StartCheckingConnectToTelnet(from As Object)

        If dupeLoginDetected Then
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): StartCheckingConnectToTelnet() suppressed because status is dupe login", Loglevel.Info)
            Return
        End If
        'we lost connection. Reconnect!
        Dim cts As New CancellationTokenSource()
        ' The probe task is not awaited, so this returns at once. Its token source is never
        ' cancelled here, so the probe ends only on its state conditions.
        CheckConnectionAvailabilityAsync(cts.Token)
    End Sub

    ''' <summary>
    ''' Writes one command line to the node. Passing log=False hides the text in the debug log, and
    ''' that is how the password is sent.
    ''' </summary>
    Public Sub SendData(data As String, log As Boolean)

        Try
            If log = True Then
                WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): SendData()={data}", Loglevel.DebugLevel)
            Else
                WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): SendData()=*******", Loglevel.DebugLevel)
            End If
            ' Uses ASCII encoding with a CRLF terminator; the encoder replaces characters outside
            ' ASCII, so such text is sent altered.
            Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(data & vbCrLf)
            ThisStream.Write(sendBytes, 0, sendBytes.Length)
        Catch ex As Exception
            ' Any send failure, including a stream that was never opened, leaves the link not
            ' connected and closed. No exception reaches the caller. A link that was up is
            ' handed to the reconnect loop.
            Dim wasConnected As Boolean = connected
            connected = False
            TelnetStatusTxt = "not connected"
            TelnetStatus = 2
            Form1.OnClusterStatusChanged(Me)
            Try
                StopTelnet() ' to avoid some problems with reconnect. Not nice!
            Catch
            End Try
            ' During shutdown no reconnect is started, even if the link was up.
            If wasConnected AndAlso Not Form1.isShuttingDown Then
                StartReconnectLoop()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Launches the reader and returns almost at once: Wait(1) blocks this thread for at most 1 ms,
    ''' and the listener keeps running on its own after that.
    ''' </summary>
    Sub startListener()
        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): start listener. waiting for async tcpListenerPassive")
        ' The listener guards itself against a second start, so calling this while a listener runs
        ' only logs a warning.
        tcpListenerPassive().Wait(1)

    End Sub

    ''' <summary>
    ''' displays a windows notification on alarm message with some spot details
    ''' </summary>
    Private Sub ShowWindowsSpotNotification(
        ByVal typ As String,
        ByVal dx As String,
        ByVal dxCountry As String,
        ByVal freq As Double,
        ByVal mode As String,
        ByVal dxlat As Double,
        ByVal dxlon As Double
    )
        ' Shows a notification window only when the user enabled it and the main form has a window
        ' handle. The window is created on the UI thread through BeginInvoke, and every failure is
        ' logged rather than thrown.
        If Form1.AlarmWindowsNotify Then
            Try
                If My.Forms.m_Form1 Is Nothing OrElse Form1.IsDisposed OrElse Not Form1.IsHandleCreated Then
                    WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Windows notification skipped - main form not ready", Loglevel.Warn)
                    Exit Sub
                End If

                ' BeginInvoke queues the work without waiting, so the listener thread is not held
                ' up by the UI.
                Form1.BeginInvoke(DirectCast(
                    Sub()
                        Try
                            ' The form may start shutting down between queuing and running, so the
                            ' state is checked again inside the UI callback.
                            If Form1.isShuttingDown OrElse Form1.IsDisposed Then
                                Exit Sub
                            End If

                            Dim _FormNotify As New FormNotify()
                            _FormNotify.ShowNotification(
                                typ,
                                dx,
                                dxCountry,
                                freq,
                                mode,
                                dxlat,
                                dxlon
                            )
                        Catch ex As Exception
                            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Windows notification UI failed: {ex.Message}", Loglevel.Warn)
                        End Try
                    End Sub,
                    MethodInvoker
                ))
            Catch ex As Exception
                WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Windows notification dispatch failed: {ex.Message}", Loglevel.Warn)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' check if we have worked the callsign already on that band/mode
    ''' </summary>
    ''' <returns>true/false</returns>
    Public Function GetIsWorked(ByVal dx As String, ByVal band As String, ByVal mode As String) As Boolean
        ' The callsign is upper-cased before the lookup, so dx must not be Nothing. Band and mode
        ' are normalized the same way on both sides of the comparison.
        dx = dx.ToUpperInvariant()
        Dim bandKey As String = NormalizeQsoBandKey(band)
        Dim modeKey As String = NormalizeQsoModeKey(mode)

        If QsoData.WorkedCallsigns.ContainsKey(dx) Then
            ' Example: a logged pair ("20 m", "USB") matches a spot on band "20M" with mode "LSB",
            ' since both normalize to 20M and SSB.
            Return QsoData.WorkedCallsigns(dx).Any(Function(pair) NormalizeQsoBandKey(pair.Item1) = bandKey AndAlso NormalizeQsoModeKey(pair.Item2) = modeKey)
        End If

        Return False
    End Function


    ''' <summary>
    ''' check if we have worked the country already on that band/mode
    ''' </summary>
    ''' <returns>true/false</returns>
    Public Function GetIsWorkedDxcc(ByVal country As String, ByVal band As String, ByVal mode As String) As Boolean
        ' Same test as GetIsWorked, but keyed by the upper-cased country name instead of the
        ' callsign.
        country = country.ToUpperInvariant()
        Dim bandKey As String = NormalizeQsoBandKey(band)
        Dim modeKey As String = NormalizeQsoModeKey(mode)

        If QsoData.WorkedCountries.ContainsKey(country) Then
            Return QsoData.WorkedCountries(country).Any(Function(pair) NormalizeQsoBandKey(pair.Item1) = bandKey AndAlso NormalizeQsoModeKey(pair.Item2) = modeKey)
        End If

        Return False
    End Function


    ''' <summary>
    ''' check if country is a new one (not worked before)
    ''' </summary>
    ''' <returns>true = new one, false = nothing new. I worked some QSOs with this country already</returns>
    Public Function GetIsNewOne(ByVal country As String) As Boolean
        ' Any QSO at all with the country, on any band or mode, makes it not new; country must not
        ' be Nothing.
        country = country.ToUpperInvariant()
        Return Not QsoData.WorkedCountries.ContainsKey(country)
    End Function


    ''' <summary>
    ''' check if the country is new on that band
    ''' </summary>
    ''' <returns>true = new, false = already worked</returns>
    Public Function GetIsNewBand(ByVal country As String, ByVal band As String) As Boolean
        ' True when the country has never been worked or has no QSO on the normalized band,
        ' whatever the mode.
        country = country.ToUpperInvariant()
        Dim bandKey As String = NormalizeQsoBandKey(band)
        If Not QsoData.WorkedCountries.ContainsKey(country) Then Return True

        ' Example: a country worked only on "40M" gives True for band "20m" and False for "40 m".
        Return Not QsoData.WorkedCountries(country).Any(Function(pair) NormalizeQsoBandKey(pair.Item1) = bandKey)
    End Function


    ''' <summary>
    ''' Checks if the combination of band and mode group is new for the country.
    ''' modeGroup must be one of: CW, PHONE, DIGITAL
    ''' </summary>
    ''' <returns>True if spot is new, false if already worked</returns>
    Public Function GetIsNewModeOnBand(ByVal country As String, ByVal band As String, ByVal modeGroup As String) As Boolean
        ' Uses the separate mode-group table and compares the group name case-insensitively,
        ' without the SSB/CW folding that NormalizeQsoModeKey applies to modes.
        Dim modeUpper As String = modeGroup

        Dim countryUpper As String = country.ToUpperInvariant()
        Dim bandKey As String = NormalizeQsoBandKey(band)

        If Not QsoData.WorkedCountriesModegroup.ContainsKey(countryUpper) Then
            Return True ' Country not worked on this band/mode -> new mode on band
        End If

        Return Not QsoData.WorkedCountriesModegroup(countryUpper).Any(Function(pair) NormalizeQsoBandKey(pair.Item1) = bandKey AndAlso pair.Item2.ToUpperInvariant() = modeUpper.ToUpperInvariant())
    End Function

    ''' <summary>
    ''' Removes every space, trims and upper-cases; Nothing becomes an empty key. Example: " 20 m"
    ''' gives "20M".
    ''' </summary>
    Private Shared Function NormalizeQsoBandKey(band As String) As String
        Return If(band, String.Empty).Replace(" ", String.Empty).Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Folds sideband and CW variants so that log entries and spots compare equal. Example: "usb"
    ''' gives "SSB" and "cw-l" gives "CW"; any other mode, such as "FT8", is only trimmed and
    ''' upper-cased.
    ''' </summary>
    Private Shared Function NormalizeQsoModeKey(mode As String) As String
        Dim modeKey As String = If(mode, String.Empty).Trim().ToUpperInvariant()

        Select Case modeKey
            Case "USB", "LSB", "SSB"
                Return "SSB"
            Case "CWU", "CWL", "CW-U", "CW-L"
                Return "CW"
            Case Else
                Return modeKey
        End Select
    End Function

    ''' <summary>
    ''' Appends a batch of spot arrays to the main form's spot table, reapplies the grid's current
    ''' sort and optionally scrolls. When called off the UI thread, it adds and sorts but never
    ''' scrolls.
    ''' </summary>
    Private Sub AddEntriesToSpotTable(entries As List(Of Object()))
        Dim swTotal As Stopwatch = Stopwatch.StartNew()
        Dim swAddRows As Stopwatch = Stopwatch.StartNew()
        ' BeginLoadData suspends notifications and index maintenance while the rows are added, and
        ' EndLoadData applies them once for the whole batch.
        Form1.spotTable.BeginLoadData()
        For Each e In entries
            Dim row As DataRow = Form1.spotTable.NewRow()
            ' Each entry is a 22-element array in the order the listener builds it: index 0 is the
            ' DX call and 1 the DX country, which also selects the flag image, continuing up to
            ' 21, the sequence number.
            row("dx") = e(0)
            row("dxfflag") = Form1.GetFlagImageForCountry(CStr(e(1)))
            row("dxcountry") = e(1)
            row("freq") = e(2)
            row("mode") = e(3)
            row("band") = e(4)
            row("time") = e(5)
            row("spotter") = e(6)
            row("comment") = e(7)
            row("ownspot") = e(8)
            row("send2tci") = e(9)
            row("rgbBGColor") = e(10)
            row("rgbFGColor") = e(11)
            row("country") = e(12)
            row("continent") = e(13)
            row("timestamp") = e(14)
            row("latitude") = e(15)
            row("longitude") = e(16)
            row("dxcontinent") = e(17)
            row("adifstate") = e(18)
            row("modegroup") = e(19)
            row("qsluser") = e(20)
            row("sortsequence") = e(21)

            Form1.spotTable.Rows.Add(row)
        Next

        Form1.spotTable.EndLoadData()
        swAddRows.Stop()

        Dim swSort As Stopwatch = Stopwatch.StartNew()
        ' The view's sort is rebuilt from the grid's sorted column so that new rows land in sorted
        ' position instead of at the end.
        Dim sortedColumn = Form1.DataGridViewSpots.SortedColumn
        If sortedColumn IsNot Nothing Then
            Dim dir As String = If(Form1.DataGridViewSpots.SortOrder = SortOrder.Ascending, "ASC", "DESC")
            ' The sequence number is the secondary key in the same direction, so rows with equal
            ' values keep arrival order. Example: sorting by freq descending gives "freq DESC,
            ' sortsequence DESC".
            Dim newSort = $"{sortedColumn.DataPropertyName} {dir}, sortsequence {dir}"
            ' Assigning Sort re-sorts the view, so it is only done when the expression actually
            ' changes.
            If Form1.spotTable.DefaultView.Sort <> newSort Then
                Form1.spotTable.DefaultView.Sort = newSort
            End If
            If dir = "ASC" Then
                sortedColumn.HeaderCell.SortGlyphDirection = SortOrder.Ascending
            ElseIf dir = "DESC" Then
                sortedColumn.HeaderCell.SortGlyphDirection = SortOrder.Descending
            End If
        End If
        swSort.Stop()

        Dim swScrollPrep As Stopwatch = Stopwatch.StartNew()
        Dim needsScroll As Boolean
        ' Reading the auto-scroll setting from a worker thread is avoided; in that case the batch
        ' simply does not scroll.
        If Form1.InvokeRequired Then
            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) skipped synchronous SpotGridAutoScroll read from worker thread", Loglevel.DebugLevel)
            needsScroll = False
        Else
            needsScroll = Form1.SpotGridAutoScroll
        End If
        swScrollPrep.Stop()

        If needsScroll Then
            Form1.BeginInvoke(
                Sub()
                    ' scrollFromCode marks the scroll as programmatic while it runs, and the
                    ' Finally clears it even if scrolling throws.
                    Form1.scrollFromCode = True

                    Try
                        If Form1.DataGridViewSpots.Rows.Count > 0 Then
                            ' A descending sort scrolls to row 0; any other sort order scrolls to
                            ' the last row.
                            Dim firstRowIndex As Integer = If(Form1.DataGridViewSpots.SortOrder = SortOrder.Descending, 0, Form1.DataGridViewSpots.Rows.Count - 1)
                            If firstRowIndex >= 0 AndAlso firstRowIndex < Form1.DataGridViewSpots.Rows.Count Then
                                Try
                                    Form1.DataGridViewSpots.FirstDisplayedScrollingRowIndex = firstRowIndex
                                Catch ex As InvalidOperationException
                                    WriteDebug("Scroll skipped: " & ex.Message, Loglevel.Warn)
                                End Try
                            End If

                            If Form1.DataGridViewSpots.SortOrder = SortOrder.Descending Then
                                Dim displayedRows As Integer = Form1.DataGridViewSpots.DisplayedRowCount(False)
                                If displayedRows > 0 Then
                                    ' Example: with first row 0 and 25 rows visible, index 24, the
                                    ' lowest row on screen, is selected.
                                    Dim lastIndex As Integer = firstRowIndex + displayedRows - 1
                                    WriteDebug($"Scroll index check: index={lastIndex}, rows={Form1.DataGridViewSpots.Rows.Count}", Loglevel.DebugLevel)

                                    If lastIndex >= 0 AndAlso lastIndex < Form1.DataGridViewSpots.Rows.Count Then
                                        Form1.DataGridViewSpots.ClearSelection()
                                        Form1.DataGridViewSpots.Rows(lastIndex).Selected = True
                                        If Form1.DataGridViewSpots.Rows(lastIndex).Cells.Count > 0 Then
                                            Form1.DataGridViewSpots.CurrentCell = Form1.DataGridViewSpots.Rows(lastIndex).Cells(0)
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        Form1.DataGridViewSpots.ClearSelection()
                    Finally
                        Form1.scrollFromCode = False
                    End Try
                End Sub
            )
        End If
        swTotal.Stop()

        ' Only slow batches are logged, with the time split into row insertion, sorting and the
        ' scroll check. The scroll itself runs later on the UI thread and is not included.
        If swTotal.ElapsedMilliseconds > 150 Then
            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) AddEntriesToSpotTable took {swTotal.ElapsedMilliseconds} ms for {entries.Count} entries (addRows={swAddRows.ElapsedMilliseconds} ms, sort={swSort.ElapsedMilliseconds} ms, scrollPrep={swScrollPrep.ElapsedMilliseconds} ms)", Loglevel.Warn)
        End If

    End Sub

    ''' <summary>
    ''' Each tick moves the LED colour from green toward grey by elapsed time. A spot batch sets
    ''' green and starts the timer, and the fading flag only gates the work.
    ''' </summary>
    Private Sub fadeTimer_Tick(sender As Object, e As EventArgs) Handles fadeTimer.Tick
        If fading Then
            fadeElapsedMs += TimerInterval
            ' Example: at 200 ms, currentTime is 200 and alpha is 0.5, giving a colour halfway
            ' between green and grey.
            Dim currentTime As Integer = fadeElapsedMs Mod TotalDuration
            Dim alpha As Double

            If currentTime <= FadeDuration Then
                ' Phase 1: Transition from green to grey
                alpha = Math.Min(currentTime / FadeDuration, 1.0)
            Else
                ' Phase 2: Transition from grey to green
                alpha = Math.Min((TotalDuration - currentTime) / FadeDuration, 1.0)
            End If

            Dim firstColor As Color = greenColor
            Dim secondColor As Color = darkGreyColor
            Dim newColor As Color = interpolateColor(firstColor, secondColor, alpha)
            SetLEDTelnetColor(newColor)

            ' Once the elapsed time reaches 401 ms the timer stops and the LED is set to grey, so
            ' the fade always ends on grey whatever the last interpolated colour was.
            If fadeElapsedMs >= TotalDuration Then
                fadeElapsedMs = 0
                fadeTimer.Stop()
                SetLEDTelnetColor(secondColor) ' Ensure it ends on darkgrey
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs every five minutes once Start has set the interval. The sh/wwv 1 command keeps traffic
    ''' flowing, and the listener parses its answer as a solar-weather line.
    ''' </summary>
    Private Sub heartbeatTimer_Tick(sender As Object, e As EventArgs) Handles heartbeatTimer.Tick
        'send something to the telnet to avoid a disconnect
        heartbeatTick += 1
        ' The first tick after the instance is created sends nothing, so the first keep-alive goes
        ' out one interval later. A send error takes SendData's catch path, which starts no
        ' reconnect when connected is already False.
        If heartbeatTick > 1 Then
            SendData("sh/wwv 1", True)
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): sent heartbeat", Loglevel.DebugLevel)
        End If

    End Sub

    ' Function to set the LEDTelnetColor property on the main GUI thread
    Private Sub SetLEDTelnetColor(newColor As Color)
        ' Posts the colour change to the UI thread and repaints the LED panel, skipping it when
        ' the form or panel is already disposed.
        Form1.PostToUi(Sub()
                           If My.Forms.m_Form1 IsNot Nothing AndAlso Not Form1.IsDisposed Then
                               Form1.LEDTelnetColor = newColor
                               If Form1.PanelLEDTelnet IsNot Nothing AndAlso Not Form1.PanelLEDTelnet.IsDisposed Then
                                   Form1.PanelLEDTelnet.Invalidate()
                               End If
                           End If
                       End Sub)
    End Sub

    ' Helper function to interpolate between two colors
    Public Function interpolateColor(firstColor As Color, secondColor As Color, alpha As Double) As Color
        ' Ensure alpha is between 0 and 1
        alpha = Math.Max(0, Math.Min(1, alpha))

        ' Interpolate the RGB components
        Dim r As Double = (1 - alpha) * Convert.ToInt32(firstColor.R) + alpha * Convert.ToInt32(secondColor.R)
        ' Each channel is a linear blend: at alpha 0.5 between Lime (0,255,0) and DimGray
        ' (105,105,105), the result is about (52,180,52). Alpha was clamped to 0 to 1 first, so
        ' the byte conversion cannot overflow.
        Dim b As Double = (1 - alpha) * Convert.ToInt32(firstColor.B) + alpha * Convert.ToInt32(secondColor.B)
        Dim g As Double = (1 - alpha) * Convert.ToInt32(firstColor.G) + alpha * Convert.ToInt32(secondColor.G)

        ' Construct the new color with the interpolated RGB components
        Return Color.FromArgb(255, Convert.ToByte(r), Convert.ToByte(g), Convert.ToByte(b))
    End Function


    ''' <summary>
    ''' Async Sub, so callers cannot await it. It resets the session flags, tries to log in, and on
    ''' success starts the listener, heartbeat and first commands. On failure it only updates the
    ''' status, because TelnetConnectAsync has already started the retry probe unless a duplicate
    ''' login was seen.
    ''' </summary>
    Public Async Sub Start(Optional clearManualStop As Boolean = True)
        SpotCount = 0

        ' 5 × 60000 ms = 300000 ms, one heartbeat every five minutes.
        heartbeatTimer.Interval = 5 * 60000 ' 5 minutes

        ' Start(True) is a user start and lifts a manual stop. Start(False) comes from
        ' StartReconnectLoop and does nothing while the user has stopped the cluster.
        If clearManualStop Then
            TelnetManuallyStopped = False
        ElseIf TelnetManuallyStopped Then
            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): Start() skipped because cluster is manually stopped", Loglevel.Info)
            Exit Sub
        End If

        ' Every stop and failure flag is cleared here, so this is the only place where a
        ' duplicate-login block is lifted.
        connected = False
        disconnectrequested = False
        connectionexception = False
        dupeLoginDetected = False
        SilentStop = False

        TelnetStatus = 0
        TelnetStatusTxt = "connecting"
        Form1.OnClusterStatusChanged(Me)

        ' The 3 s deadline is checked only between calls to TelnetConnectAsync, so it does not
        ' interrupt an attempt already in progress.
        Dim cts = New CancellationTokenSource()
        cts.CancelAfter(3000)

        Await InitializeTelnetAsync(cts.Token)
        If connected = True Then
            TelnetStatusTxt = "connected"
            TelnetStatus = 1
            Form1.OnClusterStatusChanged(Me)
            ' startListener returns almost at once, so the heartbeat and commands follow
            ' immediately while the listener polls in the background.
            startListener()
            heartbeatTimer.Start()

            ' SendSHDX and the one-shot flag share the cooldown, so a reconnect within 15 s of the
            ' last sh/dx/100 does not request it twice. The one-shot flag is cleared even when the
            ' cooldown skips the send.
            If (SendSHDX Or Send100OnNextConnect) Then
                Send100OnNextConnect = False
                If CanSendShDx100() Then
                    SendData("sh/dx/100", True)
                    MarkShDx100Sent()
                Else
                    WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): skipping duplicate SH/DX/100 on cluster start (cooldown active)", Loglevel.DebugLevel)
                End If
            End If

            ' Asks for the latest solar-weather line at once instead of waiting for the first
            ' heartbeat.
            SendData("sh/wwv 1", True)
        Else
            If dupeLoginDetected Then
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): Start() ended with dupe login. Auto-retry suppressed.", Loglevel.Info)
            Else
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): Error on login/connect. Firing up StartCheckingConnectToTelnet", Loglevel.Warn)
            End If
            ' Keep status as not connected only
            If TelnetStatus <> 2 AndAlso Not dupeLoginDetected Then
                ' Status 2 means a login step already reported a hard error, which is kept.
                ' Otherwise the retry state (status 0) is shown while the probe runs.
                TelnetStatusTxt = "(re)try connect"
                TelnetStatus = 0 ' gelb blinkt
                Form1.OnClusterStatusChanged(Me)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Repeats TelnetConnectAsync until it connects, fails hard, sees a duplicate login or hits the
    ''' caller's deadline; each call gets its own 6 s token. The final log line reports which
    ''' condition ended the loop.
    ''' </summary>
    Private Async Function InitializeTelnetAsync(ct As CancellationToken) As Task

        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): InitializeTelnetAsync")
        Dim telnetcts As CancellationTokenSource
        ' Because every failed attempt sets connectionexception, this loop normally calls
        ' TelnetConnectAsync only once.
        Do Until ct.IsCancellationRequested = True Or connected = True Or connectionexception = True Or dupeLoginDetected = True
            telnetcts = New CancellationTokenSource()
            telnetcts.CancelAfter(6000)
            Await TelnetConnectAsync(telnetcts.Token)
        Loop

        If connected Then
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): InitializeTelnetAsync: connected successfully", Loglevel.DebugLevel)
        ElseIf dupeLoginDetected Then
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): InitializeTelnetAsync: stopped due to dupe login", Loglevel.Info)
        ElseIf connectionexception Then
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): InitializeTelnetAsync: aborted due to connection exception", Loglevel.Warn)
        ElseIf ct.IsCancellationRequested Then
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): InitializeTelnetAsync: cts canceled after 3000ms", Loglevel.Warn)
        Else
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): InitializeTelnetAsync: exited without connection", Loglevel.Warn)
        End If


    End Function

    ''' <summary>
    ''' asynchronous connect to telnet cluster node and do login with setup callsign
    ''' </summary>
    Private Async Function TelnetConnectAsync(ct As CancellationToken) As Task
        ' Makes one TCP connect and login attempt per call. It opens a new client and answers the
        ' node's prompts. Then it either marks the session connected and starts
        ' MonitorConnectionAsync, or exits on a duplicate login, or throws into its own catch,
        ' which closes the socket, sets connectionexception and starts the availability probe.
        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync-Task", Loglevel.DebugLevel)

        ' The literal <nologin> means the node needs no login: the prompt dialogue is skipped, and
        ' the TCP connect alone counts as connected.
        If Me.TelnetUser = "<nologin>" Then
            NoWelcome = True
        Else
            NoWelcome = False
        End If

        WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): TelnetConnectAsync() NoWelcome={NoWelcome} TelnetUser={TelnetUser}", Loglevel.DebugLevel)

        ' Every path through the body ends in connected, in Exit Do on a duplicate login, or in a
        ' caught exception that sets connectionexception, so the loop runs once per call.
        Do Until ct.IsCancellationRequested() = True Or connected = True Or connectionexception = True Or disconnectrequested = True Or dupeLoginDetected = True
            Dim telnetcts As CancellationTokenSource
            telnetcts = New CancellationTokenSource()
            ' This 6 s token bounds the prompt waits of this attempt; the TCP connect itself is
            ' not tied to any token.
            telnetcts.CancelAfter(6000)

            Try
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() Begin async connect")
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() host=" & TelnetHost)
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() port=" & TelnetPort)
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() telnet user=" & TelnetUser)
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() Connecting to " & TelnetHost & ":" & TelnetPort & " ...")

                ' A fresh TcpClient is created for each attempt. The failure paths close it, and
                ' StopTelnet closes the current one.
                TelnetClient = New TcpClient
                ' The 4 s timeouts apply to synchronous reads and writes on the socket, such as
                ' SendData's Write and the listener's Read.
                TelnetClient.ReceiveTimeout = 4000
                TelnetClient.SendTimeout = 4000

                ' TCP keep-alive lets the operating system detect a dead peer on an idle link,
                ' alongside the application heartbeat.
                TelnetClient.Client.SetSocketOption(
                    SocketOptionLevel.Socket,
                    SocketOptionName.KeepAlive,
                    True)   ' True = enabled

                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() TCPClient created")

                Await TelnetClient.ConnectAsync(TelnetHost, TelnetPort)

                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() TCPClient connected", Loglevel.DebugLevel)
                ' ThisStream is shared with SendData, the listener and the monitor, and it is
                ' replaced on every attempt.
                ThisStream = TelnetClient.GetStream

                If Not (NoWelcome) Then

                    ' Waits for any of the usual login prompts, matched case-insensitively in the
                    ' text received so far.
                    Dim response = Await WaitForMultipleStringsAsync(telnetcts.Token, {"login:", "call:", "callsign:"})

                    ' If no prompt arrived, the callsign is not sent, and the code still goes on
                    ' to wait for the welcome text.
                    If response = "login:" Or response = "call:" Or response = "callsign:" Then
                        Me.SendData(Me.TelnetUser, True)
                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() login-string received, callsign " & Me.TelnetUser & " sent")
                    End If

                    ' Example: with TelnetUser n0call, the skimmer greeting looked for is "N0CALL
                    ' de SKIMMER".
                    Dim reply = Await WaitForMultipleStringsAsync(telnetcts.Token, {"Hello", "you are already connected", "password", UCase(Me.TelnetUser) & " de SKIMMER"})

                    ' The earliest-listed string that is present wins, so if one read contains
                    ' both Hello and password, Hello is chosen.
                    Select Case reply
                        Case "password"
                            ' The password is sent masked in the log, and a second wait decides
                            ' between welcome and duplicate login.
                            Me.SendData(Me.TelnetPassword, False)

                            Dim response2 = Await WaitForMultipleStringsAsync(telnetcts.Token, {"Hello", "you are already connected"})
                            ' connected stays False and the throw below starts a reconnect check.
                            Select Case response2
                                Case "Hello"
                                    WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): We have welcome msg! We are successfully connected!", Loglevel.DebugLevel)
                                    connected = True
                                    TelnetStatusTxt = "connected"
                                    TelnetStatus = 1
                                    PersistLastConnectionStateIfChanged("success")
                                    Form1.OnClusterStatusChanged(Me)
                                Case "you are already connected"
                                    WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() You are already connected!", Loglevel.Warn)
                                    TelnetStatusTxt = "dupe login"
                                    TelnetStatus = 2
                                    dupeLoginDetected = True
                                    PersistLastConnectionStateIfChanged(TelnetStatusTxt)
                                    connected = False
                                    Form1.OnClusterStatusChanged(Me)
                                Case Else
                                    ' A refused password counts as a failed login, as below.
                                    TelnetStatusTxt = "error login"
                                    TelnetStatus = 2
                                    Form1.OnClusterStatusChanged(Me)
                            End Select

                        ' A plain welcome or the skimmer greeting counts as logged in without a
                        ' password.
                        Case "Hello", UCase(Me.TelnetUser) & " de SKIMMER"
                            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): We have welcome msg! We are successfully connected!", Loglevel.DebugLevel)
                            connected = True
                            TelnetStatusTxt = "connected"
                            TelnetStatus = 1
                            PersistLastConnectionStateIfChanged("success")
                            Form1.OnClusterStatusChanged(Me)
                        ' A duplicate login is final: the flag stops every automatic retry, and
                        ' the attempt exits below without throwing.
                        Case "you are already connected"
                            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() You are already connected!", Loglevel.Warn)
                            TelnetStatusTxt = "dupe login"
                            TelnetStatus = 2
                            dupeLoginDetected = True
                            PersistLastConnectionStateIfChanged(TelnetStatusTxt)
                            connected = False
                            Form1.OnClusterStatusChanged(Me)
                        ' An empty reply from a timed-out wait, or any unexpected text, lands
                        ' here. The status is persisted, and the throw below then sends the
                        ' attempt through the catch.
                        Case Else

                            TelnetStatusTxt = "error login"
                            TelnetStatus = 2

                            PersistLastConnectionStateIfChanged(TelnetStatusTxt)

                            connected = False
                            Form1.OnClusterStatusChanged(Me)
                    End Select

                Else
                    ' No prompt is awaited in this mode, so success depends only on the TCP
                    ' connect.
                    connected = True
                    TelnetStatus = 1
                    TelnetStatusTxt = "connected"
                    PersistLastConnectionStateIfChanged("success")

                End If

                ' On success it clears a manual stop, starts the heartbeat if it is idle, and
                ' launches MonitorConnectionAsync without awaiting it, so this method can return.
                If connected = True Then

                    'we are connected ! finally !
                    TelnetManuallyStopped = False

                    If heartbeatTimer.Enabled = False Then
                        heartbeatTimer.Start()
                    End If

                    WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() starting MonitorConnectionAsync")
                    ' Not awaited; the monitor runs until the link drops, connected turns False or
                    ' the app shuts down.
                    MonitorConnectionAsync()
                Else
                    ' The socket is closed and the loop is left without an exception, so no probe
                    ' is started for a duplicate login.
                    If dupeLoginDetected Then
                        Try
                            TelnetClient?.Close()
                        Catch
                        End Try
                        Exit Do
                    End If
                    ' Any other failed login is turned into an exception so that it shares the
                    ' cleanup and retry path of connect errors.
                    Throw New InvalidOperationException("Exception on telnet-login")
                End If
            Catch ex2 As OperationCanceledException
                ' A cancelled prompt wait arrives here; it is handled as a failed attempt, and the
                ' probe is started.
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() login timed out", Loglevel.Warn)
                connectionexception = True
                connected = False
                Try
                    TelnetClient?.Close()
                Catch
                End Try
                If Not dupeLoginDetected Then
                    StartCheckingConnectToTelnet("TelnetConnectAsync - Timeout")
                End If
            Catch ex As Exception
                ' Connect refusals, unknown hosts, I/O errors and the login exception above all
                ' arrive here.
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() error on connect. ex=" & ex.Message, Loglevel.Warn)
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() error on connect. ex=" & ex.StackTrace, Loglevel.Warn)
                connectionexception = True
                connected = False
                Try
                    TelnetClient?.Close()
                Catch
                End Try
                ' The heartbeat stops so that it does not write to a closed stream while the probe
                ' waits.
                If heartbeatTimer.Enabled = True Then
                    heartbeatTimer.Stop()
                End If
                ' A status 2 set by a login step, such as "error login", is persisted; a plain
                ' connect failure leaves the earlier stored state untouched.
                If TelnetStatus = 2 AndAlso Not String.IsNullOrWhiteSpace(TelnetStatusTxt) Then
                    PersistLastConnectionStateIfChanged(TelnetStatusTxt)
                End If
                If Not dupeLoginDetected Then
                    WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): TelnetConnectAsync() error on connect. Firing up StartCheckingConnectToTelnet", Loglevel.Warn)
                    StartCheckingConnectToTelnet("TelnetConnectAsync - Exception")
                End If
            End Try
        Loop
    End Function


    ''' <summary>
    ''' Probes the node with a bare TCP connect, waiting longer between tries as failures pile up.
    ''' Only when the port answers does it run a full login through TelnetConnectAsync.
    ''' </summary>
    Private Async Function CheckConnectionAvailabilityAsync(ct As CancellationToken) As Task
        Dim retryCount As Integer = 0
        Dim delay As Long

        ' Besides the state flags, the loop also ends when StartReconnectLoop is running, so that
        ' the two retry mechanisms do not both log in.
        Do Until ct.IsCancellationRequested() = True Or disconnectrequested = True Or connected = True Or reconnecting = True Or dupeLoginDetected = True
            Try
                retryCount += 1

                ' Back-off: tries 1 to 3 wait 5 s, tries 4 to 9 wait 10 s, and try 10 onward waits
                ' 30 s. Example: the fifth failure shows "offline (retry in 10s)".
                If retryCount < 4 Then
                    delay = 5000
                ElseIf retryCount < 10 Then
                    delay = 10000
                Else
                    delay = 30000
                End If

                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): Checking connection availability", Loglevel.DebugLevel)

                ' The probe connection is opened and closed at once; it only proves that the port
                ' accepts connections.
                Using client As New TcpClient()
                    Await client.ConnectAsync(Me.TelnetHost, Me.TelnetPort)
                    client.Close()
                End Using

                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): Connection established. Try to connect", Loglevel.DebugLevel)
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): Connection established - try to login now", Loglevel.DebugLevel)
                ' Cleared so that TelnetConnectAsync enters its loop; a failure there sets it
                ' again.
                connectionexception = False
                ' If this login fails, TelnetConnectAsync starts a new probe loop itself, and this
                ' one still leaves through Exit Do below.
                Await TelnetConnectAsync(ct)

                ' The listener may have ended with the old connection, so it is restarted only
                ' when it is not already running.
                If connected = True And listenerrunning = False Then
                    startListener()
                    If heartbeatTimer.Enabled = False Then
                        heartbeatTimer.Start()
                    End If
                End If
                ' Any return from the login ends this loop, success or not, and skips the delay.
                Exit Do

            Catch ex As Exception
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): Connection not available. Retrying every " & delay & " ms. Retrycount=" & retryCount, Loglevel.Warn)
                ' delay is in ms, so 5000 / 1000 shows as 5 in the status text.
                TelnetStatusTxt = "offline (retry in " & (delay / 1000) & "s)"
                TelnetStatus = 2
                PersistLastConnectionStateIfChanged("offline")
                Form1.OnClusterStatusChanged(Me)
            End Try

            ' Only failed probes reach this delay.
            Await Task.Delay(delay)

        Loop

    End Function

    ''' <summary>
    ''' Watches the socket every half second for a peer close and, when one happens, stops the
    ''' session and hands over to StartReconnectLoop. Errors take the same route unless a stop was
    ''' requested or the app is shutting down.
    ''' </summary>
    Private Async Function MonitorConnectionAsync() As Task
        Try
            Do
                Await Task.Delay(500)

                ' Poll blocks for up to 1,000,000 µs (1 s), so it runs on the thread pool. A
                ' socket that is readable with nothing available is how a closed peer shows up.
                Dim peerClosed As Boolean = Await Task.Run(
                    Function()
                        Return TelnetClient.Client.Poll(1000000, SelectMode.SelectRead) AndAlso TelnetClient.Available = 0
                    End Function)

                If peerClosed Then
                    ' Stream scheint tot – sofort reagieren
                    Dim buf(1) As Byte
                    If Form1.isShuttingDown Then Exit Do
                    ' A one-byte read confirms the close: 0 bytes means the peer really closed;
                    ' any other result lets the loop continue.
                    Dim readResult = Await Task.Run(Function() ThisStream.Read(buf, 0, 1))

                    If readResult = 0 Then
                        ' Verbindung wirklich geschlossen
                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): MonitorConnectionAsync: Connection lost", Loglevel.Warn)
                        ' StopTelnet sets disconnectrequested, which also ends the listener loop;
                        ' StartReconnectLoop later calls Start, which clears it.
                        StopTelnet()

                        connected = False
                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): MonitorConnectionAsync(). Firing up StartReconnectLoop", Loglevel.DebugLevel)

                        ' With SilentStop set, the shown status stays as the stop left it.
                        If SilentStop = False Then
                            TelnetStatusTxt = "not connected"
                            TelnetStatus = 2
                            Form1.OnClusterStatusChanged(Me)
                        End If

                        If Form1.isShuttingDown Then Exit Do


                        ' StartReconnectLoop is an Async Sub guarded by reconnecting, so calling
                        ' it while one runs does nothing.
                        StartReconnectLoop()
                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): MonitorConnectionAsync(). StartReconnectLoop started", Loglevel.Info)
                        Exit Do
                    End If
                End If

            Loop While connected AndAlso Not Form1.isShuttingDown

        Catch ex As ObjectDisposedException
            ' A disposed socket, as left by StopTelnet, ends monitoring without a reconnect.
            If Form1.isShuttingDown Then
                WriteDebug("TelnetCluster: Shutdown in progress, socket already disposed.", Loglevel.Info)
            Else
                WriteDebug("TelnetCluster: ObjectDisposedException - " & ex.Message, Loglevel.Warn)
            End If

        Catch ex As Exception
            If Form1.isShuttingDown Then
                WriteDebug("TelnetCluster: Shutdown - ignoring exception: " & ex.Message, Loglevel.DebugLevel)
            Else
                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): MonitorConnectionAsync: Error occurred. Firing up StartReconnectLoop " & ex.Message, Loglevel.Warn)

                Try
                    TelnetClient.Close()
                Catch
                End Try

                connected = False
                If SilentStop = False Then
                    TelnetStatusTxt = "not connected"
                    TelnetStatus = 2
                    Form1.OnClusterStatusChanged(Me)
                End If

                ' A requested stop or a shutdown means the error was expected, so no reconnect
                ' follows.
                If Not disconnectrequested AndAlso Not Form1.isShuttingDown Then
                    StartReconnectLoop()
                    WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): MonitorConnectionAsync(). StartReconnectLoop started", Loglevel.Info)
                End If

            End If
        End Try
    End Function


    ''' <summary>
    ''' Every 30 s, while not connected, not manually stopped, with no duplicate login and no
    ''' shutdown, it stops the old session and calls Start(False). The reconnecting flag keeps a
    ''' second loop from starting and is cleared in the Finally block.
    ''' </summary>
    Private Async Sub StartReconnectLoop()
        If reconnecting Then
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): StartReconnectLoop() ignored because reconnect is already running", Loglevel.DebugLevel)
            Return
        End If

        reconnecting = True

        Try
            ' Start(False) is not awaited, so the result of a try is seen only when this condition
            ' is tested again after the next 30 s.
            Do Until connected OrElse
                   TelnetManuallyStopped OrElse
                   dupeLoginDetected OrElse
                   Form1.isShuttingDown
                TelnetStatusTxt = "offline (retry in " & (30) & "s)"
                TelnetStatus = 2
                PersistLastConnectionStateIfChanged("offline")
                Form1.OnClusterStatusChanged(Me) ' <<< GUI-Status aktualisieren
                Await Task.Delay(30000)

                ' The conditions are checked again after the wait, because a manual stop, a
                ' duplicate login or shutdown may have happened in the meantime.
                If Not connected AndAlso
               Not TelnetManuallyStopped AndAlso
               Not dupeLoginDetected AndAlso
               Not Form1.isShuttingDown Then

                    WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): Trying to re-establish a connection...", Loglevel.DebugLevel)
                    TelnetStatusTxt = "re(connecting)"
                    TelnetStatus = 0
                    Form1.OnClusterStatusChanged(Me)

                    ' StopTelnet closes any half-open socket first; Start then clears the
                    ' disconnect flag that StopTelnet set.
                    StopTelnet()
                    Start(False)
                End If

            Loop

        Finally
            ' Cleared however the loop ends, including on an exception, so a later drop can start
            ' a new loop.
            reconnecting = False
        End Try
    End Sub

    ' helper: wait for expected string from socket
    Private Async Function WaitForMultipleStringsAsync(ct As CancellationToken, expectedStrings As String()) As Task(Of String)
        ' Reads into a growing buffer until any expected string appears anywhere in the text so
        ' far, case-insensitively, and returns that array entry itself. If the token is cancelled
        ' between reads, it returns an empty string.
        Dim buffer(1023) As Byte
        Dim sb As New StringBuilder()
        While Not ct.IsCancellationRequested
            ' A 0-byte read adds nothing, and the loop reads again.
            Dim bytesRead As Integer = Await ThisStream.ReadAsync(buffer, 0, buffer.Length, ct)
            If bytesRead > 0 Then
                ' Text is accumulated, so a prompt split across two reads still matches.
                sb.Append(Encoding.ASCII.GetString(buffer, 0, bytesRead))
                For Each expectedString In expectedStrings
                    If sb.ToString().IndexOf(expectedString, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return expectedString
                    End If
                Next
            End If
        End While
        Return String.Empty
    End Function


    ''' <summary>
    ''' here we listen for incoming lines from the telnet cluster server
    ''' and convert them to our spot format. The lines look like
    ''' DX de &lt;spotter&gt;:     &lt;freq&gt;  &lt;dx call&gt;        &lt;comment&gt;          &lt;time&gt;Z
    ''' we also do some dupe tests to avoid not needed spot impact on GUI and cpu usage
    ''' </summary>
    Private Async Function tcpListenerPassive() As Task
        ' Polls the socket every 100 ms, reads what is available, splits it into lines, and turns
        ' each line into a solar-weather update, a spot row or nothing. The spots from one read
        ' are handed to the form as one batch.
        If listenerrunning Then
            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): start listener. Listener already running! Exit listener", LogLevel.Warn)
            Exit Function
        End If

        listenerrunning = True
        ' A fragment from an earlier connection must not be glued onto the first line of this one.
        pendingLineFragment = ""

        Try
            Dim returndata As String

            ' Sets the spot grid font on the UI thread each time a listener starts.
            Form1.PostToUi(
                Sub()
                    If Form1.DataGridViewSpots IsNot Nothing AndAlso Not Form1.DataGridViewSpots.IsDisposed Then
                        Form1.DataGridViewSpots.DefaultCellStyle.Font = New Font("Tahoma", 11)
                    End If
                End Sub)

            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): tcpListenerPassiv Init", LogLevel.Info)

            ' Runs until a stop is requested or ThisStream is Nothing; a False connected flag also
            ' ends it at the next 100 ms check.
            While Not disconnectrequested AndAlso ThisStream IsNot Nothing
                Await Task.Delay(100)
                If connected = False Then
                    listenerrunning = False
                    Exit Function
                End If

                Dim inBuffer As New ArraySegment(Of Byte)(New Byte(1023) {})
                Dim availableBytes As Double
                Dim readBuffer() As Byte

                Do
                    returndata = ""

                    Try
                        ' Available reports how many bytes can be read without blocking; a
                        ' disposed or failing socket ends the listener.
                        availableBytes = TelnetClient.Available
                    Catch ex As ObjectDisposedException
                        WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): socket disposed -> Exit", LogLevel.Info)
                        Exit While
                    Catch ex As Exception
                        WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): Available() failed: {ex.Message}", LogLevel.Info)
                        Exit While
                    End Try

                    ' Sized from the Available count, so the read below never asks for more than
                    ' the buffer holds.
                    ReDim readBuffer(CInt(availableBytes))

                    If availableBytes > 0 Then
                        Dim spotgriditems As New List(Of Object())

                        ' A short pause before reading. Bytes arriving during it stay in the
                        ' socket and are read on the next pass of the Do loop.
                        Await Task.Delay(100)

                        Try
                            Me.ThisStream.Read(readBuffer, 0, CInt(availableBytes))
                        Catch ex As ObjectDisposedException
                            WriteDebug("TelnetCluster: tcpListenerPassive – stream disposed during shutdown. OK.", LogLevel.Info)
                            Exit While
                        Catch ex As IOException
                            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): IO error: {ex.Message}", LogLevel.Info)
                            Exit While
                        Catch ex As SocketException
                            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): Socket error: {ex.Message}", LogLevel.Info)
                            Exit While
                        End Try

                        Await Task.Delay(50)

                        ' Only the byte count taken from Available is decoded, as ASCII.
                        returndata = System.Text.Encoding.ASCII.GetString(readBuffer, 0, CInt(availableBytes))

                        ' BEL characters are only logged here; they are stripped later, before
                        ' lines are forwarded to the local telnet server.
                        If returndata.Contains(Chr(7)) Then
                            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): BEL detected!", Loglevel.Warn)
                        End If

                        ' Data that arrives after a stop is dropped, and the listener ends.
                        If disconnectrequested OrElse Not connected Then
                            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): ignoring incoming data after disconnect", Loglevel.Info)
                            Exit While
                        End If

                        ' This node reply is removed from the text before it is logged and parsed.
                        returndata = returndata.Replace("Operation successful", "")
                        WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): tcpListenerPassiv returndata=" &
                                   New String(returndata.Where(Function(c) Not Char.IsControl(c)).ToArray()),
                                   Loglevel.DebugLevel)

                        ' A read that held only the removed reply becomes empty and is skipped.
                        If returndata = "" Then
                            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): tcpListenerPassiv returndata=''")
                            Continue Do
                        End If

                        ' This node text means another login took over the callsign. It is treated
                        ' as a duplicate login, which stops the session with no automatic retry.
                        If returndata.Contains("this instance is disconnected") Then
                            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): tcpListenerPassiv: Complete bogus output from telnet-srv. Reconnected as => this instance is disconnected", LogLevel.Warn)
                            TelnetStatusTxt = "dupe login"
                            TelnetStatus = 2
                            dupeLoginDetected = True
                            PersistLastConnectionStateIfChanged(TelnetStatusTxt)
                            connected = False ' not connected
                            Form1.OnClusterStatusChanged(Me)
                            disconnectrequested = True                '  end the tcp node
                            StopTelnet()
                            Exit While
                        End If

                        'loop through every returned line and check if it's a new spot
                        Dim lines = (pendingLineFragment & returndata).Split(vbCr)
                        ' A read that does not end with a line break holds the start of a line
                        ' whose rest comes with the next read, so it is kept back until then.
                        pendingLineFragment = ""
                        ' Example: a read ending "...1234Z CR LF DX de N0CALL: 70" splits on CR
                        ' into two parts. The second part has no terminator, so it is kept and put
                        ' in front of the next read; its leading LF is trimmed when the line is
                        ' parsed.
                        If Not returndata.EndsWith(vbCr) AndAlso Not returndata.EndsWith(vbLf) Then
                            pendingLineFragment = lines(lines.Length - 1)
                            Array.Resize(lines, lines.Length - 1)
                        End If
                        ' The raw text goes to the raw log queue on the UI thread, labelled with
                        ' this instance's number, and the view scrolls to the end unless the user
                        ' is scrolling.
                        If Form1.gbRawHidden = False Then
                            If Form1.InvokeRequired Then
                                Form1.BeginInvoke(
                                    Sub()
                                        Form1.clusterLogQueue.Enqueue("id" & CStr(Me.TelnetNumber) & ": " & returndata)
                                        If Not Form1.userScrollingRTB Then
                                            Form1.scrollFromTelnetCluster = True
                                            Form1.rtCluster.SelectionStart = Form1.rtCluster.TextLength
                                            Form1.rtCluster.ScrollToCaret()
                                        End If
                                    End Sub
                                )
                            Else
                                ' Nicht nötig, direkt auf dem UI-Thread ausführen
                                Form1.clusterLogQueue.Enqueue("id" & CStr(Me.TelnetNumber) & ": " & returndata)
                                If Not Form1.userScrollingRTB Then
                                    Form1.scrollFromTelnetCluster = True
                                    Form1.rtCluster.SelectionStart = Form1.rtCluster.TextLength
                                    Form1.rtCluster.ScrollToCaret()
                                End If
                            End If
                        End If
                        ' After a custom command, replies are echoed into the send window as well.
                        If sendtelnet.sentCustomCmd Then
                            sendtelnet.rtTelnetSendCmd.AppendText(returndata)
                            If Not sendtelnet.userScrollingRTBCustom Then
                                sendtelnet.rtTelnetSendCmd.SelectionStart = sendtelnet.rtTelnetSendCmd.TextLength
                                sendtelnet.rtTelnetSendCmd.ScrollToCaret()
                            End If
                        End If

                        Dim dxmsg As String
                        Dim dxde2 As String
                        Dim dxde3 As String

                        ' Regular DX spot line. Example: "DX de N0CALL-2:  14025.0  X1ABC  CW 20
                        ' dB  1234Z" gives spotter N0CALL-2, frequency 14025.0, DX X1ABC, comment
                        ' "CW 20 dB" and time 1234Z; a trailing token after the time is allowed.
                        dxde2 = "^DX de (\S+):\s+(\d+\.\d+)\s+(\S+)\s*(.*?)\s*(\d{4}Z)\s*(\S+)?\s*$"
                        ' Listing format: frequency, DX call, a date written as a one- or
                        ' two-digit day, a three-letter month and a four-digit year, the time, a
                        ' comment, and the spotter in angle brackets at the end.
                        dxde3 = "^\s*(\d+\.\d+)\s+(\S+)\s+(\d{1,2}-[A-Za-z]{3}-\d{4})\s+(\d{4}Z)\s*(.*?)\s*(<\S+>)?$"

                        ' Solar-weather line: date, hour, SFI, A, K, forecast text and the
                        ' reporter in angle brackets, in the order they are stored in MySunWeather
                        ' below.
                        Dim SunWeatherLine As String = "^\s*(\d{1,2}-[A-Za-z]{3}-\d{4})\s+(\d{1,2})\s+(\d+)\s+(\d+)\s+(\d+)\s+(.*?)\s+<(\S+)>$"

                        ' These variables live across all lines of one read. spotok is reset for
                        ' each line, and earlier values are used only after the current line
                        ' matched and overwrote them.
                        Dim spotok As Boolean = False
                        Dim spotter As String = ""
                        Dim dxcall As String = ""
                        Dim dxcomment As String = ""
                        Dim dxtime As String = ""
                        Dim spottime As DateTime = Nothing
                        Dim freq As Double = 0
                        Dim band As String = ""
                        Dim mode As String = ""
                        Dim modeGroup As String = ""
                        Dim spotterContinent As String = ""
                        Dim spotterCountry As String = ""
                        Dim dxContinent As String = ""
                        Dim dxCountry As String = ""
                        Dim dxlat As Double = 0
                        Dim dxlon As Double = 0
                        Dim spotterlat As Double = 0
                        Dim spotterlon As Double = 0

                        For Each line As String In lines

                            dxmsg = line

                            Try

                                ' Trimming and removing CR and LF also cleans off the leading LF
                                ' left by splitting on CR.
                                dxmsg = dxmsg.Trim().Replace(vbCr, "").Replace(vbLf, "")

                                If dxmsg = "" Then Continue For 'exit for until next in loop

                                ' In raw mode, every non-empty line is forwarded to the local
                                ' telnet server before parsing; otherwise only spots that reach
                                ' the grid are forwarded, further down.
                                If Not (Form1.TelnetSrv Is Nothing) And Form1.TelnetOutputRaw Then
                                    ' Entferne BEL-Zeichen nur für den Socket-Transport
                                    Dim cleanedDxmsg As String = dxmsg.Replace(Chr(7), "")
                                    Form1.TelnetSrv.SendMessageToClient(cleanedDxmsg)
                                End If

                                ' Solar-weather lines are handled first and never reach spot
                                ' parsing.
                                Dim sunWeatherMatch As Match = Regex.Match(dxmsg, SunWeatherLine)
                                If sunWeatherMatch.Success Then
                                    ' The lock keeps readers from seeing a half-updated record;
                                    ' HasData is set last, inside the lock.
                                    SyncLock Form1.MySunWeatherLock

                                        Form1.MySunWeather.Date = sunWeatherMatch.Groups(1).Value
                                        ' The regex guarantees digits here, and a number too large
                                        ' for Integer throws into the per-line catch.
                                        Form1.MySunWeather.Hour = Integer.Parse(sunWeatherMatch.Groups(2).Value)
                                        Form1.MySunWeather.SFI = Integer.Parse(sunWeatherMatch.Groups(3).Value)
                                        Form1.MySunWeather.A = Integer.Parse(sunWeatherMatch.Groups(4).Value)
                                        Form1.MySunWeather.K = Integer.Parse(sunWeatherMatch.Groups(5).Value)
                                        Form1.MySunWeather.Forecast = sunWeatherMatch.Groups(6).Value
                                        Form1.MySunWeather.HasData = True

                                    End SyncLock
                                    WriteDebug($"TelnetCluster: Updated SunWeather: Date={Form1.MySunWeather.Date}, Hour={Form1.MySunWeather.Hour}, SFI={Form1.MySunWeather.SFI}, A={Form1.MySunWeather.A}, K={Form1.MySunWeather.K}, Forecast={Form1.MySunWeather.Forecast}", Loglevel.DebugLevel)
                                    Continue For 'exit for until next in loop
                                End If

                                spotok = False

                                'match dxde2 and dxde3
                                Dim match1 As Match = Regex.Match(dxmsg, dxde2)
                                Dim match2 As Match = Regex.Match(dxmsg, dxde3)
                                If match1.Success Then
                                    spotter = match1.Groups(1).Value
                                    Dim freqMatch As String = match1.Groups(2).Value
                                    dxcall = match1.Groups(3).Value
                                    dxcomment = If(match1.Groups(4).Success, match1.Groups(4).Value.Trim(), "")
                                    dxtime = match1.Groups(5).Value

                                    ' Invariant culture keeps the dot as the decimal separator on
                                    ' systems that use a comma; a frequency that fails to parse
                                    ' skips the line.
                                    If Not Double.TryParse(freqMatch, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, freq) Then
                                        Continue For
                                    End If
                                    ' The band comes from getBand on the frequency, and the mode
                                    ' from FrequencyManager given the frequency and the comment.
                                    band = CStr(getBand(freq))
                                    mode = FreqMan.GetModeForFrequency(freq, dxcomment)
                                    If String.IsNullOrEmpty(mode) Then
                                        mode = ""
                                    End If
                                    spotok = True
                                ElseIf match2.Success Then
                                    Dim freqMatch As String = match2.Groups(1).Value
                                    dxcall = match2.Groups(2).Value
                                    Dim spotdate As String = match2.Groups(3).Value 'not needed here
                                    dxtime = match2.Groups(4).Value
                                    dxcomment = If(match2.Groups(5).Success, match2.Groups(5).Value.Trim(), "")
                                    ' The spotter keeps its angle brackets here; they are stripped
                                    ' before the lookup below.
                                    spotter = match2.Groups(6).Value

                                    If Not Double.TryParse(freqMatch, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, freq) Then
                                        Continue For
                                    End If
                                    band = CStr(getBand(freq))
                                    mode = FreqMan.GetModeForFrequency(freq, dxcomment)
                                    If String.IsNullOrEmpty(mode) Then
                                        mode = ""
                                    End If
                                    spotok = True
                                Else
                                    ' Handle the case where the pattern doesn't match
                                    WriteDebug("NO SPOT PATTERN MATCH: " & dxmsg, Loglevel.State)
                                End If

                                ' Computed for every line, even unmatched ones, but only used when
                                ' spotok is True.
                                modeGroup = FrequencyManager.GetModeGroup(mode)

                                If spotok = True Then

                                    ' Filter here - if freq > 450 MHz then don't accept.
                                    If freq > 450000 Then
                                        ' Frequencies are in kHz, so 450000 is 450 MHz; with this
                                        ' limit, freq * 1000 stays within Integer range for the
                                        ' colour lookups later.
                                        spotok = False
                                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): ignoring spot freq=" & freq, Loglevel.DebugLevel)
                                    End If

                                    If spotok = True Then

                                        '-----------------------------------------------------------------------------------------------------------------
                                        ' Spot saved here
                                        '-----------------------------------------------------------------------------------------------------------------
                                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): add dx=" & dxcall, Loglevel.Trace)

                                        ' Counted before the duplicate and age checks, so repeated
                                        ' spots are counted too.
                                        SpotCount = SpotCount + 1

                                        spotter = spotter.Replace("<", "").Replace(">", "")

                                        ' Example: "<N0CALL-2>" becomes "N0CALL", so the lookup
                                        ' sees the bare callsign.
                                        spotter = NormalizeSpotterCallsign(spotter)

                                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): GetDetailsByCallsignNew spotter=" & spotter, Loglevel.Trace)
                                        ' The tuple holds country, continent, latitude and
                                        ' longitude, as the assignments below read it.
                                        Dim details As (String, String, Double, Double) = GetDetailsByCallsignNew(spotter)

                                        spotterContinent = details.Item2
                                        spotterCountry = details.Item1
                                        spotterlat = details.Item3
                                        spotterlon = details.Item4

                                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): GetDetailsByCallsignNew dx=" & dxcall, Loglevel.Trace)
                                        Dim dxInfo As (String, String, Double, Double) = GetDetailsByCallsignNew(dxcall)

                                        dxContinent = dxInfo.Item2
                                        dxCountry = dxInfo.Item1
                                        dxlat = dxInfo.Item3
                                        dxlon = dxInfo.Item4

                                        Dim showNewSpot As Boolean = True

                                        Dim add2Grid As Boolean = True    'if give window should be updated

                                        WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): checking if exists in globalspotstore dx=" & dxcall & " time=" & dxtime, Loglevel.Trace)
                                        'will remove the spot from the globalspotstore if it's older 
                                        Try
                                            ' A time that cannot be converted skips the line
                                            ' without counting it as received.
                                            spottime = ConvertTimeToDateTime(dxtime)
                                        Catch ex As Exception
                                            Continue For
                                        End Try

                                        Dim skipExisting As Boolean = False

                                        ' For CW spots in skimmer mode, the skimmer frequency,
                                        ' time and ignore-spotter settings are passed; everything
                                        ' else passes False and zero for them. A False result from
                                        ' AddOrUpdateSpot marks the spot as already known.
                                        If (Form1.SkimmerMode) AndAlso mode = "CW" Then
                                            skipExisting = Not (GlobalSpotStore.AddOrUpdateSpot(dxcall, freq, dxtime, spotter, spottime, True, Form1.SkimmerFreq, Form1.SkimmerTime, Form1.SkimmerIgnoreSpotter))
                                        Else
                                            skipExisting = Not (GlobalSpotStore.AddOrUpdateSpot(dxcall, freq, dxtime, spotter, spottime, False, 0, 0, False))
                                        End If

                                        ' The propagation store receives every parsed spot,
                                        ' including duplicates and spots filtered out later.
                                        If Not Form1.PropagationDisabled AndAlso Form1.PropStore IsNot Nothing Then
                                            Form1.PropStore.AddSpot(
                                                dxcall,
                                                dxlat,
                                                dxlon,
                                                spotter,
                                                spotterlat,
                                                spotterlon,
                                                freq,
                                                band,
                                                mode,
                                                modeGroup,
                                                Nothing,
                                                "telnet cluster",
                                                spottime,
                                                dxmsg
                                            )
                                        End If

                                        ' Example: with MaxSpotAge 30 and UtcNow 12:45, the cutoff
                                        ' is 12:15, so a spot stamped 12:00 is skipped; MaxSpotAge
                                        ' 0 turns the age check off.
                                        If Not skipExisting AndAlso Form1.MaxSpotAge > 0 Then
                                            Dim cutoff = DateTime.UtcNow.AddMinutes(-Form1.MaxSpotAge)
                                            If spottime < cutoff Then
                                                WriteDebug($"Spot {dxcall} skipped (too old): time={spottime:u}, cutoff={cutoff:u}", Loglevel.Trace)
                                                skipExisting = True
                                            End If
                                        End If

                                        If skipExisting Then
                                            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): found in globalspotstore dx=" & dxcall, Loglevel.Trace)
                                        Else
                                            WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): not in globalspotstore (cache/no dupe) dx=" & dxcall, Loglevel.Trace)

                                            Dim isownspot As Boolean = False
                                            ' A case-insensitive compare of the DX call with the
                                            ' login callsign marks own spots.
                                            If LCase(dxcall) = LCase(Me.TelnetUser) Then
                                                isownspot = True
                                            End If

                                            ' A spot on an ignored band/mode, or on a disabled
                                            ' mode, band, spotter continent or DX continent, is
                                            ' neither shown nor sent anywhere, but it still counts
                                            ' as received below.
                                            If Form1.IsIgnoredSpot(band, mode) Or
                  (Form1.disabledModesArray IsNot Nothing AndAlso Form1.disabledModesArray.Contains(mode)) Or
                  (Form1.disabledBandsArray IsNot Nothing AndAlso Form1.disabledBandsArray.Contains(band)) Or
                  (Form1.DisabledSpotterContinentsArray IsNot Nothing AndAlso Form1.DisabledSpotterContinentsArray.Contains(spotterContinent)) Or
                  (Form1.DisabledDXContinentsArray IsNot Nothing AndAlso Form1.DisabledDXContinentsArray.Contains(dxContinent)) Then
                                                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): ignoreBandMode,ignoreModes,.... NO ADD dx=" & dxcall, Loglevel.Trace)
                                                add2Grid = False
                                                showNewSpot = False
                                            Else

                                                showNewSpot = True
                                                add2Grid = True

                                                Dim intArgb As Integer? = Nothing
                                                Dim foreground As Integer? = Nothing
                                                Dim foundInCallArr As Boolean = False
                                                Dim WarnMeIfOnAir As Boolean = False
                                                Dim callfilter As Boolean = False
                                                Dim HitCounterIdentifier As String = ""
                                                Dim foundInCallsign As Boolean = False

                                                ' A hit in the callsign/comment filters supplies
                                                ' colours, the UDP flag, the announce flag, the hide
                                                ' flag and a hit-counter identifier; the counter is
                                                ' raised even if the spot ends up hidden.
                                                Dim foundinfiltertup = Form1.GetColorForCallsign(dxcall, dxcomment, dxCountry)
                                                If foundinfiltertup IsNot Nothing Then
                                                    foundInCallsign = True
                                                    intArgb = foundinfiltertup.Value.Item1
                                                    foreground = foundinfiltertup.Value.Item2
                                                    foundInCallArr = foundinfiltertup.Value.Item3
                                                    WarnMeIfOnAir = foundinfiltertup.Value.Item4
                                                    callfilter = foundinfiltertup.Value.Item5
                                                    HitCounterIdentifier = foundinfiltertup.Value.Item6
                                                    WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): found hit filter. incrementing hit count", Loglevel.Trace)
                                                    If Form1.settingsForm IsNot Nothing Then
                                                        Form1.settingsForm.IncrementHitCountInSettings(HitCounterIdentifier)
                                                    End If
                                                End If

                                                ' noted known bug here. If we have an entry in callfilter with hide spot and ALSO with a specific
                                                ' color (all other callsign filters with hidespot activated does have weird black colors) . Then everything is okay only with callfilter 1 (the first in the list)
                                                ' all others after the first will never show.

                                                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): found hit in callsign/comment filter. hidespot=" & callfilter & " dx=" & dxcall, Loglevel.Trace)

                                                ' A hide filter wins over everything else. Otherwise
                                                ' SendOnlyFiltered admits only filter hits, and with
                                                ' it off every spot is admitted.
                                                If callfilter Then   'check all spots in the spotlist for once
                                                    add2Grid = False
                                                Else
                                                    If Form1.SendOnlyFiltered = True Then

                                                        If foundInCallsign Then
                                                            add2Grid = True
                                                        Else
                                                            add2Grid = False
                                                        End If
                                                    Else
                                                        'no filters active so send all spots
                                                        add2Grid = True
                                                    End If
                                                End If

                                                If add2Grid Then

                                                    ' With the current-band view on, spots on bands
                                                    ' other than VFO A's band are not added.
                                                    If Form1.ShowOnlyCurrentBand AndAlso CStr(getBand(Form1.FreqVFOA)) <> band Then
                                                        add2Grid = False
                                                    End If

                                                    ' With the mode-group view on, the spot's group must
                                                    ' equal the radio's current group, so a CW spot is
                                                    ' dropped while the radio is in DIGITAL.
                                                    If Form1.ShowOnlyCurrentModeGroup AndAlso RadioState.CurrentModeGroup <> modeGroup Then
                                                        add2Grid = False
                                                    End If


                                                End If

                                                WriteDebug("TelnetCluster (" & TelnetHost & ":" & TelnetPort & "): FINALLY after checking foundinfilter and sendonlyfiltered add2grid=" & add2Grid & " dx=" & dxcall, Loglevel.Trace)

                                                'do something like playing sounds. But only if the spot is added to the grid or the word colored specially
                                                If add2Grid = True Then

                                                    ' Special-call announcements only fire for spots
                                                    ' that are actually added.
                                                    If WarnMeIfOnAir = True Then

                                                        SpotSpeechAnnouncer.AnnounceSpecialCallsign(
                                                            dxcall,
                                                            freq,
                                                            mode)
                                                    End If
                                                End If

                                                Dim tmpcolor As Integer
                                                Dim newspotcolor As Integer
                                                Dim newspotforeground As Integer

                                                ' The background colour is the filter colour if
                                                ' there is one, otherwise the frequency colour;
                                                ' tmpcolor is the form passed to TCI.
                                                If intArgb.HasValue Then
                                                    newspotcolor = intArgb.Value
                                                    tmpcolor = GetARGBFromValue(CStr(newspotcolor))
                                                Else
                                                    'try percent color or simple freq color
                                                    newspotcolor = Form1.GetColorForFreq(CInt(freq * 1000))
                                                    ' freq * 1000 converts kHz to Hz. Example: 14025.0
                                                    ' kHz gives 14025000.
                                                    tmpcolor = GetARGBFromValue(CStr(newspotcolor))
                                                End If
                                                ' This foreground is only passed to TCI; the grid
                                                ' and the map use newspotforeground.
                                                If Not foreground.HasValue Then
                                                    foreground = Form1.GetTextColorForFreq(CInt(freq * 1000))
                                                End If
                                                ' The grid text colour is derived from the
                                                ' background for contrast, and the worked-status
                                                ' colours below replace both.
                                                newspotforeground = GetContrastColor(newspotcolor)

                                                Dim spotstatusflag As String = ""   '"new one" "new band" "new band/mode" "worked before"

                                                If add2Grid Then

                                                    WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) add2Grid - QSOLogCheck - QsoData.LoadFinished=" & Globals.QsoData.LoadFinished, Loglevel.DebugLevel)
                                                    ' Worked status is only computed once the QSO log is
                                                    ' loaded; until then the flag stays empty and no
                                                    ' alarm or announcement fires.
                                                    If Globals.QsoData.LoadFinished Then
                                                        Dim isWorked As Boolean = False
                                                        Dim isNewOne As Boolean = False
                                                        Dim isNewBand As Boolean = False
                                                        Dim isNewModeOnBand As Boolean = False

                                                        '-------------------------------------------------------
                                                        ' WORKED / NEW ONE / NEW BAND / NEW MODE ON BAND
                                                        '-------------------------------------------------------
                                                        WriteDebug(
                                                            $"TelnetCluster({TelnetHost}:{TelnetPort}) QSO-Log-Check: " &
                                                            $"DX={dxcall}, BAND={band}, MODE={mode}, COUNTRY={dxCountry}",
                                                            Loglevel.DebugLevel)

                                                        ' 1) Worked check (DXCC must be checked separately because the worked/not worked
                                                        'status can change mid day. E.g. 2 kids on same time on radio. only one has a license and the other
                                                        'user (separately licensed) also wanna work with the same callsign. then the deal would not be worked so far
                                                        'even it's in the log.
                                                        'So the user first must wait some days until the log request was uploaded to LOTW.
                                                        If Form1.QueryIsWorkedDXCC = True Then
                                                            ' Worked-by-DXCC compares the country, otherwise the
                                                            ' callsign is compared; both use normalized band and
                                                            ' mode.
                                                            isWorked = GetIsWorkedDxcc(dxCountry, band, mode)
                                                        Else
                                                            isWorked = GetIsWorked(dxcall, band, mode)
                                                        End If

                                                        ' The checks form a ladder where the first hit
                                                        ' decides colour, flag and alarm. Example: call
                                                        ' never worked and country worked only on 20M SSB
                                                        ' gives "new band" for a 40M CW spot. With a
                                                        ' mode-group table holding only 20M PHONE, the same
                                                        ' spot on 20M CW gives "new mode on band".
                                                        If isWorked Then
                                                            newspotcolor = Form1.colorWorked.ToArgb
                                                            newspotforeground = Form1.colorWorkedFG.ToArgb
                                                            tmpcolor = GetARGBFromValue(CStr(newspotcolor))

                                                            spotstatusflag = "worked"

                                                        Else
                                                            ' 2) Neu: "Neues DXCC"
                                                            isNewOne = GetIsNewOne(dxCountry)
                                                            ' A new DXCC calls helper.PlayNotification and
                                                            ' ShowWindowsSpotNotification when AlarmDXCC is on;
                                                            ' the notification also checks AlarmWindowsNotify
                                                            ' itself.
                                                            If isNewOne Then
                                                                newspotcolor = Form1.colorNewOne.ToArgb
                                                                newspotforeground = Form1.colorNewOneFG.ToArgb
                                                                tmpcolor = GetARGBFromValue(CStr(newspotcolor))

                                                                spotstatusflag = "new one"

                                                                If Form1.AlarmDXCC Then
                                                                    helper.PlayNotification(3, "abc")
                                                                    ShowWindowsSpotNotification(
                                                                        "New DXCC",
                                                                        dxcall,
                                                                        dxCountry,
                                                                        freq,
                                                                        mode,
                                                                        dxlat,
                                                                        dxlon
                                                                    )
                                                                End If
                                                            Else
                                                                ' 3) Neu: "Neues Band"
                                                                isNewBand = GetIsNewBand(dxCountry, band)
                                                                ' Reached only when the country has QSOs but none on
                                                                ' this band; AlarmBand gates the sound and
                                                                ' notification.
                                                                If isNewBand Then
                                                                    newspotcolor = Form1.colorNewBand.ToArgb
                                                                    newspotforeground = Form1.colorNewBandFG.ToArgb
                                                                    tmpcolor = GetARGBFromValue(CStr(newspotcolor))

                                                                    spotstatusflag = "new band"

                                                                    If Form1.AlarmBand Then
                                                                        helper.PlayNotification(3, "abc")
                                                                        ShowWindowsSpotNotification(
                                                                            "New band",
                                                                            dxcall,
                                                                            dxCountry,
                                                                            freq,
                                                                            mode,
                                                                            dxlat,
                                                                            dxlon
                                                                        )
                                                                    End If

                                                                Else
                                                                    ' 4) Neu: "Neuer Mode auf Band"
                                                                    isNewModeOnBand = GetIsNewModeOnBand(dxCountry, band, modeGroup)
                                                                    ' Uses the mode group, such as CW, PHONE or DIGITAL,
                                                                    ' rather than the exact mode; AlarmBandMode gates
                                                                    ' the alerts.
                                                                    If isNewModeOnBand Then
                                                                        newspotcolor = Form1.colorNewBandMode.ToArgb
                                                                        newspotforeground = Form1.colorNewBandModeFG.ToArgb
                                                                        tmpcolor = GetARGBFromValue(CStr(newspotcolor))
                                                                        spotstatusflag = "new mode on band"

                                                                        If Form1.AlarmBandMode Then
                                                                            helper.PlayNotification(3, "abc")
                                                                            ShowWindowsSpotNotification(
                                                                                "New band/mode",
                                                                                dxcall,
                                                                                dxCountry,
                                                                                freq,
                                                                                mode,
                                                                                dxlat,
                                                                                dxlon
                                                                            )
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If

                                                        ' Debug-Ausgabe: welche Flags sind true?
                                                        WriteDebug(
                                                            $"TelnetCluster({TelnetHost}:{TelnetPort}) " &
                                                            $"isWorked={isWorked} isNewOne={isNewOne} isNewBand={isNewBand} isNewModeOnBand={isNewModeOnBand}",
                                                            Loglevel.DebugLevel)

                                                        ' Called even when the flag is "worked" or empty.
                                                        SpotSpeechAnnouncer.AnnounceInterestingSpot(
                                                            spotstatusflag,
                                                            dxcall,
                                                            freq,
                                                            band,
                                                            mode,
                                                            dxCountry)

                                                    Else
                                                        ' With the log not loaded, the spot goes into the
                                                        ' grid without a status.
                                                        spotstatusflag = ""

                                                    End If  'if loaded

                                                    Dim userSources As String = ""
                                                    If Form1.Users IsNot Nothing Then
                                                        ' The user-list sources for the call are stored in
                                                        ' the qsluser column.
                                                        userSources = Form1.Users.GetUserSourcesShort(dxcall)
                                                    End If


                                                    ' Taken just before the row is built, so the number
                                                    ' reflects the order in which spots were accepted
                                                    ' across all instances.
                                                    Dim spotSequence As Long = Interlocked.Increment(_spotSequenceCounter)
                                                    ' The array order matches the indexes
                                                    ' AddEntriesToSpotTable reads: dx, country, freq,
                                                    ' mode, band, spot time, spotter, comment, own spot,
                                                    ' send2tci flag, background, foreground, spotter
                                                    ' country, spotter continent, receive time, lat,
                                                    ' lon, DX continent, status flag, mode group, user
                                                    ' sources, sequence.
                                                    spotgriditems.Add(New Object() {dxcall, dxCountry, freq, mode, band, spottime, spotter, dxcomment, isownspot, showNewSpot, newspotcolor, newspotforeground, spotterCountry, spotterContinent, DateTime.Now, dxlat, dxlon, dxContinent, spotstatusflag, modeGroup, userSources, spotSequence})

                                                    ' When raw output is off, only spots that reached
                                                    ' the grid are forwarded to the local telnet server.
                                                    If Not (Form1.TelnetSrv Is Nothing) And Not Form1.TelnetOutputRaw Then
                                                        ' Entferne BEL-Zeichen nur für den Socket-Transport
                                                        Dim cleanedDxmsg As String = dxmsg.Replace(Chr(7), "")
                                                        Form1.TelnetSrv.SendMessageToClient(cleanedDxmsg)
                                                    End If


                                                    ' Spots go to the radio only with a TCI radio.
                                                    ' Azimuth stays 0 and distance stays empty while
                                                    ' homelocatorLat is 999, and distance also needs a
                                                    ' valid DX position.
                                                    If Form1.RadioType = "TCI" Then
                                                        Dim azimuth As Integer = 0
                                                        If Not (Form1.homelocatorLat = 999) Then
                                                            azimuth = CInt(CalculateAzimuth(Form1.homelocatorLat, Form1.homelocatorLon, dxlat, dxlon))
                                                        End If
                                                        Dim dist As Integer? = Nothing
                                                        If Not (Form1.homelocatorLat = 999) AndAlso IsValidLatLon(dxlat, dxlon) Then
                                                            dist = helper.CalculateDistance(Form1.homelocatorLat, Form1.homelocatorLon, dxlat, dxlon)
                                                        End If
                                                        Dim sendSpotTask As Task(Of Boolean) = Form1.TCI.sendSpotAsync(True, dxcall, freq, spotter, dxcomment, tmpcolor, mode, CShort(azimuth), dxContinent, dxCountry, spottime, foreground, False, 0, spotterCountry, dist)
                                                        ' The TCI send is given 7 s; after that the listener
                                                        ' moves on and the send keeps running unobserved.
                                                        ' Each awaited send delays the remaining lines of
                                                        ' this read.
                                                        Dim completedTask = Await Task.WhenAny(sendSpotTask, Task.Delay(7000))
                                                        If completedTask Is sendSpotTask Then
                                                            Dim result As Boolean = Await sendSpotTask
                                                            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Spot transferred to TCI", LogLevel.Info)
                                                        Else
                                                            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Timeout on sending spot!", LogLevel.Info)
                                                        End If
                                                    Else
                                                        WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) No spot sent. TCI disabled", LogLevel.DebugLevel)
                                                    End If

                                                    ' Sende Spot per UDP falls unser Callsign in der Spotter-Liste ist
                                                    If Form1.udpoutactivated And (foundInCallArr Or Form1.UDPOutSendAll) Then
                                                        ' UDP output goes out when it is enabled and either
                                                        ' the filter hit set its flag or send-all is on; the
                                                        ' send runs on the thread pool and is awaited.
                                                        WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) UDP out enabled. Sending spot via UDP", LogLevel.Info)
                                                        ' Hinweis: foundInCallArr enthält eine boolsche Antwort auf Grund der Überprüfung unseres Callsigns in der Spotter-Liste (SpotterList)
                                                        Await Task.Run(Sub()
                                                                           UDPSend.sendTxt(GetXMLForUDP(dxcall, freq, mode, band, dxtime, spotter, dxcomment))
                                                                       End Sub)

                                                    End If

                                                    'Redraw Map if on Call
                                                    If My.Forms.m_Map IsNot Nothing Then
                                                        ' The map is drawn only when the map form exists, is
                                                        ' not disposed and is visible; the drawing always
                                                        ' happens on the map's UI thread.
                                                        If Not (Map.IsDisposed) Then
                                                            If Map.Visible Then
                                                                'draw Spot on Form
                                                                WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Drawing spot on map", LogLevel.Info)
                                                                If Map.InvokeRequired Then
                                                                    Map.BeginInvoke(
                                                                        Sub()
                                                                            If Not Map.IsDisposed Then
                                                                                ' Draw the cluster on the map
                                                                                Using g As Graphics = Map.CreateGraphics()
                                                                                    Map.DrawCluster(
                                                                                        g,
                                                                                        dxlat,
                                                                                        dxlon,
                                                                                        dxcall,
                                                                                        newspotcolor,
                                                                                        newspotforeground,
                                                                                        Map.ClientSize.Width,
                                                                                        Map.ClientSize.Height,
                                                                                        spotter,
                                                                                        dxCountry,
                                                                                        dxContinent,
                                                                                        freq,
                                                                                        mode,
                                                                                        dxtime,
                                                                                        DateTime.Now,
                                                                                        True,
                                                                                        False)
                                                                                End Using
                                                                            End If
                                                                        End Sub
                                                                    )
                                                                Else
                                                                    Using g As Graphics = Map.CreateGraphics()
                                                                        Map.DrawCluster(
                                                                            g,
                                                                            dxlat,
                                                                            dxlon,
                                                                            dxcall,
                                                                            newspotcolor,
                                                                            newspotforeground,
                                                                            Map.ClientSize.Width,
                                                                            Map.ClientSize.Height,
                                                                            spotter,
                                                                            dxCountry,
                                                                            dxContinent,
                                                                            freq,
                                                                            mode,
                                                                            dxtime,
                                                                            DateTime.Now,
                                                                            True,
                                                                            False)
                                                                    End Using
                                                                End If
                                                            End If
                                                        End If
                                                    End If

                                                End If

                                            End If

                                            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Writing counter back to main form", LogLevel.DebugLevel)
                                            ' The received counter includes spots that were
                                            ' filtered out, since only duplicates and stale spots
                                            ' skip this step.
                                            If Form1.InvokeRequired Then
                                                Form1.BeginInvoke(
                                                    Sub()
                                                        Form1.GlobalReceivedSpots += 1
                                                        Form1.LblSpotsReceivedTelnet.Text = Form1.GlobalReceivedSpots.ToString()
                                                    End Sub
                                                )
                                            Else
                                                Form1.GlobalReceivedSpots += 1
                                                Form1.LblSpotsReceivedTelnet.Text = Form1.GlobalReceivedSpots.ToString()
                                            End If

                                        End If

                                    End If

                                End If

                            Catch ex As Exception
                                ' A bad line is logged and skipped, and the other lines of the
                                ' read are still processed.
                                WriteDebug("Cluster parse error: " & ex.Message, Loglevel.Error)
                            End Try

                        Next

                        WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Calling OnClusterStatusChanged", LogLevel.DebugLevel)
                        ' The status is refreshed after every read, which lets the form show the
                        ' updated SpotCount.
                        Form1.OnClusterStatusChanged(Me)
                        WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) OnClusterStatusChanged done", LogLevel.DebugLevel)

                        WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Checking some stuff if count > 0. count={spotgriditems.Count}", LogLevel.DebugLevel)
                        ' The LED flash and the batch hand-off happen once per read, not once per
                        ' spot; the LED is skipped while the telnet panel is hidden.
                        If spotgriditems.Count > 0 Then
                            If Form1.gbTelnetHidden = False Then
                                WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) setting lastActiveClusterID", LogLevel.DebugLevel)
                                Form1.lastActiveClusterID = Me.TelnetNumber
                                WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) calling SetLEDTelnetColor", LogLevel.DebugLevel)
                                ' The LED is set to green, and the fade timer takes it to grey
                                ' over about 400 ms.
                                SetLEDTelnetColor(greenColor)
                                fading = True
                                fadeTimer.Start()
                            End If
                            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) Finally AddEntriesToSpotTable batch={spotgriditems.Count}", LogLevel.Info)
                            ' EnqueueSpotEntries always runs on the UI thread.
                            If Form1.InvokeRequired Then
                                Form1.BeginInvoke(
                                    Sub()
                                        Form1.EnqueueSpotEntries(spotgriditems)
                                    End Sub
                                )
                            Else
                                Form1.EnqueueSpotEntries(spotgriditems)
                            End If
                        End If

                        ' The Do loop repeats while the last Available check was positive,
                        ' draining bursts without the outer 100 ms pause.
                        WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) END avail > 0", LogLevel.Info)
                    End If

                Loop While availableBytes > 0
            End While
            ' Reached when a stop, a disposed socket, an I/O error, a lost connection or a
            ' duplicate login ended the read loops.
            WriteDebug($"TelnetCluster({TelnetHost}:{TelnetPort}) While loop EXITED!", LogLevel.Info)

        Catch ex As ObjectDisposedException
            ' Disposal during a requested stop or shutdown is expected and logged quietly.
            If Form1.isShuttingDown OrElse disconnectrequested Then
                WriteDebug("TelnetCluster: tcpListenerPassive – stream disposed during shutdown. OK.", LogLevel.DebugLevel)
            Else
                WriteDebug("ERROR: tcpListenerPassive() ObjectDisposedException: " & ex.Message, LogLevel.Warn)
                WriteDebug("ERROR: tcpListenerPassive() StackTrace: " & ex.StackTrace, LogLevel.Warn)
            End If

        Catch ex As Exception
            If Form1.isShuttingDown OrElse disconnectrequested Then
                WriteDebug("TelnetCluster: tcpListenerPassive – exception during shutdown ignored: " & ex.Message, LogLevel.DebugLevel)
            Else
                WriteDebug("ERROR: TelnetCluster tcpListenerPassive() DisconnectRequested=" & CStr(disconnectrequested), Loglevel.Warn)
                WriteDebug("ERROR: TelnetCluster tcpListenerPassive() ex=" & ex.Message, Loglevel.Warn)
                WriteDebug("ERROR: TelnetCluster tcpListenerPassive() ex=" & ex.StackTrace, Loglevel.Warn)
            End If

        Finally
            ' Always cleared, so that CheckConnectionAvailabilityAsync or Start can launch a new
            ' listener after a reconnect.
            listenerrunning = False   ' Wichtig!
            WriteDebug($"TelnetCluster ({TelnetHost}:{TelnetPort}): tcpListenerPassive finished (finally)", Loglevel.Info)

        End Try

    End Function

End Class
