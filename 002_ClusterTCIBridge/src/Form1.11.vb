' Handlers for Form1's menus, status indicators and background jobs, most of which persist toggles
' to the INI file in the "Misc" section. When the radio's band or mode group changes, the spot
' table and global spot store are cleared on the UI thread, and the cached snapshot, count label
' and map are then refreshed. Schedule CSV candidates are built from half-year season codes: the
' current season and its two neighbours. The periodic SWL task is started and stopped under
' _swlTaskLock with a replaceable cancellation source. Shutdown runs once, stopping watchdog,
' connections, Hamlib and ISS before closing every form and ending the process.
Imports System.Collections.Generic
Imports System.Data.SQLite
Imports System.Diagnostics
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Security.Policy
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports Formatting = Newtonsoft.Json.Formatting
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Colours the UDP status label lime for true and orange-red for false, and marks entry and
    ''' exit with SetUiPhase. Any exception closes the splash screen and shows a message box. The
    ''' Finally block always logs the elapsed time, even after an exception.
    ''' </summary>
    Public Sub setUDPState(state As Boolean)
        Dim watch = Stopwatch.StartNew()
        Try
            SetUiPhase($"setUDPState:enter state={state}")
            Logger.WriteDebug($"Form1 - setUDPState ENTER state={state}", LogLevel.DebugLevel)
            If state = True Then
                Logger.WriteDebug("form1 - setUDPState to true", LogLevel.DebugLevel)
                lblUDPinfo.ForeColor = Color.Lime
            Else
                lblUDPinfo.ForeColor = Color.OrangeRed

                Logger.WriteDebug("Form1-setUDPState() to " & state, LogLevel.DebugLevel)
            End If
            SetUiPhase($"setUDPState:exit state={state}")
        Catch ex As Exception
            SplashScreen1.Close()
            MsgBox("Exception setUDPState. ex=" & ex.Message)
            Logger.WriteDebug("Form1 setUDPState() Exception. ex=" & ex.Message, LogLevel.DebugLevel)
        Finally
            watch.Stop()
            Logger.WriteDebug($"Form1 - setUDPState EXIT durationMs={watch.ElapsedMilliseconds} state={state}", LogLevel.DebugLevel)
        End Try
    End Sub
    Private Sub OnPowerModeChanged(sender As Object, e As Microsoft.Win32.PowerModeChangedEventArgs)
    End Sub


    Private Sub ToolStripMenuItem1_Click(sender As Object, e As EventArgs) Handles TSMenuItemSetup.Click
        ' The current TopMost value is stored in ontopState before the main form drops TopMost, so
        ' the settings window, which is made TopMost, is not covered by it.
        ontopState = Me.TopMost
        TopMost = False
        settingsForm.TopMost = True
        settingsForm.Show()
    End Sub
    ''' <summary>
    ''' The new on-top choice is written to the INI file as "1" or "0" before the window state
    ''' changes, so it is kept for the next start.
    ''' </summary>
    Private Sub ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles TSMenuItemOnTop.Click
        If TopMost Then
            INI_WriteValueToFile("Misc", "OnTop", "0", inifile)
            TopMost = False
            TSMenuItemOnTop.BackColor = Color.FromArgb(50, 65, 75)
        Else
            INI_WriteValueToFile("Misc", "OnTop", "1", inifile)
            TopMost = True
            Me.BringToFront()
            TSMenuItemOnTop.BackColor = Color.CadetBlue
        End If
    End Sub
    ''' <summary>
    ''' The default is written in invariant form, so an INI without the key parses back to the same
    ''' value. Parsing tries invariant culture first and then the current culture: "1.5" parses on
    ''' the first try, and "1,5" fails there because Float does not allow group separators, but it
    ''' gives 1.5 under a comma-decimal culture. Text that fails both returns defaultValue.
    ''' </summary>
    Private Function ReadIniDouble(sectionName As String, keyName As String, defaultValue As Double) As Double
        Dim valueText As String = INI_ReadValueFromFile(sectionName, keyName, defaultValue.ToString(CultureInfo.InvariantCulture), inifile)
        Dim parsedValue As Double
        If Double.TryParse(valueText, NumberStyles.Float, CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If
        If Double.TryParse(valueText, NumberStyles.Float, CultureInfo.CurrentCulture, parsedValue) Then
            Return parsedValue
        End If
        Return defaultValue
    End Function

    Private Sub TSMenuItemTicker_Click(sender As Object, e As EventArgs) Handles TSMenuItemTicker.Click
        SetTickerEnabled(Not TickerEnabled, True, True)
    End Sub

    Private Sub TSMenuItemGlobeMap_Click(sender As Object, e As EventArgs) Handles TSMenuItemGlobeMap.Click
        SetGlobeMapEnabled(Not GlobeMapEnabled, True, True)
    End Sub


    ''' <summary>
    ''' shutdownAlreadyCalled makes this run only once, so the menu, tray or form-closing paths can
    ''' all call it. Restart flags are set before stopAllConnections so that the stop logic sees the
    ''' final values. Position is saved while the form is still shown, before Hide and zero opacity.
    ''' </summary>
    Public Sub ApplicationShutdown(from As String)
        If shutdownAlreadyCalled = True Then
            Exit Sub
        Else
            shutdownAlreadyCalled = True
        End If
        Logger.WriteDebug("Form1-ApplicationShutdown() called by " & from, LogLevel.DebugLevel)
        Form1.isShuttingDown = True
        StopUiFreezeWatchdog()
        tray.Visible = False
        SavePosition(Me, "Cluster-TCI-Bridge")
        Me.Hide()
        Me.Opacity = 0
        restartTCI = False
        restartHamlib = False
        telnetNeedsRestart = True
        TelnetOutputRestart = True
        ' Stop all background processes before closing
        stopAllConnections()
        _hamlib?.Shutdown() ' restartHamlib is False here, so stopAllConnections leaves the HamlibHost running
        ISSManager.StopISSUpdates()

        ' Force close all open form instances
        For Each frm As Form In Application.OpenForms.OfType(Of Form)().ToList()
            ' The loop runs over a ToList copy because Close removes entries from
            ' Application.OpenForms during iteration. Each Close has its own Try, so a failing
            ' form is logged and the rest are still closed.
            Try
                Logger.WriteDebug("Form1-ApplicationShutdown() closing form: " & frm.Name, LogLevel.Info)
                frm.Close()
            Catch ex As Exception
                Logger.WriteDebug("Form1-ApplicationShutdown() error on closing form '" & frm.Name & "': " & ex.Message, LogLevel.Warn)
            End Try
        Next

        ' Ensure that Form1 (Main thread) exits the application fully after closing all
        Logger.WriteDebug("Form1-ApplicationShutdown() All threads closed and stopped. Exiting now!", LogLevel.DebugLevel)

        ' Force exit the application after cleanup, ensuring that the Main Thread also terminates
        Logger.WriteDebug("Shutdown complete. Forcing exit now.", LogLevel.DebugLevel)
        ' The console is released before Environment.Exit, which ends the process with code 0
        ' whether or not other threads are still running.
        Logger.ReleaseConsole()
        Environment.Exit(0)
    End Sub
    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles TSMenuItemExit.Click
        ApplicationShutdown("Menu 'exit'")
    End Sub

    Private Sub ToolStripMenuItem4_Click(sender As Object, e As EventArgs) Handles TSMenuItemAbout.Click
        about.Show()
        about.TopMost = True
    End Sub

    Private Sub cbAutoscroll_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutoscroll.CheckedChanged
        ' SpotGridAutoScroll mirrors the checkbox, and the checkbox background shows the state:
        ' green when on, black when off.
        SpotGridAutoScroll = cbAutoscroll.Checked
        If cbAutoscroll.Checked = True Then
            cbAutoscroll.BackColor = Color.Green
        Else
            cbAutoscroll.BackColor = Color.Black
        End If
    End Sub

    Private Sub TSMenuItemMap_Click(sender As Object, e As EventArgs) Handles TSMenuItemMap.Click
        ' A visible map window is restored from minimized and raised instead of being shown a
        ' second time.
        If Map.Visible = True Then
            Map.WindowState = FormWindowState.Normal
            Map.BringToFront()
        Else
            Map.Show()
        End If
    End Sub
    Public Sub sendAZToPST(azStr As String)
        'called by rx thread
        If PSTEnabled Then
            ' 999 marks a failed parse: any exception from Integer.Parse or from CShort's Short
            ' range check leaves it unchanged. "270" sends azimuth 270 and stores it in
            ' beamAzimuth, while "abc" or "40000" sends nothing. A literal "999" is also ignored.
            Dim az As Short = 999
            Try
                az = CShort(Integer.Parse(azStr))
            Catch ex As Exception

            End Try
            If Not az = 999 Then
                UDPSend.SendAzimuth(az)
                beamAzimuth = az
            End If
        End If
    End Sub


    Private Sub OnCurrentModeGroupChanged(previousModegroup As String, currentModegroup As String)
        ' The Hamlib poll sets RadioState on its timer thread: the grid is cleared on the UI thread.
        If InvokeRequired Then BeginInvoke(Sub() OnCurrentModeGroupChanged(previousModegroup, currentModegroup)) : Return
        ' An empty previous mode group means this is the first value reported, so the spots are
        ' not cleared at startup. The cache is rebuilt after the table is cleared so that readers
        ' of GetCachedSpots do not keep the old rows.
        If Not previousModegroup = "" AndAlso ClearOnModeGroupChange Then ' Check if clear on mode group change is enabled
            SyncLock spotTable
                spotTable.Clear()
            End SyncLock
            GlobalSpotStore.ClearAllSpots()
            UpdateSpotCache()
            UpdateSpotTableCountLabel()
            If Map.Visible Then Map.Invalidate()
        End If
    End Sub

    Private Sub OnCurrentBandChanged(previousBand As String, currentBand As String)
        ' Same marshalling and clearing sequence as the mode-group handler, gated by
        ' ClearOnBandChange. An empty previousBand skips the first band report.
        If InvokeRequired Then BeginInvoke(Sub() OnCurrentBandChanged(previousBand, currentBand)) : Return
        If Not previousBand = "" AndAlso ClearOnBandChange Then ' Check if clear on band change is enabled
            SyncLock spotTable
                spotTable.Clear()
            End SyncLock
            GlobalSpotStore.ClearAllSpots()
            UpdateSpotCache()
            UpdateSpotTableCountLabel()
            If Map.Visible Then Map.Invalidate()
        End If
    End Sub

    Private Sub StartISSUpdatesInBackground()
        ' The call is not awaited here, so only exceptions raised while dispatching it reach this
        ' Catch.
        Try
            ISSManager.StartISSUpdatesAsync()
            Logger.WriteDebug("Form1: ISS startup dispatched in background", LogLevel.Info)
        Catch ex As Exception
            Logger.WriteDebug("Form1: ISS background startup failed. ex=" & ex.Message, LogLevel.Warn)
        End Try
    End Sub
    Private Sub pbISSState_Click(sender As Object, e As EventArgs) Handles pbISSState.Click

        ' Toggles ISS tracking and writes EnableISS as "0" or "1". Enabling shows the idle icon
        ' before the updates start in the background.
        If ISSEnabled Then
            ISSEnabled = False
            ISSManager.StopISSUpdates()
            writeConnStatus("disabled", "ISS: stopped by user", "ISS")
            INI_WriteValueToFile("Misc", "EnableISS", "0", inifile)
        Else
            ISSEnabled = True
            pbISSState.Image = My.Resources.iss_idle
            INI_WriteValueToFile("Misc", "EnableISS", "1", inifile)
            StartISSUpdatesInBackground()
        End If
    End Sub

    Public Function GetMySunWeatherSafe() As SunWeather
        ' Reads the MySunWeather field while holding MySunWeatherLock.
        SyncLock MySunWeatherLock
            Return MySunWeather
        End SyncLock
    End Function

    Private Sub StartDeferredSwlCsvCheck()
        ' Stop followed by Start restarts the timer interval, so repeated calls push the check
        ' back and it fires once, one interval after the last call.
        swlCsvCheckTimer.Stop()
        swlCsvCheckTimer.Start()
    End Sub


    ''' <summary>
    ''' Season codes are a letter plus a two-digit year: April to September gives "a" with the
    ''' current year, and October to March gives "b" with the year the season began in. For example,
    ''' 1 May 2025 UTC gives "a25", 20 Nov 2025 gives "b25" and 15 Feb 2025 gives "b24".
    ''' </summary>
    Private Function GetCurrentSwlSeasonCode(referenceDate As Date) As String
        Dim utc As Date = referenceDate.ToUniversalTime()
        Dim prefix As String
        Dim yy As Integer

        If utc.Month >= 4 AndAlso utc.Month <= 9 Then
            prefix = "a"
            yy = utc.Year Mod 100
        ElseIf utc.Month >= 10 Then
            prefix = "b"
            yy = utc.Year Mod 100
        Else
            prefix = "b"
            yy = (utc.Year - 1) Mod 100
        End If

        Return prefix & yy.ToString("00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The code must be at least three characters with digits in positions 1-2, or Substring or
    ''' Parse throws. Codes map to a sequence number of year*2 plus 1 for "b", the offset is added,
    ''' and the result is clamped at 0. For example, "a25" is 50, so -1 gives 49, which is "b24",
    ''' and +1 gives 51, which is "b25". Years wrap through Mod 100.
    ''' </summary>
    Private Function GetAdjacentSwlSeasonCode(seasonCode As String, offset As Integer) As String
        Dim prefix = seasonCode.Substring(0, 1).ToLowerInvariant()
        Dim sequence = Integer.Parse(seasonCode.Substring(1, 2), CultureInfo.InvariantCulture) * 2 +
                       If(prefix = "b", 1, 0)
        sequence += offset
        If sequence < 0 Then
            sequence = 0
        End If

        Dim newPrefix = If(sequence Mod 2 = 0, "a", "b")
        Dim newYear = (sequence \ 2) Mod 100
        Return newPrefix & newYear.ToString("00", CultureInfo.InvariantCulture)
    End Function

    Private Function GetSwlCsvCandidateUrls() As List(Of String)
        ' Candidates are the current season first, then the previous one, then the next. Distinct
        ' only removes a duplicate when clamping collapses a neighbour, for example "a00" with -1
        ' clamps back to "a00".
        Dim currentSeason = GetCurrentSwlSeasonCode(Date.UtcNow)
        Dim candidates = New List(Of String) From {
            currentSeason,
            GetAdjacentSwlSeasonCode(currentSeason, -1),
            GetAdjacentSwlSeasonCode(currentSeason, 1)
        }

        Return candidates _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .Select(Function(code) "http://www.eibispace.de/dx/sked-" & code & ".csv") _
            .ToList()
    End Function
    Private Function ParseTime(timeStr As String) As TimeSpan
        ' "2400" becomes "2359" because the "hh" field accepts only 00-23. Other input must be
        ' exactly four digits, or ParseExact throws. For example, "0930" gives 09:30.
        If timeStr = "2400" Then timeStr = "2359"

        Return TimeSpan.ParseExact(timeStr, "hhmm", CultureInfo.InvariantCulture)
    End Function

    Private Sub lblSWL_Click(sender As Object, e As EventArgs) Handles lblSWL.Click
        ShowSWLForm()
    End Sub

    Public Sub StartPeriodicSWLTask()
        ' Holding the lock makes start and stop atomic with respect to each other. A start while
        ' the earlier task is unfinished only logs. A fresh CancellationTokenSource is created
        ' only when none exists or the old one was cancelled, so a start after a stop does not get
        ' an already-cancelled token.
        SyncLock _swlTaskLock
            If _periodicSWLTask IsNot Nothing AndAlso Not _periodicSWLTask.IsCompleted Then
                Logger.WriteDebug("Form1 - StartPeriodicSWLTask: SWL task already running, skip duplicate start", LogLevel.Info)
                Return
            End If

            If _cancellationTokenSourceSWLTask Is Nothing OrElse _cancellationTokenSourceSWLTask.IsCancellationRequested Then
                _cancellationTokenSourceSWLTask = New CancellationTokenSource()
            End If

            Logger.WriteDebug("Form1 - StartPeriodicSWLTask: starting periodic SWL task", LogLevel.Info)
            _periodicSWLTask = Task.Run(Function() PeriodicSWLSpotSendTaskAsync(Me))
        End SyncLock
    End Sub

    Public Sub StopPeriodicSWLTask(Optional waitForExit As Boolean = False, Optional timeoutMs As Integer = 5000)
        Dim taskToWait As Task = Nothing

        ' Cancellation is requested under the lock, but the wait happens outside it, so a
        ' concurrent StartPeriodicSWLTask is not blocked for up to timeoutMs. A timeout is only
        ' logged and the task keeps running.
        SyncLock _swlTaskLock
            If _cancellationTokenSourceSWLTask IsNot Nothing AndAlso Not _cancellationTokenSourceSWLTask.IsCancellationRequested Then
                Logger.WriteDebug("Form1 - StopPeriodicSWLTask: cancel requested", LogLevel.Info)
                _cancellationTokenSourceSWLTask.Cancel()
            End If

            taskToWait = _periodicSWLTask
        End SyncLock

        If waitForExit AndAlso taskToWait IsNot Nothing AndAlso Not taskToWait.IsCompleted Then
            Try
                Logger.WriteDebug("Form1 - StopPeriodicSWLTask: waiting for SWL task to stop", LogLevel.Info)
                If Not taskToWait.Wait(timeoutMs) Then
                    Logger.WriteDebug("Form1 - StopPeriodicSWLTask: timeout while waiting for SWL task to stop", LogLevel.Warn)
                Else
                    Logger.WriteDebug("Form1 - StopPeriodicSWLTask: SWL task stopped", LogLevel.Info)
                End If
            Catch ex As AggregateException
                ' Task.Wait reports a cancelled task as an AggregateException. When its first
                ' flattened inner exception is an OperationCanceledException, the stop is logged
                ' as a normal cancellation.
                If TypeOf ex.Flatten().InnerExceptions.FirstOrDefault() Is OperationCanceledException Then
                    Logger.WriteDebug("Form1 - StopPeriodicSWLTask: SWL task canceled successfully", LogLevel.Info)
                Else
                    Logger.WriteDebug("Form1 - StopPeriodicSWLTask: wait failed - " & ex.Flatten().Message, LogLevel.Warn)
                End If
            Catch ex As Exception
                Logger.WriteDebug("Form1 - StopPeriodicSWLTask: unexpected wait error - " & ex.Message, LogLevel.Warn)
            End Try
        End If
    End Sub

    Private Sub TSMenuItemSWL_Click(sender As Object, e As EventArgs) Handles TSMenuItemSWL.Click
        ShowSWLForm()
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs) Handles pbDonate.Click
        ' URL des gewünschten Links
        Dim strSpenden As String = "https://www.paypal.com/donate/?business=DONATION_ID_PLACEHOLDER&no_recurring=0&item_name=Cluster-TCI-Bridge&currency_code=EUR"
        ' UseShellExecute = True lets the shell open the URL in the default browser. Without it,
        ' Process.Start would try to run the URL as an executable.
        Try
            ' Öffnet die URL im Standardbrowser
            System.Diagnostics.Process.Start(New ProcessStartInfo(strSpenden) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("Error opening URL: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs)
        TelnetSrv = New TelnetServer
        TelnetSrv.StartServer()
    End Sub

    Public Sub LogHouseKeeping()
        ' Runs on a pool thread so the caller is not blocked, and nothing waits for or observes
        ' this task.
        Task.Run(
            Sub()
                Try
                    Dim logsFolder = Path.Combine(Application.StartupPath, "Logs")
                    If Not Directory.Exists(logsFolder) Then
                        Logger.WriteDebug("LogHouseKeeping: Logs folder not found (" & logsFolder & ")", LogLevel.Info)
                        Exit Sub
                    End If


                    ' The cutoff is 30 days before now in local time, compared with each file's
                    ' local LastWriteTime. Only files in the Logs folder under the startup path
                    ' that match the Cluster-TCI-Bridge_*.log pattern are checked.
                    Dim cutoffDate = Date.Now.AddDays(-30)
                    Dim logFiles = Directory.GetFiles(logsFolder, "Cluster-TCI-Bridge_*.log")
                    For Each fileName In logFiles
                        ' A file that cannot be deleted, for example the log currently open for
                        ' writing, is logged and skipped, and the loop continues.
                        Try
                            Dim fi As New FileInfo(fileName)

                            If fi.LastWriteTime < cutoffDate Then
                                fi.Delete()
                            End If

                        Catch ex As Exception
                            Logger.WriteDebug("LogHouseKeeping: Error deleting file " & fileName & " - " & ex.Message, LogLevel.Warn)
                        End Try
                    Next

                    Logger.WriteDebug("LogHouseKeeping: completed", LogLevel.Info)

                Catch ex As Exception
                    Logger.WriteDebug("LogHouseKeeping: unexpected error - " & ex.Message, LogLevel.Warn)
                End Try
            End Sub)
    End Sub

    Public Function GetSpotTableCopy() As DataTable
        ' Copy duplicates schema and rows while the table lock is held, so callers can read the
        ' result without locking spotTable.
        SyncLock spotTable
            Return spotTable.Copy()
        End SyncLock
    End Function

    Public Function GetSpotTableStats() As (VisibleCount As Integer, TotalCount As Integer)
        SyncLock spotTable
            ' VisibleCount counts rows that pass the DefaultView filter, while TotalCount counts
            ' every row in the table.
            Return (spotTable.DefaultView.Count, spotTable.Rows.Count)
        End SyncLock
    End Function

    Public Function GetVisibleSpotTableCopy() As DataTable
        SyncLock spotTable
            ' ToTable copies only the rows that pass the DefaultView filter, in the view's sort
            ' order.
            Return spotTable.DefaultView.ToTable()
        End SyncLock
    End Function

    Private Sub UpdateSpotTableCountLabel()
        ' Returns silently when the label is gone, for example after the form has been disposed
        ' during shutdown.
        If lblSpotTableCount Is Nothing OrElse lblSpotTableCount.IsDisposed Then
            Return
        End If

        Dim stats = GetSpotTableStats()
        lblSpotTableCount.Text = $"Table spots: {stats.VisibleCount} visible / {stats.TotalCount} total"
    End Sub

    ''' <summary>
    ''' "20 meters" becomes "20 METERS", then "20M", then "20 M". METERS is replaced before METER so
    ''' that it does not turn into "MS". Bands outside the list, such as "2 meters", come back as
    ''' trimmed uppercase raw text, "2 METERS", not the compacted form.
    ''' </summary>
    Private Shared Function NormalizeGlobeBandText(rawBandText As String) As String
        Dim normalized As String = If(rawBandText, "").Trim().ToUpperInvariant()
        If String.IsNullOrWhiteSpace(normalized) Then Return ""

        normalized = normalized.
            Replace("METERS", "M").
            Replace("METER", "M").
            Replace(" ", "")

        Select Case normalized
            Case "160M" : Return "160 M"
            Case "80M" : Return "80 M"
            Case "40M" : Return "40 M"
            Case "30M" : Return "30 M"
            Case "20M" : Return "20 M"
            Case "17M" : Return "17 M"
            Case "15M" : Return "15 M"
            Case "12M" : Return "12 M"
            Case "10M" : Return "10 M"
            Case "6M" : Return "6 M"
            Case Else : Return If(rawBandText, "").Trim().ToUpperInvariant()
        End Select
    End Function

    Public Sub UpdateSpotCache()
        Dim watch = Stopwatch.StartNew()
        ' The copy is taken under the spotTable lock before _spotLock is entered, so this method
        ' never holds both locks at once. The reference swap and the disposal of the previous
        ' snapshot happen under _spotLock.
        Dim snapshot As DataTable = GetSpotTableCopy()
        SyncLock _spotLock
            Dim previousSnapshot = _cachedSpots
            _cachedSpots = snapshot
            previousSnapshot?.Dispose()
        End SyncLock

        watch.Stop()
        ' Refreshes over 500 ms log a warning, and those between 101 and 500 ms log at debug
        ' level.
        If watch.ElapsedMilliseconds > 500 Then
            Logger.WriteDebug("Form1 - UpdateSpotCache: slow snapshot refresh took " & watch.ElapsedMilliseconds & " ms", LogLevel.Warn)
        ElseIf watch.ElapsedMilliseconds > 100 Then
            Logger.WriteDebug("Form1 - UpdateSpotCache: snapshot refresh took " & watch.ElapsedMilliseconds & " ms", LogLevel.DebugLevel)
        End If
    End Sub

    ''' <summary>
    ''' Returns the shared cached table itself, not a copy. The stopwatch measures time spent
    ''' waiting for _spotLock while UpdateSpotCache swaps the snapshot.
    ''' </summary>
    Public Function GetCachedSpots() As DataTable
        Dim watch = Stopwatch.StartNew()
        SyncLock _spotLock
            Dim result = GetCachedSpotsSnapshot()
            watch.Stop()
            If watch.ElapsedMilliseconds > 100 Then
                Logger.WriteDebug("Form1 - GetCachedSpots: waited " & watch.ElapsedMilliseconds & " ms for cached spot snapshot", LogLevel.Warn)
            End If
            Return result
        End SyncLock
    End Function

    ''' <summary>
    ''' Must be called with _spotLock held. Before the first UpdateSpotCache it returns a new empty
    ''' table with no columns.
    ''' </summary>
    Private Function GetCachedSpotsSnapshot() As DataTable
        If _cachedSpots IsNot Nothing Then
            Return _cachedSpots
        End If
        Return New DataTable()
    End Function

End Class
