' Builds and caches the map's overlay bitmaps and holds the shared propagation settings that
' control them. UpdatePropagationCacheAsync renders a propagation bitmap for one band and mode
' group, either on the calling thread (web) or on the thread pool (desktop). It swaps the bitmap
' into a dictionary under propagationLock and, for desktop, queues one repaint.
' EnsureAuroraOverlayLoaded refreshes the aurora overlay in the background when it is missing or
' older than five minutes, then repaints. Each builder guards itself with an Interlocked flag that
' is cleared in a Finally block, so a failed build does not block later ones.
Imports System.Data.SQLite
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports GMap.NET.MapProviders
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Math
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Partial Public Class Map
    Inherits System.Windows.Forms.Form

#Region "Members"

    ''' <summary>
    ''' Rebuilds the cached propagation bitmap for one (band, modegroup) pair and records its build
    ''' time; overlapping calls are dropped rather than queued.
    ''' </summary>
    Public Async Function UpdatePropagationCacheAsync(minutesBack As Integer, band As String, modegroup As String, width As Integer, Optional forWeb As Boolean = False) As Task
        ' Exchange sets the flag and returns its previous value, so only the caller that saw 0
        ' proceeds. This Return sits before the Try, so a skipped call does not clear the flag the
        ' running build still owns.
        If Interlocked.Exchange(propagationBuildRunning, 1) = 1 Then
            Logger.WriteDebug("UpdatePropagationCacheAsync skipped (already running)", LogLevel.DebugLevel)
            Return
        End If

        Try
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:enter band={band} mode={modegroup} width={width} forWeb={forWeb}")
            If Not Form1.IsDisposed Then Form1.RecordUiSubsystemActivityExternal("MAP", $"enter band={band} mode={modegroup} width={width} forWeb={forWeb}")

            Logger.WriteDebug("Map - UpdatePropagationCacheAsync() Start", LogLevel.DebugLevel)
            Logger.WriteDebug($"UpdatePropagationCacheAsync running ThreadID={Thread.CurrentThread.ManagedThreadId}", LogLevel.DebugLevel)

            ' Checked before the forWeb test, so this switch stops both desktop and web builds.
            If Form1.PropagationDisabled Then
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:UpdatePropagationCacheAsync:disabled")
                Logger.WriteDebug("Map - UpdatePropagationCacheAsync() Propagation disabled via settings => Exit", LogLevel.DebugLevel)
                Return
            End If

            ' PropEnabled only gates desktop builds; a web request still renders when the map
            ' overlay is switched off.
            If Not PropagationGlobals.CurrentSettings.PropEnabled AndAlso Not forWeb Then
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal("Map:UpdatePropagationCacheAsync:notEnabled")
                Logger.WriteDebug("Map - UpdatePropagationCacheAsync() Propagation not enabled => Exit", LogLevel.DebugLevel)
                Return
            End If

            ' A value tuple compares by its components, so with the defaults the key ("20 M",
            ' "PHONE") finds the same dictionary entry on every call.
            Dim key = (band, modegroup)
            Logger.WriteDebug($"Map - UpdatePropagationCacheAsync() band={band} modegroup={modegroup} width={width}. Start processing", LogLevel.DebugLevel)

            Dim sw As Stopwatch = Stopwatch.StartNew()

            ' Disable button only for Desktop (forWeb=False). 
            ' For Web requests, we never touch the UI button.
            If Not forWeb AndAlso IsHandleCreated AndAlso Not IsDisposed Then
                ' No btnShowPropMap exists on this form: BeginInvoke(Sub() btnShowPropMap.Enabled = False)
            End If

            ' BUILD BITMAP
            Dim newBitmap As Bitmap = Nothing

            If forWeb Then
                ' Web Server Path: Synchronous heavy lifting on the calling thread.
                ' This prevents the GDI+ code from overlapping with the async read loop.
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:buildBitmapSync band={band}")
                Logger.WriteDebug("Map - UpdatePropagationCacheAsync() BuildPropagationBitmap (sync, forWeb=True)", LogLevel.DebugLevel)
                ' Renders on the caller's thread, so the web caller resumes only after the bitmap
                ' exists.
                newBitmap = BuildPropagationBitmap(minutesBack, band, modegroup, width)
            Else
                ' Desktop Path: Hand off to a ThreadPool thread to avoid blocking the "DatabaseWorker" if present, 
                ' or just generally to allow the Form1 to reuse thread resources for UI/Network interactions while we render.
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:buildBitmapAsync band={band}")
                Logger.WriteDebug("Map - UpdatePropagationCacheAsync() BuildPropagationBitmap (async)", LogLevel.DebugLevel)
                ' ConfigureAwait(False) lets the rest of this method continue on a pool thread
                ' rather than the UI thread, which is why the later repaint goes through
                ' BeginInvoke.
                newBitmap = Await Task.Run(Function() BuildPropagationBitmap(minutesBack, band, modegroup, width)).ConfigureAwait(False)
            End If

            ' === Cache Store ===
            If newBitmap Is Nothing Then
                ' A failed or empty render leaves both the old bitmap and its timestamp untouched,
                ' so the cache only ever moves forward to a successful build.
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:bmpNothing")
                Logger.WriteDebug("Map - UpdatePropagationCacheAsync() Bitmap is NOTHING - keeping last good cache", LogLevel.DebugLevel)
            Else
                If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:cacheBitmap")
                Logger.WriteDebug("Map - UpdatePropagationCacheAsync() Bitmap is NOT NOTHING", LogLevel.DebugLevel)

                ' Strict Lock to prevent cache comparison corruption
                SyncLock propagationLock
                    ' The replaced bitmap is disposed while the lock is still held, so code that
                    ' takes propagationLock never finds a disposed bitmap still stored; the ?.
                    ' tolerates a Nothing value under an existing key.
                    If propagationCaches.ContainsKey(key) Then
                        propagationCaches(key)?.Dispose()
                        propagationCaches(key) = newBitmap
                    Else
                        propagationCaches.Add(key, newBitmap)
                    End If

                    ' Local time, written only when a new bitmap was stored.
                    propagationCacheTimes(key) = DateTime.Now
                End SyncLock
            End If

            sw.Stop()
            If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:finished durationMs={sw.ElapsedMilliseconds} forWeb={forWeb}")
            If Not Form1.IsDisposed Then Form1.RecordUiSubsystemActivityExternal("MAP", $"exit durationMs={sw.ElapsedMilliseconds} forWeb={forWeb}")
            Logger.WriteDebug($"Map - UpdatePropagationCacheAsync() finished in {sw.ElapsedMilliseconds} ms (forWeb={forWeb})", LogLevel.DebugLevel)

            ' === Trigger Map Marker Redraw (Main Thread) ===
            If Not forWeb AndAlso IsHandleCreated AndAlso Not IsDisposed Then
                ' paintPending lets several completed builds share one queued repaint instead of
                ' flooding the UI message queue.
                If Not paintPending Then
                    paintPending = True
                    Try
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:invalidate:queue-begininvoke")
                        Logger.WriteDebug("Map - UpdatePropagationCacheAsync() queue invalidate BeginInvoke", LogLevel.DebugLevel)
                        BeginInvoke(Sub()
                                        Dim uiSw0 As Stopwatch = Stopwatch.StartNew()
                                        If Not Form1.IsDisposed Then Form1.RecordUiSubsystemActivityExternal("MAP", $"invalidate start")
                                        ' Runs on the UI thread; the measured duration covers only
                                        ' marking the form invalid, not the paint that follows.
                                        Invalidate()
                                        uiSw0.Stop()
                                        If Not Form1.IsDisposed Then Form1.RecordUiSubsystemActivityExternal("MAP", $"invalidate end durationMs={uiSw0.ElapsedMilliseconds}")
                                    End Sub)
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:invalidate:queue-begininvoke-done")
                        Logger.WriteDebug("Map - UpdatePropagationCacheAsync() queued invalidate BeginInvoke", LogLevel.DebugLevel)
                    Catch ex As Exception
                        ' Cleared only when queuing fails, so a later build can try to queue the
                        ' repaint again.
                        paintPending = False
                        Logger.WriteDebug("Map - UpdatePropagationCacheAsync() BeginInvoke(invalidate) exception: " & ex.ToString(), LogLevel.State)
                        If Not Form1.IsDisposed Then Form1.SetUiPhaseExternal($"Map:UpdatePropagationCacheAsync:invalidate:begininvoke-exception")
                    End Try
                End If
            End If
        Finally
            ' Runs on every exit inside the Try, including the early Returns for disabled
            ' propagation, so the next call is not locked out.
            Interlocked.Exchange(propagationBuildRunning, 0)
        End Try

    End Function

    ' === Unified method to ensure Aurora overlay is loaded and decoded ===
    Private Sub EnsureAuroraOverlayLoaded()
        ' When the overlay is hidden, nothing is built or refreshed.
        If Not ShowAurora Then Return

        ' If we already have a fresh bitmap, do nothing
        If auroraOverlayBitmap IsNot Nothing AndAlso
           (Date.UtcNow - auroraOverlayLastBuildUtc).TotalMinutes < 5 Then
            ' The five-minute check uses UTC; a bitmap built at 12:00 is reused at 12:04 and
            ' rebuilt on the first call from 12:05 on.
            Return
        End If

        ' Prevent concurrent builds
        If Interlocked.CompareExchange(auroraOverlayBuildRunning, 1, 0) <> 0 Then
            Return
        End If

        ' Fire-and-forget: the Sub returns at once, so on the first call nothing is drawn until
        ' the task stores a bitmap and invalidates the form.
        Task.Run(Async Function()
                     Try
                         ' --- Ensure data is loaded ---
                         Await auroraData.EnsureLoadedAsync(5).ConfigureAwait(False)

                         Dim points = auroraData.GetPoints()
                         ' Sized to originalImageSize so the overlay has the same pixel dimensions
                         ' as the base image it is drawn over.
                         Dim bmp = BuildAuroraOverlayBitmap(points, originalImageSize.Width, originalImageSize.Height)

                         ' --- Commit new bitmap atomically ---
                         SyncLock auroraOverlayLock
                             ' The swap and disposal happen under auroraOverlayLock so code
                             ' holding that lock sees either the old bitmap or the new one, never
                             ' a disposed one.
                             If auroraOverlayBitmap IsNot Nothing Then
                                 auroraOverlayBitmap.Dispose()
                             End If

                             auroraOverlayBitmap = bmp
                             auroraOverlayLastBuildUtc = Date.UtcNow
                         End SyncLock

                         ' Redraw the map once
                         If Not IsDisposed AndAlso IsHandleCreated Then
                             BeginInvoke(New MethodInvoker(Sub() Invalidate()))
                         End If

                     Catch ex As Exception
                         ' On failure the old bitmap and timestamp stay as they were, so the next
                         ' call retries once the old build is stale or absent.
                         Logger.WriteDebug("Map Aurora overlay build failed: " & ex.Message, LogLevel.State)
                     Finally
                         ' Released in Finally so an exception during loading or drawing does not
                         ' stop future refreshes.
                         Interlocked.Exchange(auroraOverlayBuildRunning, 0)
                     End Try
                 End Function)
    End Sub

#End Region

End Class   ' Map

Public Module PropagationGlobals
    ''' <summary>
    ''' One shared, mutable instance; changing PropEnabled here directly decides whether desktop
    ''' calls to UpdatePropagationCacheAsync build anything. By default the overlay is off, with 20
    ''' M and PHONE selected.
    ''' </summary>
    Public CurrentSettings As New MapPropagationSettings With {
        .PropEnabled = False,
        .SelectedBand = "20 M",
        .SelectedMode = "PHONE",
        .PhoneAlpha = 120,
        .CWAlpha = 120,
        .DigiAlpha = 120,
        .PhoneColor = Color.Orange,
        .CWColor = Color.DeepSkyBlue,
        .DigiColor = Color.DarkOrchid,
        .Width = 100,
        .PropMinutesBack = 20
    }
End Module

''' <summary>
''' Plain property bag with no validation; color and alpha are stored separately for each mode
''' group, and values are used as assigned.
''' </summary>
Public Class MapPropagationSettings

    Public Property PropEnabled As Boolean
    Public Property SelectedBand As String
    Public Property SelectedMode As String
    Public Property PhoneAlpha As Integer
    Public Property CWAlpha As Integer
    Public Property DigiAlpha As Integer
    Public Property PhoneColor As Color
    Public Property CWColor As Color
    Public Property DigiColor As Color
    Public Property Width As Integer
    Public Property PropMinutesBack As Integer

End Class
