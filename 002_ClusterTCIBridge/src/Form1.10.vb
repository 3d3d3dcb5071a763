' Batches cluster status and spot updates that arrive from background threads into passes on the
' UI thread, and trims old spots and console lines. Status snapshots are drained from a locked
' queue and applied to telnetStatusList. Only the affected cluster grid rows are repainted, and
' then the tray icon is set. Spot entries are queued under a second lock, and a timer moves them
' into spotTable one chunk per tick, restarting itself while entries remain. Callsign color rules
' are read from an XML file and reloaded only when its hash changes; GetColorForCallsign returns
' the first rule whose exact or wildcard test hits the callsign, comment or country code.
Imports System.Data.SQLite
Imports System.IO
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports System.Security
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Xml
Imports clsJTAlert.JSON
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports One_Sgp4

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Collects pending grid updates to keep post volume low while clusters push status rapidly

    Private Sub FlushPendingClusterStatusUpdates()
        ' The stopwatch covers the whole pass, including the early returns, and the Finally block
        ' logs the EXIT duration on every exit path.
        Dim sw As Stopwatch = Stopwatch.StartNew()

        Try
            ' Without a window handle the grid and the tray are not touched, and the queued
            ' snapshots stay in place for a later flush.
            If Me.IsDisposed OrElse Me.IsHandleCreated = False Then Return

            ' Phase tracking helps narrow down exact hang points.
            SetUiPhase("FlushPendingClusterStatusUpdates:enter")
            Logger.WriteDebug("Form1 - FlushPendingClusterStatusUpdates ENTER", LogLevel.DebugLevel)

            ' Drain the queue under the lock so async status updates can keep collapsing into one UI pass without touching controls off-thread.
            Dim pendingSnapshots As List(Of ClusterStatusSnapshot)
            SyncLock pendingClusterStatusLock
                ' An empty queue means an earlier flush already drained it; the Return inside
                ' SyncLock releases the lock and still runs the Finally logging.
                If pendingClusterStatusUpdates.Count = 0 Then
                    Return
                End If

                ' Copying the values and clearing them inside the lock gives this pass its own
                ' list, so snapshots added while the grid is being updated wait for the next
                ' flush.
                pendingSnapshots = pendingClusterStatusUpdates.Values.ToList()
                pendingClusterStatusUpdates.Clear()
            End SyncLock

            ' A HashSet keeps each row index once, so a row is invalidated at most once per pass.
            Dim affectedRows As New HashSet(Of Integer)

            SetUiPhase($"FlushPendingClusterStatusUpdates:applySnapshots count={pendingSnapshots.Count}")

            For Each snapshot As ClusterStatusSnapshot In pendingSnapshots

                SetUiPhase($"FlushPendingClusterStatusUpdates:findStatus id={snapshot.Id}")
                ' Linear search by Id, which BuildClusterStatusList takes from TelnetNumber; a
                ' snapshot whose Id has no entry there is logged and dropped.
                Dim clusterStatus As TelnetStatusInfo = telnetStatusList.FirstOrDefault(Function(s) s.Id = snapshot.Id)
                If clusterStatus Is Nothing Then
                    Logger.WriteDebug("Form1 - FlushPendingClusterStatusUpdates: no statusentry for id " & snapshot.Id & " found", LogLevel.Warn)
                    Continue For
                End If

                ' These objects are the rows' DataBoundItem (see FindClusterRowIndexById), so
                ' changing them and invalidating the row is enough for the grid to show the new
                ' values.
                clusterStatus.SpotCount = snapshot.SpotCount
                clusterStatus.StatusTxt = snapshot.StatusTxt
                clusterStatus.Status = snapshot.Status

                SetUiPhase($"FlushPendingClusterStatusUpdates:findRow id={snapshot.Id}")
                Dim rowIndex As Integer = FindClusterRowIndexById(snapshot.Id)
                ' A cluster with no grid row (index -1) still has its status updated; it just
                ' needs no repaint.
                If rowIndex >= 0 Then
                    affectedRows.Add(rowIndex)
                End If
            Next

            Dim gridRefreshSw As Stopwatch = Stopwatch.StartNew()
            SetUiPhase($"FlushPendingClusterStatusUpdates:gridInvalidate rows={affectedRows.Count}")
            If Not DataGridViewCluster.IsDisposed Then
                For Each rowIndex As Integer In affectedRows
                    ' The bounds check guards against the grid holding fewer rows than when the
                    ' index was looked up.
                    If rowIndex >= 0 AndAlso rowIndex < DataGridViewCluster.RowCount Then
                        SetUiPhase($"FlushPendingClusterStatusUpdates:invalidateRow row={rowIndex}")
                        DataGridViewCluster.InvalidateRow(rowIndex)
                    End If
                Next
            End If
            gridRefreshSw.Stop()
            ' If row invalidation reaches this point, the hang is outside DataGridView row repainting; if not, formatting/paint got slower.
            If gridRefreshSw.ElapsedMilliseconds > 150 Then
                Logger.WriteDebug(String.Format("Form1 - FlushPendingClusterStatusUpdates: cluster grid refresh took {0} ms for {1} updates", gridRefreshSw.ElapsedMilliseconds, pendingSnapshots.Count), LogLevel.Warn)
            End If

            SetUiPhase("FlushPendingClusterStatusUpdates:trayIcon")
            ' The tray shows online as long as at least one cluster has Status 1; for example,
            ' statuses 0, 1, 0 give the online icon and all 0 give the offline icon.
            If telnetStatusList.Any(Function(s) s.Status = 1) Then
                Logger.WriteDebug(String.Concat("Form1 - FlushPendingClusterStatusUpdates", " setting tray icon ONLINE"), LogLevel.DebugLevel)
                tray.Icon = My.Resources.cluster_tci_bridge_online
            Else
                Logger.WriteDebug(String.Concat("Form1 - FlushPendingClusterStatusUpdates", " setting tray icon OFFLINE"), LogLevel.DebugLevel)
                tray.Icon = My.Resources.cluster_tci_bridge_offline
            End If

            sw.Stop()
            If sw.ElapsedMilliseconds > 200 Then
                Logger.WriteDebug(String.Format("Form1 - FlushPendingClusterStatusUpdates: total took {0} ms for {1} updates", sw.ElapsedMilliseconds, pendingSnapshots.Count), LogLevel.Warn)
            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown; snapshots already drained from the queue are not
            ' requeued.
            Logger.WriteDebug(String.Concat("Form1 - FlushPendingClusterStatusUpdates - ERROR: ", ex.Message), LogLevel.Info)
        Finally
            sw.Stop()
            Logger.WriteDebug(String.Concat("Form1 - FlushPendingClusterStatusUpdates EXIT durationMs=", sw.ElapsedMilliseconds), LogLevel.DebugLevel)
        End Try

    End Sub
    ''' <summary>
    ''' Accepts spot rows from any thread. Each Object() uses the 22-slot layout that
    ''' AddPendingEntriesToSpotTable reads, and is appended to pendingSpotEntries under its lock;
    ''' the table work happens later on the UI thread.
    ''' </summary>
    Public Sub EnqueueSpotEntries(entries As List(Of Object()))
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try

            ' Nothing or an empty list returns before any lock or timer work.
            If entries Is Nothing OrElse entries.Count = 0 Then Return

            SetUiPhase($"EnqueueSpotEntries:enter count={entries.Count}")
            Logger.WriteDebug(String.Format("Form1 - EnqueueSpotEntries ENTER count={0}", entries.Count), LogLevel.DebugLevel)

            SyncLock pendingSpotEntriesLock
                pendingSpotEntries.AddRange(entries)
            End SyncLock

            ' The flush timer is only started from the UI thread; background callers post the
            ' start request there instead.
            If IsUiThread Then
                SetUiPhase($"EnqueueSpotEntries:ensuretimer count={entries.Count}")
                EnsureSpotTableFlushTimerRunning()
            Else
                SetUiPhase($"EnqueueSpotEntries:post-ui count={entries.Count}")
                PostToUi(Sub()
                             EnsureSpotTableFlushTimerRunning()
                         End Sub)
            End If

        Catch ex As Exception
            Logger.WriteDebug(String.Concat("Form1 - EnqueueSpotEntries - ERROR: ", ex.Message), LogLevel.Info)
        Finally
            sw.Stop()
            Logger.WriteDebug(String.Format("Form1 - EnqueueSpotEntries EXIT durationMs={0}", sw.ElapsedMilliseconds), LogLevel.DebugLevel)
        End Try

    End Sub

    ''' <summary>
    ''' Starting is idempotent, so many enqueues while the timer is already running arm it once, and
    ''' entries keep collecting until the next tick.
    ''' </summary>
    Private Sub EnsureSpotTableFlushTimerRunning()
        If Me.IsDisposed OrElse Me.IsHandleCreated = False Then Return
        If spotTableFlushTimer.Enabled = True Then Return
        spotTableFlushTimer.Start()
    End Sub

    Private Sub spotTableFlushTimer_Tick(sender As Object, e As EventArgs) Handles spotTableFlushTimer.Tick

        ' Stopping first makes each tick handle one chunk. FlushPendingSpotEntries re-arms the
        ' timer only while entries remain, which leaves one timer interval between chunks.
        spotTableFlushTimer.Stop()

        FlushPendingSpotEntries()

    End Sub

    ''' <summary>
    ''' Moves at most SpotTableFlushChunkSize entries from the front of the queue into spotTable per
    ''' call. For example, with 250 entries queued and a chunk size of 100, three ticks add 100, 100
    ''' and 50 rows.
    ''' </summary>
    Private Sub FlushPendingSpotEntries()
        Dim sw As Stopwatch = Stopwatch.StartNew()

        Try
            If Me.IsDisposed OrElse Me.IsHandleCreated = False Then Return

            SetUiPhase("FlushPendingSpotEntries:enter")
            Logger.WriteDebug("Form1 - FlushPendingSpotEntries ENTER", LogLevel.DebugLevel)

            Dim flushEntries As List(Of Object())
            Dim hasMorePending As Boolean
            SyncLock pendingSpotEntriesLock
                If pendingSpotEntries.Count = 0 Then Return

                Dim chunkSize As Integer = Math.Min(SpotTableFlushChunkSize, pendingSpotEntries.Count)
                flushEntries = pendingSpotEntries.Take(chunkSize).ToList()
                ' RemoveRange from index 0 matches the Take, so entries leave the queue in the
                ' order they were enqueued.
                pendingSpotEntries.RemoveRange(0, chunkSize)
                ' hasMorePending is read inside the lock; entries enqueued after this point arm
                ' the timer again through EnsureSpotTableFlushTimerRunning.
                hasMorePending = pendingSpotEntries.Count > 0
            End SyncLock

            SetUiPhase($"FlushPendingSpotEntries:AddPendingEntriesToSpotTable count={flushEntries.Count}")
            AddPendingEntriesToSpotTable(flushEntries)
            SetUiPhase($"FlushPendingSpotEntries:UpdateSpotCache count={flushEntries.Count}")
            ' UpdateSpotCache runs after the insert, so the cache includes the rows just added.
            UpdateSpotCache()

            ' Re-arming only while entries remain ends the chain of chunks once the queue is
            ' empty.
            If hasMorePending = True AndAlso Me.IsDisposed = False AndAlso Me.IsHandleCreated Then
                spotTableFlushTimer.Start()
            End If

            sw.Stop()
            If sw.ElapsedMilliseconds > 200 Then
                Logger.WriteDebug(String.Format("Form1 - FlushPendingSpotEntries: processed {0} spots in {1} ms (hasMorePending={2})", flushEntries.Count, sw.ElapsedMilliseconds, hasMorePending), LogLevel.Warn)
            End If

            ' The label is updated after the stopwatch stopped, so its cost is not part of the
            ' slow-flush warning.
            UpdateSpotTableCountLabel()

        Catch ex As Exception
            Logger.WriteDebug(String.Concat("Form1 - FlushPendingSpotEntries - ERROR: ", ex.Message), LogLevel.Info)
        Finally
            sw.Stop()
            Logger.WriteDebug(String.Format("Form1 - FlushPendingSpotEntries EXIT durationMs={0}", sw.ElapsedMilliseconds), LogLevel.DebugLevel)
        End Try
    End Sub


    ''' <summary>
    ''' Copies each entry into a new spotTable row by fixed position, from index 0 (dx) to index 21
    ''' (sortsequence). The flag image is the only derived column, looked up from the country at
    ''' index 1. Afterwards the grid's sort is reapplied, and the grid optionally scrolls.
    ''' </summary>
    Private Sub AddPendingEntriesToSpotTable(entries As List(Of Object()))

        Dim sw As Stopwatch = Stopwatch.StartNew()

        SetUiPhase($"AddPendingEntriesToSpotTable:begin count={If(entries IsNot Nothing, entries.Count, 0)}")
        Logger.WriteDebug(String.Format("Form1 - AddPendingEntriesToSpotTable ENTER count={0}", If(entries IsNot Nothing, entries.Count, 0)), LogLevel.DebugLevel)

        spotTable.BeginLoadData() ' Disable live binding during bulk update
        For Each spotInfo In entries
            Dim newRow As DataRow = spotTable.NewRow()

            newRow("dx") = spotInfo(0)
            newRow("dxfflag") = GetFlagImageForCountry(spotInfo(1))
            newRow("dxcountry") = spotInfo(1)
            newRow("freq") = spotInfo(2)
            newRow("mode") = spotInfo(3)
            newRow("band") = spotInfo(4)
            newRow("time") = spotInfo(5)
            newRow("spotter") = spotInfo(6)
            newRow("comment") = spotInfo(7)
            newRow("ownspot") = spotInfo(8)
            newRow("send2tci") = spotInfo(9)
            newRow("rgbBGColor") = spotInfo(10)
            newRow("rgbFGColor") = spotInfo(11)
            newRow("country") = spotInfo(12)
            newRow("continent") = spotInfo(13)
            newRow("timestamp") = spotInfo(14)
            newRow("latitude") = spotInfo(15)
            newRow("longitude") = spotInfo(16)
            newRow("dxcontinent") = spotInfo(17)
            newRow("adifstate") = spotInfo(18)
            newRow("modegroup") = spotInfo(19)
            newRow("qsluser") = spotInfo(20)
            newRow("sortsequence") = spotInfo(21)

            ' Store the row in the table
            spotTable.Rows.Add(newRow)
        Next
        spotTable.EndLoadData() ' Enable live binding again

        ' retain sort and scroll
        SetUiPhase("AddPendingEntriesToSpotTable:sort")
        ' Rebuilding the view's sort string keeps the user's column sort after new rows arrive.
        ' For example, a grid sorted descending on a column bound to freq gives "freq DESC,
        ' sortsequence DESC", so rows with equal frequency stay ordered by sequence in the same
        ' direction.
        Dim sortedColumn As DataGridViewColumn = DataGridViewSpots.SortedColumn
        If sortedColumn IsNot Nothing Then
            Dim sortDirection As String = If(DataGridViewSpots.SortOrder = SortOrder.Ascending, "ASC", "DESC")
            Dim desiredSort As String = String.Format("{0} {1}, sortsequence {2}", sortedColumn.DataPropertyName, sortDirection, sortDirection)
            ' Sort is assigned only when it changed, so the view is not re-sorted with an
            ' identical string on every chunk.
            If spotTable.DefaultView.Sort <> desiredSort Then
                spotTable.DefaultView.Sort = desiredSort
            End If
            ' The header glyph is set explicitly to match the direction written into the sort
            ' string.
            If sortDirection = "ASC" Then
                sortedColumn.HeaderCell.SortGlyphDirection = SortOrder.Ascending
            ElseIf sortDirection = "DESC" Then
                sortedColumn.HeaderCell.SortGlyphDirection = SortOrder.Descending
            End If
        End If

        ' BeginInvoke queues the scroll to run after this method returns, once the grid has taken
        ' in the new rows.
        If SpotGridAutoScroll = True Then
            SetUiPhase("AddPendingEntriesToSpotTable:begininvokeScroll")
            BeginInvoke(New MethodInvoker(Sub()
                                              SetUiPhase("AddPendingEntriesToSpotTable:scroll")
                                              ' scrollFromCode marks the scroll as programmatic
                                              ' while it runs; the Finally clears it even when
                                              ' setting the position throws.
                                              scrollFromCode = True
                                              Try
                                                  If DataGridViewSpots.Rows.Count > 0 Then
                                                      ' The target is the top row in a descending sort and
                                                      ' the last row otherwise; for example, 40 rows
                                                      ' sorted ascending give index 39.
                                                      Dim maxIndex As Integer = If(DataGridViewSpots.SortOrder = SortOrder.Descending, 0, DataGridViewSpots.Rows.Count - 1)

                                                      If maxIndex >= 0 AndAlso maxIndex < DataGridViewSpots.Rows.Count Then
                                                          Try
                                                              ' An InvalidOperationException from this setter only
                                                              ' logs a warning, and the scroll is skipped.
                                                              DataGridViewSpots.FirstDisplayedScrollingRowIndex = maxIndex
                                                          Catch ex As InvalidOperationException
                                                              Logger.WriteDebug("Scroll skipped: " & ex.Message, LogLevel.Warn)
                                                          End Try
                                                      End If
                                                  End If
                                              Finally
                                                  scrollFromCode = False
                                              End Try
                                          End Sub))
        End If

        sw.Stop()
        Logger.WriteDebug(String.Format("Form1 - AddPendingEntriesToSpotTable EXIT durationMs={0} count={1}", sw.ElapsedMilliseconds, If(entries IsNot Nothing, entries.Count, 0)), LogLevel.DebugLevel)

    End Sub

    ''' <summary>
    ''' Linear scan that compares the Id of each row's bound TelnetStatusInfo. It returns the first
    ''' matching index, and -1 when the grid is missing or disposed or no row matches.
    ''' </summary>
    Private Function FindClusterRowIndexById(clusterId As Integer) As Integer

        If DataGridViewCluster Is Nothing OrElse DataGridViewCluster.IsDisposed Then Return -1

        For Each row As DataGridViewRow In DataGridViewCluster.Rows
            Dim statusInfo As TelnetStatusInfo = TryCast(row.DataBoundItem, TelnetStatusInfo)
            If statusInfo IsNot Nothing AndAlso statusInfo.Id = clusterId Then
                Return row.Index
            End If
        Next

        Return -1

    End Function


    ''' <summary>
    ''' Rebuilds telnetStatusList from clusters, one status object per cluster in the same order,
    ''' copying the current counters and status. Id is set from TelnetNumber, the key that
    ''' FlushPendingClusterStatusUpdates uses to match snapshots.
    ''' </summary>
    Private Sub BuildClusterStatusList()

        telnetStatusList.Clear()

        Dim telnetStatus As TelnetStatusInfo

        For Each cluster As TelnetCluster In clusters
            telnetStatus = New TelnetStatusInfo()
            telnetStatus.Id = cluster.TelnetNumber
            telnetStatus.Host = cluster.TelnetHost
            telnetStatus.Port = cluster.TelnetPort
            telnetStatus.User = cluster.TelnetUser
            telnetStatus.SpotCount = cluster.SpotCount
            telnetStatus.StatusTxt = cluster.TelnetStatusTxt
            telnetStatus.Status = cluster.TelnetStatus
            telnetStatusList.Add(telnetStatus)
        Next

    End Sub

    Private Sub OBSOLETE_UpdateDataGridViewClusters()
        DataGridViewCluster.Rows.Clear()

        For Each info As TelnetStatusInfo In telnetStatusList
            DataGridViewCluster.Rows.Add(info.Id, info.Host, info.Port, info.User, info.SpotCount, info.StatusTxt, info.Status)
        Next

        ' Optional: Größe anpassen oder Spaltenbreiten automatisch anpassen
        DataGridViewCluster.AutoResizeColumns()

        DataGridViewCluster.Columns("StatusTxt").Width = 98

    End Sub

    ''' <summary>
    ''' Trims rtCluster to its last 200 lines and turns auto-scroll back on. When called off the
    ''' control's thread, it reposts itself with BeginInvoke and returns, so the body runs on that
    ''' thread.
    ''' </summary>
    Private Sub RemoveOldRichTextEntries()
        If rtCluster.InvokeRequired Then
            rtCluster.BeginInvoke(New MethodInvoker(AddressOf RemoveOldRichTextEntries))
            Return
        End If

        Dim lines As String() = rtCluster.Lines

        Dim maxLines As Integer = 200

        If lines.Length > maxLines Then
            ' Only keep the last 200 lines
            Dim newLines As String() = lines.Skip(lines.Length - maxLines).ToArray()
            ' With 250 lines, Skip(50) keeps the newest 200; assigning Lines replaces the whole
            ' text at once.
            rtCluster.Lines = newLines
        End If

        ' userScrollingRTB is reset before AutoScrollRTOn, so every trim ends with auto-scroll
        ' switched on.
        userScrollingRTB = False

        AutoScrollRTOn()

    End Sub
    ''' <summary>
    ''' Prunes spotTable in two steps: first rows older than MaxSpotAge minutes, then a hard cap of
    ''' 200 rows. The spot cache is refreshed afterwards, but only when no exception occurred.
    ''' </summary>
    Private Sub RemoveOldRowsFromDataTable()
        Try
            Dim maxAgeMinutes As Integer = MaxSpotAge
            ' For example, a MaxSpotAge of 30 at 12:00 UTC gives a cutoff of 11:30 UTC; a row
            ' timed 11:29 is removed and one timed 11:30 is kept.
            Dim cutoffTimeUtc As DateTime = DateTime.UtcNow.AddMinutes(-maxAgeMinutes)

            ' A MaxSpotAge of zero or less turns age pruning off, and only the row cap below
            ' applies.
            If maxAgeMinutes > 0 Then
                Dim rowsToRemove As New List(Of DataRow)()

                For Each row As DataRow In spotTable.Rows
                    ' The time value is treated as UTC: a Local or Unspecified kind is relabelled
                    ' as UTC without shifting its clock value.
                    Dim rowTime As DateTime = CDate(row("time"))
                    If rowTime.Kind <> DateTimeKind.Utc Then
                        rowTime = DateTime.SpecifyKind(rowTime, DateTimeKind.Utc)
                    End If

                    ' Compare UTC timestamps so DST transitions cannot age rows twice or once too often per hour.
                    If rowTime < cutoffTimeUtc Then
                        ' Rows are collected first and removed in a second loop, because removing
                        ' from spotTable.Rows while enumerating it would throw.
                        rowsToRemove.Add(row)
                    End If
                Next

                For Each rowToRemove As DataRow In rowsToRemove
                    spotTable.Rows.Remove(rowToRemove)
                Next
            End If

            ' A hard safety cap on the number of rows still applies.
            Dim maxRows As Integer = 200
            While spotTable.Rows.Count > maxRows
                ' RemoveAt(0) drops rows in the table's own row order, not in the grid's sort
                ' order; with 205 rows, the first five in the collection go.
                spotTable.Rows.RemoveAt(0)
            End While

            UpdateSpotCache()

        Catch ex As Exception
            Logger.WriteDebug($"RemoveOldRowsFromDataTable() error: {ex.Message}", LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Loads callsign color rules from colorconfigcallsign.xml in the application folder into
    ''' CallsignColors. The file's hash is compared with the hash of the last successful load, so
    ''' the list and the settings grid are rebuilt only when the file content changed.
    ''' </summary>
    Public Sub readCallsignColorsFromXml()

        Dim filePath As String = Path.Combine(Application.StartupPath, "colorconfigcallsign.xml")

        If File.Exists(filePath) = False Then

            ' A missing file clears all rules and the stored hash, so the file is read again once it is back.
            CallsignColors.Clear()
            CallsignColorXMLLoadedHash = Nothing

            Return

        End If

        Dim actualCallsignColorXMLHash = helper.ComputeFileHash(filePath)

        ' CallsignColorXMLLoadedHash is set only after a successful read, so after a failed read
        ' the next call tries again.
        If CallsignColorXMLLoadedHash <> actualCallsignColorXMLHash Then

            Try

                Using reader As XmlReader = XmlReader.Create(filePath)

                    ' The list is rebuilt from every Entry in document order; this order matters
                    ' because GetColorForCallsign takes the first rule that matches.
                    CallsignColors.Clear()

                    While reader.Read()
                        If reader.NodeType = XmlNodeType.Element AndAlso reader.Name = "Entry" Then
                            ' Variablen initialisieren
                            Dim callSignOrComment As String = String.Empty
                            Dim search As String = String.Empty
                            Dim exact As Boolean = False
                            Dim colorValue As Integer = 0
                            Dim textColorValue As String = ""
                            Dim udpOut As Boolean = False
                            Dim tts As Boolean = False
                            Dim hide As Boolean = False
                            Dim id As String = ""

                            ' Lese Elemente innerhalb von <Entry>
                            reader.Read()
                            While Not reader.EOF
                                If reader.NodeType = XmlNodeType.Element Then
                                    Select Case reader.Name
                                        Case "CallsignOrComment"
                                            callSignOrComment = reader.ReadElementContentAsString()
                                        Case "Search"
                                            search = reader.ReadElementContentAsString()
                                        Case "Exact"
                                            ' Boolean elements take XML Schema values such as
                                            ' true, false, 1 or 0; any other text throws and ends
                                            ' up in the Catch below.
                                            exact = reader.ReadElementContentAsBoolean()
                                        Case "ColorValue"
                                            colorValue = reader.ReadElementContentAsInt()
                                        Case "TextColorValue"
                                            textColorValue = reader.ReadElementContentAsString()
                                        Case "UDPOut"
                                            udpOut = reader.ReadElementContentAsBoolean()
                                        Case "TTS"
                                            tts = reader.ReadElementContentAsBoolean()
                                        Case "Hide"
                                            hide = reader.ReadElementContentAsBoolean()
                                        Case "ID"
                                            id = reader.ReadElementContentAsString()
                                        Case Else
                                            ' An unknown element is only stepped into, not
                                            ' skipped; its text and end tag are then passed over
                                            ' by the non-element branch.
                                            reader.Read()
                                    End Select
                                Else
                                    ' Ende von <Entry> erreicht?
                                    If reader.NodeType = XmlNodeType.EndElement AndAlso reader.Name = "Entry" Then
                                        ' Leaving at the Entry end tag returns to the outer loop,
                                        ' which goes on scanning for the next Entry.
                                        Exit While
                                    End If
                                    reader.Read()
                                End If
                            End While


                            ' Neues Objekt erzeugen und zur Liste hinzufügen
                            Dim newEntry As New CallsignColorData(callSignOrComment, search, exact, colorValue, udpOut, hide, id)

                            ' TextColorValue and TTS are not constructor parameters, so they are
                            ' set on the new object.
                            newEntry.TextColorValue = textColorValue
                            newEntry.TTS = tts

                            CallsignColors.Add(newEntry)
                        End If
                    End While

                End Using

                CallsignColorXMLLoadedHash = helper.ComputeFileHash(filePath)
                settingsForm.LoadCallsignColorDataIntoGrid()
            Catch ex As Exception
                ' On any read or parse error, the splash screen is closed and the error text is
                ' shown in a message box; the stored hash keeps its old value.
                SplashScreen1.Close()
                MsgBox("Fehler beim Laden der Daten: " & ex.Message)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Returns (background color, text color, UDPOut, TTS, Hide, ID) from the first matching rule
    ''' in CallsignColors, or Nothing. Exact rules compare their text, ignoring case, with the
    ''' country code, the callsign or the comment; other rules use MatchesWithWildcard on the
    ''' callsign or the comment. For example, an exact rule "DE" matches a spot whose country
    ''' resolves to DE, and a non-exact rule "DL*" matches callsign dl1abc.
    ''' </summary>
    Public Function GetColorForCallsign(callSign As String, comment As String, country As String) As (Integer?, Integer?, Boolean, Boolean, Boolean, String)?

        Dim entry As CallsignColorData = CallsignColors.FirstOrDefault(Function(e)
                                                                           Dim callsignComment As String = e.CallsignOrComment
                                                                           Return (e.Exact = True AndAlso (String.Equals(countryToAbbreviation(country), callsignComment, StringComparison.OrdinalIgnoreCase) OrElse
                                                                                                        String.Equals(callSign, callsignComment, StringComparison.OrdinalIgnoreCase) OrElse
                                                                                                        String.Equals(comment, callsignComment, StringComparison.OrdinalIgnoreCase))) OrElse
                                                                           (e.Exact = False AndAlso (
                                                                                (Not String.IsNullOrWhiteSpace(callSign) AndAlso MatchesWithWildcard(callsignComment, callSign)) OrElse
                                                                                (Not String.IsNullOrWhiteSpace(comment) AndAlso MatchesWithWildcard(callsignComment, comment)))
                                                                            )
                                                                       End Function)

        If entry IsNot Nothing Then
            ' Assign color based on the entry found
            Dim textColorConverted As Integer? = Nothing
            Dim colorConvert As Integer
            ' The text color stays Nothing when the stored value is empty or not an integer; for
            ' example, "-16777216" parses and "red" gives Nothing. The background color is
            ' returned as stored.
            If Not String.IsNullOrEmpty(entry.TextColorValue) AndAlso Integer.TryParse(entry.TextColorValue, colorConvert) Then
                textColorConverted = colorConvert
            End If
            Return (entry.ColorValue, textColorConverted, entry.UDPOut, entry.TTS, entry.Hide, entry.ID)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Country code (ISO style, upper case, e.g. "DE") of a CTY country name from the flag map, or
    ''' "" when unknown. Has its own resolver because the telnet threads call it.
    ''' </summary>
    Private ReadOnly abbreviationResolver As New Lazy(Of CountryFlagResolver)(Function() New CountryFlagResolver(Application.StartupPath))
    ''' <summary>
    ''' Locking on the Lazy makes callers use the resolver one thread at a time; the resolver is
    ''' created on first use. A Nothing code becomes "" before upper-casing.
    ''' </summary>
    Private Function countryToAbbreviation(country As String) As String
        SyncLock abbreviationResolver
            Return If(abbreviationResolver.Value.DebugGetFlagCodeForCountry(country), "").ToUpperInvariant()
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns False for a blank pattern or text. A pattern containing * or ? must match the whole
    ''' text: "DL*" becomes ^DL.*$ and matches "DL1ABC" but not "ODL1", and "K?ABC" matches "K1ABC".
    ''' Without wildcards the test is a case-insensitive substring search, so "DL" also matches
    ''' "ODL1".
    ''' </summary>
    Private Function MatchesWithWildcard(pattern As String, text As String) As Boolean
        If String.IsNullOrWhiteSpace(pattern) OrElse String.IsNullOrWhiteSpace(text) Then Return False

        If pattern.Contains("*") OrElse pattern.Contains("?") Then
            ' Regex.Escape turns * and ? into \* and \? first, so only those two become wildcards,
            ' and other regex characters such as . match literally.
            Dim regexPattern As String = "^" & Regex.Escape(pattern) _
                                          .Replace("\*", ".*") _
                                          .Replace("\?", ".") & "$"
            Dim wildcardRegex As New Regex(regexPattern, RegexOptions.IgnoreCase)
            Return wildcardRegex.IsMatch(text)
        Else
            ' loose search: Callsign enthält Pattern
            Return text.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0
        End If
    End Function


    Public Function OLDOLDOLDGetColorForCallsign(callSign As String, comment As String) As Integer?
        Dim entry As CallsignColorData = CallsignColors.FirstOrDefault(Function(e) e.Exact = True AndAlso (String.Equals(callSign, e.CallsignOrComment, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(comment, e.CallsignOrComment, StringComparison.OrdinalIgnoreCase)) OrElse
                                                                              e.Exact = False AndAlso (e.CallsignOrComment.IndexOf(callSign, StringComparison.OrdinalIgnoreCase) >= 0 OrElse e.CallsignOrComment.IndexOf(comment, StringComparison.OrdinalIgnoreCase) >= 0))

        If entry IsNot Nothing Then
            ' Assign color based on the entry found
            Return entry.ColorValue
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' True when any ignoreSpotBandMode entry has both the same band and the same mode, ignoring
    ''' case; And evaluates both comparisons. For example, an entry 20m/FT8 ignores "20M","ft8" but
    ''' not "20m","CW".
    ''' </summary>
    Public Function IsIgnoredSpot(band As String, mode As String) As Boolean

        Return ignoreSpotBandMode.Any(Function(e) String.Equals(band, e.Band, StringComparison.OrdinalIgnoreCase) And String.Equals(mode, e.Mode, StringComparison.OrdinalIgnoreCase))

    End Function


End Class
