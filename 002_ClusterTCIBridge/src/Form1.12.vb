' Handles several housekeeping jobs for the main form. It schedules log reloads, keeps the web
' server label pinned to the top right, and runs a thread-pool memory check that compacts the heap
' only when usage is high and the last cleanup is over three minutes old. It also records UI
' heartbeats for diagnostic summaries, drains the cluster log queue into the rich text box in
' bounded batches, and loads user map images into Globals.MapStyles. The ticker and globe windows
' are driven by their enabled flags: a setter persists the flag to the INI file, repaints the menu
' item, then opens or closes the window. The tickerWindow and globeMapWindow fields are cleared by
' each window's FormClosed handler.
Imports One_Sgp4
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO.Compression
Imports System.IO
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Threading


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' TCI API

    Private Sub StartLogReloadTimer()
        ' The interval is in milliseconds, so minutes are multiplied by 60 and 1000; for example,
        ' 5 minutes gives 300000 ms.
        logReloadTimer.Interval = LogAutoReloadMinutes * 60 * 1000
        logReloadTimer.Start()
    End Sub

    ''' <summary>
    ''' Pins the label near the parent's right edge at a fixed top offset. It does nothing until the
    ''' label exists and has been added to a parent.
    ''' </summary>
    Private Sub LayoutWebserverInfoLabel()
        If lblWebserverInfo Is Nothing OrElse lblWebserverInfo.Parent Is Nothing Then
            Return
        End If

        Dim layoutRightMargin As Integer = 5
        Dim layoutTopMargin As Integer = 76
        Dim desiredWidth As Integer = 264

        Dim parentInnerWidth As Integer = lblWebserverInfo.Parent.ClientSize.Width
        ' With a parent 800 px wide, the left edge is 800 - 264 - 5 = 531. A parent narrower than
        ' 269 px clamps it to 0 so the label never starts off-screen.
        Dim newLeft As Integer = Math.Max(0, parentInnerWidth - desiredWidth - layoutRightMargin)
        ' The height follows the text's preferred height but never drops below 16 px, so an empty
        ' label still keeps a visible row.
        Dim newHeight As Integer = Math.Max(16, lblWebserverInfo.PreferredHeight)

        lblWebserverInfo.SetBounds(newLeft, layoutTopMargin, desiredWidth, newHeight)
    End Sub

    ''' <summary>
    ''' The preferred height depends on the text, so the bounds are recomputed whenever the text
    ''' changes.
    ''' </summary>
    Private Sub lblWebserverInfo_TextChanged(sender As Object, e As EventArgs) Handles lblWebserverInfo.TextChanged
        LayoutWebserverInfoLabel()
    End Sub

    ' Memory Cleaner

    Public Sub StartMemoryMaintenance()
        ' Check every minute
        memTimer = New System.Threading.Timer(AddressOf MemoryMaintenanceCallback,
                                  Nothing,
                                  TimeSpan.FromSeconds(20),
                                  TimeSpan.FromMinutes(1))
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread from the System.Threading.Timer, not on the UI thread. It only
    ''' reads process and GC counters and forces a collection, and never touches controls.
    ''' </summary>
    Private Sub MemoryMaintenanceCallback(state As Object)
        Try
            Dim proc = Process.GetCurrentProcess()
            ' GetTotalMemory(False) reports the current managed heap without forcing a collection
            ' first, so the check itself is cheap.
            Dim managedMB = GC.GetTotalMemory(False) / 1024 / 1024
            Dim workingSetMB = proc.WorkingSet64 / 1024 / 1024
            Dim privateMB = proc.PrivateMemorySize64 / 1024 / 1024

            Logger.WriteDebug($"MemoryMaintenance check: managed={managedMB:N1} MB, workingSet={workingSetMB:N1} MB, private={privateMB:N1} MB", LogLevel.Trace)

            ' compaction only when thresholds reached
            Dim needCleanup = False

            ' Check managed heap or working set
            If managedMB > MAX_MANAGED_MB Or workingSetMB > MAX_WORKINGSET_MB Then
                Logger.WriteDebug("MemoryMaintenance check: starting cleanup", LogLevel.Info)
                ' Either limit alone is enough to request a cleanup; the cooldown below can still
                ' cancel it.
                needCleanup = True
            Else
                Logger.WriteDebug("MemoryMaintenance check: no cleanup needed", LogLevel.Trace)
            End If

            ' And check if last cleanup > 3 minutes
            If (DateTime.UtcNow - lastMemCleanup).TotalMinutes < 3 Then
                Logger.WriteDebug("MemoryMaintenance check: Last cleanup < 3 mins ago. Skipping", LogLevel.Trace)
                ' The cooldown overrides the threshold result. If the last cleanup was 2.5 minutes
                ' ago, no cleanup runs even when both limits are exceeded.
                needCleanup = False
            End If

            If needCleanup Then
                ' The timestamp is set before collecting, so a collection that throws still starts
                ' a new three-minute cooldown.
                lastMemCleanup = DateTime.UtcNow
                Logger.WriteDebug("MemoryMaintenance: threshold reached -> compacting heap...", LogLevel.Info)

                ' We are on thread-pool as call back; don't block UI thread for too long
                ' Aggressive mode: LOH compaction des großen GC-Heaps erzwingen
                Dim beforeManagedMB = managedMB
                Dim beforeWorkingSetMB = workingSetMB
                Dim beforePrivateMB = privateMB
                ' CompactOnce applies to the next blocking full collection only and then reverts
                ' to the default, so the large object heap is compacted during the GC.Collect
                ' below.
                System.Runtime.GCSettings.LargeObjectHeapCompactionMode = System.Runtime.GCLargeObjectHeapCompactionMode.CompactOnce
                ' gezielte Bereinigung
                GC.Collect()
                ' This waits for queued finalizers to run. Objects those finalizers release are
                ' only reclaimed by a later collection.
                GC.WaitForPendingFinalizers()
                ' Process caches its counters after the first read, so without Refresh the "after"
                ' values would repeat the "before" values and every delta would show 0.
                proc.Refresh()

                Dim afterManagedMB = GC.GetTotalMemory(False) / 1024 / 1024
                Dim afterWorkingSetMB = proc.WorkingSet64 / 1024 / 1024
                Dim afterPrivateMB = proc.PrivateMemorySize64 / 1024 / 1024

                Logger.WriteDebug($"MemoryMaintenance: done. managed={afterManagedMB:N1} MB (Delta {(beforeManagedMB - afterManagedMB):N1}), workingSet={afterWorkingSetMB:N1} MB (Detla {(beforeWorkingSetMB - afterWorkingSetMB):N1}), private={afterPrivateMB:N1} MB (Delta {(beforePrivateMB - afterPrivateMB):N1})", LogLevel.Info)
            End If

        Catch ex As Exception
            ' Exceptions are logged and swallowed here, because an unhandled exception in a
            ' System.Threading.Timer callback would end the process.
            Logger.WriteDebug($"MemoryMaintenance error: {ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' The tick runs on the UI thread, so a fresh timestamp shows the message loop is alive.
    ''' Interlocked.Exchange publishes the 64-bit ticks atomically to readers on other threads.
    ''' </summary>
    Private Sub TimerUIHeartbeat_Tick(sender As Object, e As EventArgs) Handles TimerUIHeartbeat.Tick
        Interlocked.Exchange(uiHeartbeatUtcTicks, DateTime.UtcNow.Ticks)

        Dim nowUtc = DateTime.UtcNow
        ' Logs the state summary at most once every 15 minutes. DateTime.MinValue means nothing
        ' has been logged yet, so the first tick always logs.
        If lastUiPulseLoggedUtc = DateTime.MinValue OrElse (nowUtc - lastUiPulseLoggedUtc).TotalMinutes >= 15 Then
            lastUiPulseLoggedUtc = nowUtc
            Logger.WriteDebug($"UI heartbeat pulse state={GetUiStateSummary()}", LogLevel.Trace)
        End If
    End Sub

    Private Sub Application_Idle(sender As Object, e As EventArgs)
        RecordUiLoopActivity("IDLE", "Application.Idle")
    End Sub

    ''' <summary>
    ''' Each property is read in its own Try so that one failure, for example on a disposed form,
    ''' yields "n/a" for that field instead of losing the whole summary.
    ''' </summary>
    Private Function GetUiStateSummary() As String
        Dim visibleText As String
        Try
            visibleText = Me.Visible.ToString()
        Catch
            visibleText = "n/a"
        End Try

        Dim state As String
        Try
            state = Me.WindowState.ToString()
        Catch
            state = "n/a"
        End Try

        Dim opacityText As String
        Try
            opacityText = Me.Opacity.ToString("0.##", CultureInfo.InvariantCulture)
        Catch
            opacityText = "n/a"
        End Try

        Dim taskbarText As String
        Try
            taskbarText = Me.ShowInTaskbar.ToString()
        Catch
            taskbarText = "n/a"
        End Try

        Dim handleCreatedText As String
        Try
            handleCreatedText = Me.IsHandleCreated.ToString()
        Catch
            handleCreatedText = "n/a"
        End Try

        Dim disposedText As String
        Try
            disposedText = Me.IsDisposed.ToString()
        Catch
            disposedText = "n/a"
        End Try

        Dim reconnectEnabled As String
        Try
            reconnectEnabled = TCI.IsAutoReconnectEnabled().ToString()
        Catch
            reconnectEnabled = "n/a"
        End Try

        Dim openForms As Integer
        Try
            openForms = Application.OpenForms.Count
        Catch
            ' -1 marks that the open-form count could not be read.
            openForms = -1
        End Try

        ' The value stays -1 until a UI phase has been recorded.
        Dim lastPhaseAgeSeconds As Double = -1
        If lastUiPhaseUtc <> DateTime.MinValue Then
            lastPhaseAgeSeconds = (DateTime.UtcNow - lastUiPhaseUtc).TotalSeconds
        End If

        ' Interlocked.Read keeps these 64-bit tick values from being read half-written while other
        ' threads update them.
        Dim reconnectSummary = FormatUiSubsystemActivity("reconnect", Interlocked.Read(lastReconnectActivityUtcTicks), lastReconnectActivityInfo)
        Dim mapSummary = FormatUiSubsystemActivity("map", Interlocked.Read(lastMapActivityUtcTicks), lastMapActivityInfo)
        Dim issSummary = FormatUiSubsystemActivity("iss", Interlocked.Read(lastIssActivityUtcTicks), lastIssActivityInfo)
        Dim globeSummary = FormatUiSubsystemActivity("globe", Interlocked.Read(lastGlobeActivityUtcTicks), lastGlobeActivityInfo)
        Dim uiMsgSummary = FormatUiSubsystemActivity("uiMsg", Interlocked.Read(lastUiMessageUtcTicks), lastUiMessageInfo)
        Dim uiIdleSummary = FormatUiSubsystemActivity("uiIdle", Interlocked.Read(lastUiIdleUtcTicks), lastUiIdleInfo)

        Return $"visible={visibleText}, windowState={state}, opacity={opacityText}, showInTaskbar={taskbarText}, handleCreated={handleCreatedText}, disposed={disposedText}, commStateTCI={commStateTCI}, reconnectEnabled={reconnectEnabled}, openForms={openForms}, isShuttingDown={isShuttingDown}, lastUiPhase={lastUiPhase}, lastUiPhaseAgeSec={lastPhaseAgeSeconds:0.0}, {uiMsgSummary}, {uiIdleSummary}, {reconnectSummary}, {mapSummary}, {issSummary}, {globeSummary}"
    End Function

    ''' <summary>
    ''' Drains the concurrent queue on the UI thread. After the 201st dequeued item the loop exits,
    ''' null items included, and the rest wait for the next call.
    ''' </summary>
    Private Sub ProcessClusterLogQueue(sender As Object, e As EventArgs)
        If clusterLogQueue.IsEmpty Then Return

        Dim sb As New StringBuilder()
        Dim line As String = Nothing
        Dim count = 0

        While clusterLogQueue.TryDequeue(line)
            ' line kann null sein (falls etwas Komisches passiert) -> absichern
            If line IsNot Nothing Then
                ' Trim-End, aber *nur* am Ende
                line = line.TrimEnd({ChrW(13), ChrW(10)})

                ' Optional: zusätzliche Sicherheit: keine unrealistisch langen Zeilen
                If line.Length > 2000 Then
                    ' Any single line is cut to 2000 characters.
                    line = line.Substring(0, 2000)
                End If

                sb.AppendLine(line)
            End If

            count += 1
            ' Batch limit, um UI responsive zu halten
            If count > 200 Then Exit While
        End While

        If sb.Length > 0 Then
            ' Schutz gegen übermäßige Stringgröße auf einen Schlag
            If sb.Length > 50000 Then
                ' Setting Length drops the tail of the batch. Up to 201 lines of 2000 characters
                ' can exceed 400000 characters, so this cap is what bounds one append.
                sb.Length = 50000
            End If

            ' Große RTB-History begrenzen
            If rtCluster.TextLength > 200000 Then
                ' Wir behalten die letzten 200k Zeichen und schneiden den Rest weg.
                rtCluster.Select(0, rtCluster.TextLength - 200000)
                ' Deletes the oldest text. At 250000 characters the first 50000 are selected and
                ' removed, leaving 200000 before the append. The box can therefore briefly hold up
                ' to about 250000 characters.
                rtCluster.SelectedText = ""
            End If

            ' UI-Update im Timer-Tick-Thread (UI-Thread) – AppendText ist ok
            rtCluster.AppendText(sb.ToString())
            ' Moving the caret to the end before ScrollToCaret keeps the newest lines in view.
            rtCluster.SelectionStart = rtCluster.TextLength
            rtCluster.ScrollToCaret()
        End If
    End Sub


    Private Sub Button1_Click_1(sender As Object, e As EventArgs)
        DebugListRichTextBoxes(Me)
    End Sub

    ''' <summary>
    ''' Walks the control tree recursively and logs the name and size of every RichTextBox found at
    ''' any depth.
    ''' </summary>
    Private Sub DebugListRichTextBoxes(parentControl As Control)
        For Each ctrl As Control In parentControl.Controls
            If TypeOf ctrl Is System.Windows.Forms.RichTextBox Then
                Dim rtb = CType(ctrl, System.Windows.Forms.RichTextBox)
                Logger.WriteDebug($"RTF Control found: Name={rtb.Name}, TextLength={rtb.TextLength}, MaxLength={rtb.MaxLength}", 3)

            End If

            If ctrl.HasChildren Then
                DebugListRichTextBoxes(ctrl)
            End If
        Next
    End Sub

    Private Sub Button1_Click_3(sender As Object, e As EventArgs)
        Webserver.StressTestWebServer()
    End Sub

    ''' <summary>
    ''' Scans the Maps folder under the startup path, creating it if it is missing. Each image with
    ''' a 2:1 ratio becomes a MapStyleDef, and the open map windows are told to refresh.
    ''' </summary>
    Private Sub LoadUserMaps()
        Dim overallSw As New Stopwatch()
        overallSw.Start()
        ' Ordner prüfen/anlegen
        Dim mapsFolder As String = Path.Combine(Application.StartupPath, "Maps")
        If Not Directory.Exists(mapsFolder) Then
            Directory.CreateDirectory(mapsFolder)
        End If

        Dim validExtensions = {".jpg", ".jpeg", ".png", ".bmp"}
        Dim anyMapAdded As Boolean = False

        For Each mapFile As String In Directory.GetFiles(mapsFolder)
            Try
                ' The extension is lowercased before comparing, so ".JPG" and ".Png" are accepted.
                ' Files with other extensions are logged and skipped.
                If Not validExtensions.Contains(Path.GetExtension(mapFile).ToLower()) Then
                    Logger.WriteDebug($"Form1 - LoadUserMaps() SKIPPED - invalid file extension: {mapFile}", LogLevel.Warn)
                    Continue For
                End If

                ' The Using block disposes the loaded image when the iteration ends, including on
                ' Continue For and on exceptions.
                Using img As Image = Bitmap.FromFile(mapFile)
                    Dim ratio = img.Width / img.Height
                    ' "/" on two Integers gives a Double here. For example, 4000x2000 gives 2.0
                    ' and is accepted, while 4000x2050 gives about 1.951, which is outside the
                    ' 0.02 tolerance and is ignored.
                    If Math.Abs(ratio - 2.0) <= 0.02 Then
                        Dim mapName = Path.GetFileNameWithoutExtension(mapFile)
                        ' A file named "My Map.png" becomes the key "user_my_map". The prefix
                        ' keeps user keys apart from the predefined ones.
                        Dim key = "user_" & SanitizeKey(mapName)

                        ' Vermeiden, dass wir einen vordefinierten Key überschreiben
                        If Globals.MapStyles.Any(Function(m) m.Key = key) Then
                            Logger.WriteDebug($"Form1 - LoadUserMaps() SKIPPED duplicate key: {key}", LogLevel.DebugLevel)
                            ' The first map added for a key wins; later files whose sanitized
                            ' names collide with it are skipped.
                            Continue For
                        End If

                        Dim display = mapName & " (User map)"
                        ' A clone is stored because the loaded image is disposed at End Using.
                        ' Keeping the original would leave the style holding a disposed image.
                        Dim usermap As New MapStyleDef(key, display, CType(img.Clone(), Image)) With {
                            .DefaultGreylineColor = Color.FromArgb(128, 61, 59, 92),
                            .DefaultGreylineAlpha = 128,
                            .DefaultCircleColor = Color.Yellow
                        }
                        Globals.MapStyles.Add(usermap)
                        anyMapAdded = True
                        Logger.WriteDebug($"Form1 - LoadUserMaps() User-Map loaded: {display} ({img.Width}x{img.Height})", LogLevel.Info)
                    Else
                        Logger.WriteDebug($"Form1 - LoadUserMaps() IGNORED: {Path.GetFileName(mapFile)} (no 2:1 ratio found {img.Width}x{img.Height})", LogLevel.Warn)
                    End If
                End Using
            Catch ex As Exception
                Logger.WriteDebug($"Form1 - LoadUserMaps() Error loading user map {mapFile}: {ex.Message}", LogLevel.Warn)
            End Try
        Next

        ' Update Map Menu
        If anyMapAdded AndAlso Application.OpenForms.OfType(Of Map)().Any() Then
            ' Only the first open Map form has its menu rebuilt to include the new styles.
            Application.OpenForms.OfType(Of Map)().First().CreateMapMenu()
        End If
        If anyMapAdded AndAlso globeMapWindow IsNot Nothing AndAlso Not globeMapWindow.IsDisposed Then
            Try
                ' The call is not awaited, so the Catch only sees exceptions raised before the
                ' call returns.
                globeMapWindow.RefreshMapStylesAsync()
            Catch ex As Exception
                Logger.WriteDebug($"Form1 - LoadUserMaps() Globe refresh failed: {ex.Message}", LogLevel.Warn)
            End Try
        End If

        ' The requested start map is applied only after user maps are added, so a saved "user_"
        ' key can be found. If the key is unknown, nothing is changed.
        Dim savedStyle As String = requestedStartMap
        If Not String.IsNullOrEmpty(savedStyle) Then
            Logger.WriteDebug($"Form1 - LoadUserMaps() savedStyle='{savedStyle}'", LogLevel.DebugLevel)
            Dim savedExists As Boolean = Globals.MapStyles.Any(Function(m) m.Key = savedStyle)
            Logger.WriteDebug($"Form1 - LoadUserMaps() exists in globals.mapstyles='{savedExists}'", LogLevel.DebugLevel)

            If savedExists Then
                ' MAP aktualisieren
                Dim mapForm = Application.OpenForms.OfType(Of Map)().FirstOrDefault()
                If mapForm IsNot Nothing Then
                    mapForm.mapstyle = savedStyle
                    mapForm.setMap(True)
                    mapForm.HighlightMapMenuNew(savedStyle)
                    mapForm.Invalidate()
                End If
            End If
        End If

        overallSw.Stop()
        Logger.WriteDebug($"Form1 - LoadUserMaps() Took {overallSw.ElapsedMilliseconds}ms", LogLevel.DebugLevel)
    End Sub

    ''' <summary>
    ''' "  My--Map 2 " becomes "__my--map_2_", then "__mymap_2_" after filtering, then "_mymap_2_"
    ''' after collapsing, and finally "mymap_2" after trimming. A name with no letters or digits
    ''' yields an empty key. Char.IsLetterOrDigit also keeps non-ASCII letters such as "ä".
    ''' </summary>
    Private Function SanitizeKey(rawName As String) As String
        ' Kleinbuchstaben, Leerzeichen -> _, nur Buchstaben/Zahlen/_ zulassen
        Dim key = rawName.ToLowerInvariant().Replace(" ", "_")
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In key
            If Char.IsLetterOrDigit(ch) OrElse ch = "_"c Then
                sb.Append(ch)
            End If
        Next
        Return Regex.Replace(sb.ToString(), "_{2,}", "_").Trim("_"c)
    End Function


    '###################################################################
    ' TICKER WINDOW
    '###################################################################
    ''' <summary>
    ''' Displays the ticker window (Create new if not already shown)
    ''' </summary>
    Public Sub ShowTickerForm()
        ' The window is created once and its events are wired. The FormClosed handler clears the
        ' field, so the next call builds a fresh window.
        If tickerWindow Is Nothing Then
            tickerWindow = New TickerWebViewForm(Me)
            AddHandler tickerWindow.TickerEntryClicked, AddressOf HandleTickerEntryClicked
            AddHandler tickerWindow.TickerEntryDoubleClicked, AddressOf HandleTickerEntryDoubleClicked
            AddHandler tickerWindow.FormClosed, Sub()
                                                    tickerWindow = Nothing
                                                End Sub
        End If

        ' Speed and spot limit are pushed on every call, so an already open window picks up the
        ' current settings.
        tickerWindow.SetTickerSpeed(TickerSpeed)
        tickerWindow.SetTickerSpotLimit(TickerSpotLimit)
        If Not tickerWindow.Visible Then tickerWindow.Show()
        tickerWindow.Activate()
    End Sub

    Public Sub ShowGlobeMap()
        ' A disposed window is also replaced, not only a missing one.
        If globeMapWindow Is Nothing OrElse globeMapWindow.IsDisposed Then
            globeMapWindow = New GlobeMapForm(Me)
            AddHandler globeMapWindow.FormClosed, Sub()
                                                      globeMapWindow = Nothing
                                                  End Sub
        End If

        If Not globeMapWindow.Visible Then globeMapWindow.Show()
        globeMapWindow.WindowState = FormWindowState.Normal
        globeMapWindow.BringToFront()
        globeMapWindow.Activate()
        ' Spot data is refreshed each time the globe is shown, even when it was already open.
        globeMapWindow.RefreshSpotData()
    End Sub

    ''' <summary>
    ''' A visible window is closed and clears its own field through FormClosed. The flag marks the
    ''' close as code-initiated while that happens. A hidden but existing window is only dropped
    ''' here and the flag reset.
    ''' </summary>
    Public Sub CloseGlobeMap()
        If globeMapWindow Is Nothing Then
            UpdateGlobeMapMenuVisual()
            Return
        End If

        If globeMapWindow.Visible Then
            isClosingGlobeMapFromCode = True
            globeMapWindow.Close()
            Return
        End If

        globeMapWindow = Nothing
        isClosingGlobeMapFromCode = False
        UpdateGlobeMapMenuVisual()
    End Sub

    ' Ticker geöffnet?

    ' Ticker geöffnet?
    Public Sub CloseTickerForm()
        If tickerWindow Is Nothing Then
            UpdateTickerMenuVisual()
            Return
        End If

        If tickerWindow.Visible Then
            isClosingTickerFromCode = True
            tickerWindow.Close()
            Return
        End If

        tickerWindow = Nothing
        isClosingTickerFromCode = False
        UpdateTickerMenuVisual()
    End Sub

    Public Sub SetTickerSpeed(speed As Integer, Optional persist As Boolean = False)
        ' Speed is clamped to 1..10, so 15 becomes 10 and 0 becomes 1.
        Dim normalized = Math.Max(1, Math.Min(10, speed))
        TickerSpeed = normalized

        ' The value is written to the INI file only when the caller asks for it and an INI path is
        ' set; otherwise the change lasts for this session only.
        If persist AndAlso Not String.IsNullOrWhiteSpace(inifile) Then
            INI_WriteValueToFile("Ticker", "Speed", normalized.ToString(), inifile)
        End If

        If settingsForm IsNot Nothing AndAlso Not settingsForm.IsDisposed Then
            ' The settings form's control is written only when its value differs, which keeps it
            ' in step with speeds set from elsewhere.
            If Convert.ToInt32(settingsForm.numTickerSpeed.Value) <> normalized Then
                settingsForm.numTickerSpeed.Value = normalized
            End If
        End If

        If tickerWindow IsNot Nothing Then
            tickerWindow.SetTickerSpeed(normalized)
        End If
    End Sub

    Public Sub SetTickerSpotLimit(limit As Integer, Optional persist As Boolean = False)
        ' The limit is clamped to 1..50, so 0 becomes 1 and 80 becomes 50.
        Dim normalizedLimit As Integer = Math.Max(1, Math.Min(50, limit))
        TickerSpotLimit = normalizedLimit

        If persist AndAlso Not String.IsNullOrWhiteSpace(inifile) Then
            INI_WriteValueToFile("Ticker", "SpotLimit", normalizedLimit.ToString(), inifile)
        End If

        If tickerWindow IsNot Nothing Then
            tickerWindow.SetTickerSpotLimit(normalizedLimit)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the speed and limit setters, persisting defaults to True here. Passing syncWindow
    ''' False updates the flag and menu without opening or closing the window.
    ''' </summary>
    Public Sub SetTickerEnabled(enabled As Boolean, Optional persist As Boolean = True, Optional syncWindow As Boolean = True)
        TickerEnabled = enabled

        If persist AndAlso Not String.IsNullOrWhiteSpace(inifile) Then
            INI_WriteValueToFile("Ticker", "TickerEnabled", If(enabled, "1", "0"), inifile)
        End If

        UpdateTickerMenuVisual()

        If syncWindow Then
            SyncTickerWindowToEnabledState()
        End If
    End Sub

    Public Sub SetGlobeMapEnabled(enabled As Boolean, Optional persist As Boolean = True, Optional syncWindow As Boolean = True)
        GlobeMapEnabled = enabled

        If persist AndAlso Not String.IsNullOrWhiteSpace(inifile) Then
            INI_WriteValueToFile("GlobeMap", "Enabled", If(enabled, "1", "0"), inifile)
        End If

        UpdateGlobeMapMenuVisual()

        If syncWindow Then
            SyncGlobeMapWindowToEnabledState()
        End If
    End Sub

    Private Sub SyncTickerWindowToEnabledState()
        If TickerEnabled Then
            ShowTickerForm()
        Else
            CloseTickerForm()
        End If
    End Sub

    Private Sub SyncGlobeMapWindowToEnabledState()
        If GlobeMapEnabled Then
            ShowGlobeMap()
        Else
            CloseGlobeMap()
        End If
    End Sub

    Private Sub UpdateTickerMenuVisual()
        If TSMenuItemTicker IsNot Nothing Then
            TSMenuItemTicker.Checked = TickerEnabled
            ' The checked state and background color both follow the flag: CadetBlue when enabled,
            ' a dark slate color when disabled.
            TSMenuItemTicker.BackColor = If(TickerEnabled, Color.CadetBlue, Color.FromArgb(50, 65, 75))
        End If
    End Sub

    Private Sub UpdateGlobeMapMenuVisual()
        If TSMenuItemGlobeMap IsNot Nothing Then
            TSMenuItemGlobeMap.Checked = GlobeMapEnabled
            TSMenuItemGlobeMap.BackColor = If(GlobeMapEnabled, Color.CadetBlue, Color.FromArgb(50, 65, 75))
        End If
    End Sub

    ''' <summary>
    ''' Builds ticker entries from the grid rows in display order, skipping the new-row placeholder,
    ''' hidden rows and rows without a dx value.
    ''' </summary>
    Public Function GetVisibleTickerEntries() As List(Of TickerEntry)
        Dim entries As New List(Of TickerEntry)()

        For Each row As DataGridViewRow In DataGridViewSpots.Rows
            ' Skip die Zeile zum Hinzufügen / unsichtbare Zeilen
            If row.IsNewRow OrElse Not row.Visible Then
                Continue For
            End If

            Dim dx = Convert.ToString(row.Cells("dx").Value).Trim()
            If String.IsNullOrWhiteSpace(dx) Then
                Continue For
            End If

            Dim country As String = Convert.ToString(row.Cells("dxcountry").Value).Trim()
            Dim frequency As String = ""

            ' Frequenz
            If row.Cells("freq").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("freq").Value) Then
                ' The cell value is cast straight to Double and printed with a dot decimal
                ' separator, so 14074 becomes "14074.00 kHz" in every culture.
                Dim freqKHz As Double = CType(row.Cells("freq").Value, Double)
                frequency = freqKHz.ToString("0.00", CultureInfo.InvariantCulture) & " kHz"
            End If

            ' Mode
            Dim modeText = Convert.ToString(row.Cells("mode").Value).Trim()

            Dim spotterText = Convert.ToString(row.Cells("spotter").Value).Trim()

            Dim timeText = ""
            If row.Cells("time").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("time").Value) Then
                Dim utcTime As DateTime = CType(row.Cells("time").Value, DateTime)
                ' ToUniversalTime leaves a Utc value unchanged but treats Local and Unspecified
                ' values as local time and shifts them.
                timeText = utcTime.ToUniversalTime().ToString("HH:mm") & "Z"
            End If

            ' Empty parts are left out, so a full entry reads like "<dx>  14074.00 kHz  FT8  de
            ' <spotter>  12:34Z", with two spaces between parts.
            Dim parts As New List(Of String) From {dx}
            If frequency <> "" Then parts.Add(frequency)
            If modeText <> "" Then parts.Add(modeText)
            If spotterText <> "" Then parts.Add("de " & spotterText)
            If timeText <> "" Then parts.Add(timeText)

            Dim displayText = String.Join("  ", parts)

            Dim entry As New TickerEntry() With {
            .Callsign = dx,
            .Country = country,
            .Text = displayText,
            .FlagImage = GetTickerFlagImageForCountry(country)
        }

            entries.Add(entry)
        Next

        Return entries
    End Function

End Class
