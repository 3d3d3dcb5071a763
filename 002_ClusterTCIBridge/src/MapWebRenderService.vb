' Renders web map images by running every drawing call on one dedicated background STA thread that
' owns a single Map instance. Render takes renderLock, starts that thread if it is not alive, then
' hands a closure to InvokeOnRenderThread. InvokeOnRenderThread publishes the closure through
' shared pending fields, wakes the thread and blocks until the thread signals completion. On the
' render thread RenderCore builds a transparent bitmap of the map's original size, draws the
' requested layers in a fixed order and logs timings per stage. A request value of 1000 means no
' override and falls back to per-style settings through the Resolve helpers.
#Region "Imports"

Imports System.Data
Imports System.Diagnostics
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows.Forms

#End Region

Public Class MapWebRenderService
    ''' <summary>
    ''' Serializes callers of Render, because the pending fields below hold only one request at a
    ''' time.
    ''' </summary>
    Private ReadOnly renderLock As New Object()
    ''' <summary>
    ''' Created and used only on the render thread, in RenderThreadMain and inside the posted
    ''' closure, so the Map is never touched from caller threads.
    ''' </summary>
    Private renderHost As Map
    Private renderThread As Thread
    ''' <summary>
    ''' The posted closure sets this in its Finally block, so the waiting caller wakes whether the
    ''' render succeeded or threw.
    ''' </summary>
    Private ReadOnly renderCompletedEvent As New AutoResetEvent(False)
    ''' <summary>
    ''' This is a manual-reset event, so the starting caller's Wait still sees the signal if the
    ''' thread sets it before Wait begins. It is reset before each new thread starts.
    ''' </summary>
    Private ReadOnly renderThreadReady As New ManualResetEventSlim(False)
    ''' <summary>
    ''' This is an auto-reset event, so each Set wakes the render loop once for one posted closure.
    ''' </summary>
    Private ReadOnly renderRequestedEvent As New AutoResetEvent(False)
    ''' <summary>
    ''' These fields pass data between the calling thread and the render thread. They are written
    ''' before renderRequestedEvent.Set, and the caller reads the results only after
    ''' renderCompletedEvent fires.
    ''' </summary>
    Private pendingPost As Action
    Private pendingRenderAction As Func(Of Map, Object)
    Private pendingRenderResult As Object
    Private pendingRenderException As Exception
    ''' <summary>
    ''' Written on the render thread before renderThreadReady.Set, and read by EnsureRenderThread
    ''' after its Wait returns.
    ''' </summary>
    Private renderThreadInitializationException As Exception

    ''' <summary>
    ''' Warning thresholds for three timings: the whole RenderCore run, a single drawing stage, and
    ''' the full caller-to-render-thread roundtrip including pickup.
    ''' </summary>
    Private Const SlowRenderThresholdMs As Integer = 2000
    Private Const SlowRenderStageThresholdMs As Integer = 1000
    Private Const SlowRenderThreadWaitThresholdMs As Integer = 250

    ''' <summary>
    ''' Returns Nothing when the map's original image size is not positive. A failure in any stage
    ''' arrives as an InvalidOperationException whose inner exception is the stage error. On success
    ''' the new bitmap is handed to the caller undisposed.
    ''' </summary>
    Public Function Render(req As MapRenderRequest) As Bitmap
        SyncLock renderLock
            EnsureRenderThread()
            Return InvokeOnRenderThread(Function(map As Map)
                                            ' Runs inside the same closure as the drawing, on the
                                            ' render thread, so it cannot interleave with another
                                            ' request.
                                            map.PrepareForWebRender()
                                            Return RenderCore(map, req)
                                        End Function)
        End SyncLock
    End Function

    ''' <summary>
    ''' Does nothing while the thread is alive. After a failed initialization RenderThreadMain
    ''' returns and the thread ends, so the next call starts a fresh thread and retries creating the
    ''' Map.
    ''' </summary>
    Private Sub EnsureRenderThread()
        If renderThread IsNot Nothing AndAlso renderThread.IsAlive Then Return

        renderThreadReady.Reset()
        renderThreadInitializationException = Nothing

        renderThread = New Thread(AddressOf RenderThreadMain) With {
            .IsBackground = True,
            .Name = "MapWebRenderServiceThread"}
        ' Apartment state can only be set before Start, so this call must come first.
        renderThread.SetApartmentState(ApartmentState.STA)
        renderThread.Start()

        ' Blocks until RenderThreadMain has either built the Map or recorded the exception. The
        ' event is set in Finally, so this wait returns in both cases.
        renderThreadReady.Wait()

        If renderThreadInitializationException IsNot Nothing Then
            Throw New InvalidOperationException("Failed to initialize web render host.", renderThreadInitializationException)
        End If
    End Sub

    Private Sub RenderThreadMain()
        Try
            ' The Map is constructed on this thread, so every later call on it comes from the same
            ' thread.
            renderHost = New Map()
            Logger.WriteDebug("MapWebRenderService - render host initialized on dedicated STA thread", LogLevel.Info)
        Catch ex As Exception
            renderThreadInitializationException = ex
            Logger.WriteDebug("MapWebRenderService - render host initialization failed: " & ex.ToString(), LogLevel.Error)
        Finally
            ' Signalled in Finally so that EnsureRenderThread never waits forever when the Map
            ' constructor throws.
            renderThreadReady.Set()
        End Try

        ' If initialization failed the method ends here and the thread exits.
        If renderThreadInitializationException Is Nothing Then
            ' Runs the posted renders. No window handle and no message loop: under Mono a second
            ' X11 message loop takes the UI thread's expose events and both threads hang.
            Do
                renderRequestedEvent.WaitOne()
                ' The posted closure catches its own exceptions, so a failing render does not end
                ' this loop.
                pendingPost()
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Render is the only caller and holds renderLock, which this method relies on because the
    ''' pending fields carry a single request. The typed result is boxed into pendingRenderResult on
    ''' the render thread and cast back to T here.
    ''' </summary>
    Private Function InvokeOnRenderThread(Of T)(action As Func(Of Map, T)) As T
        Dim sw = Stopwatch.StartNew()
        ' Clears any stale completion signal, so the WaitOne below can only be released by this
        ' request's closure.
        renderCompletedEvent.Reset()

        ' Wraps the typed action into Func(Of Map, Object), so one untyped field can carry any T.
        pendingRenderAction = Function(map) action(map)
        pendingRenderException = Nothing
        pendingRenderResult = Nothing

        ' This closure runs on the render thread. It takes the action and clears the field, so a
        ' wake-up without a new request finds Nothing and only sets the completion event.
        pendingPost = Sub()
                                         Dim localAction As Func(Of Map, Object) = pendingRenderAction
                                         pendingRenderAction = Nothing

                                         Try
                                             If localAction IsNot Nothing Then
                                                 pendingRenderResult = localAction(renderHost)
                                             End If
                                         Catch ex As Exception
                                             pendingRenderException = ex
                                         Finally
                                             renderCompletedEvent.Set()
                                         End Try
                                     End Sub
        renderRequestedEvent.Set()

        ' Waits without a timeout. The stopwatch started before the closure was posted, so the
        ' measured time includes the wait for the thread to pick up the request.
        renderCompletedEvent.WaitOne()
        sw.Stop()
        If sw.ElapsedMilliseconds > SlowRenderThreadWaitThresholdMs Then
            Logger.WriteDebug("MapWebRenderService - render thread roundtrip took " & sw.ElapsedMilliseconds & " ms", LogLevel.Warn)
        End If

        ' The original exception is kept as InnerException. RenderCore has already logged it with
        ' its stage name.
        If pendingRenderException IsNot Nothing Then
            Throw New InvalidOperationException("Web render execution failed.", pendingRenderException)
        End If

        ' When RenderCore exits early the boxed result is Nothing, which casts to a Nothing
        ' Bitmap.
        Return CType(pendingRenderResult, T)
    End Function

    ''' <summary>
    ''' Copies the request fields into locals so the catch block can report them. Layers are drawn
    ''' onto one Graphics in this order, so later layers paint over earlier ones: base map,
    ''' propagation, aurora, greyline, spots, ISS, sun and moon, then beam.
    ''' </summary>
    Private Function RenderCore(map As Map, req As MapRenderRequest) As Bitmap
        Dim sw = Stopwatch.StartNew()
        Dim showGreyline As Boolean = req.ShowGreyline
        Dim showSpots As Boolean = req.ShowSpots
        Dim renderMap As String = req.MapStyle
        Dim showBlobs As Boolean = req.ShowBlobs
        Dim showISS As Boolean = req.ShowISS
        Dim showBeam As Boolean = req.ShowBeam
        Dim renderTable As DataTable = req.SpotTable
        Dim indivBrightness As Integer = req.Brightness
        Dim indivContrast As Integer = req.Contrast
        Dim indivGreylineColor As Integer = req.GreylineColor
        Dim indivBeamColor As Integer = req.BeamColor
        Dim indivBeamCenterColor As Integer = req.BeamCenterColor
        Dim showPropagation As Boolean = req.ShowPropagation
        Dim showAurora As Boolean = req.ShowAurora
        Dim propBand As String = req.PropBand
        Dim propMode As String = req.PropMode
        Dim propWidth As Integer = req.PropWidth
        Dim propMinutes As Integer = req.PropMinutes
        Dim homeLat As Double = req.HomeLat
        Dim homeLon As Double = req.HomeLon
        ' Updated before each stage, so the failure log names the stage that threw.
        Dim currentStage As String = "init"

        ' Bitmap throws for zero or negative dimensions, so this check draws nothing and returns
        ' Nothing instead.
        If map.originalImageSize.Width <= 0 OrElse map.originalImageSize.Height <= 0 Then
            Logger.WriteDebug("MapWebRenderService - RenderCore: invalid originalImageSize -> skip render (width=" & map.originalImageSize.Width & ", height=" & map.originalImageSize.Height & ", map=" & renderMap & ")", LogLevel.Warn)
            Return Nothing
        End If

        ' Declared outside the Try so the catch can dispose a partly drawn bitmap before
        ' rethrowing.
        Dim bmp As Bitmap = Nothing
        Try

            bmp = New Bitmap(map.originalImageSize.Width, map.originalImageSize.Height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Transparent)
                ' Started before the brightness and contrast lookups, so the setMapWeb timing also
                ' covers them. Later stages restart the stopwatch.
                Dim stageSw = Stopwatch.StartNew()

                currentStage = "ResolveBrightness"
                Logger.WriteExtended("Render BEFORE ResolveBrightness")
                Dim webBrightness = ResolveBrightness(renderMap, indivBrightness)
                currentStage = "ResolveContrast"
                Logger.WriteExtended("Render BEFORE ResolveContrast")
                Dim webContrast = ResolveContrast(renderMap, indivContrast)

                ' Both resolved values are computed even when unused, because the style-only
                ' overload runs only when brightness and contrast are both 1000. Example:
                ' brightness 1000 and contrast 80 pass the style's stored brightness (or 1.0
                ' without a config) and 0.8.
                currentStage = "setMapWeb"
                Logger.WriteExtended("Render BEFORE setMapWeb")
                ' Item1 is the base image, and this method disposes it after drawing. Item2 is the
                ' style's default greyline color. Without a brightness or contrast in the request
                ' the style's stored or default values stay.
                Dim mapResult = If(indivBrightness = 1000 AndAlso indivContrast = 1000,
                    map.setMapWeb(renderMap), map.setMapWeb(renderMap, webBrightness, webContrast))
                stageSw.Stop()
                LogSlowStage("setMapWeb", stageSw.ElapsedMilliseconds, renderMap)
                Dim mapGreylineColor = mapResult.Item2

                currentStage = "DrawBaseMap"
                Logger.WriteExtended("Render BEFORE DrawBaseMap")
                ' Using disposes the base image right after it is scaled into the full original
                ' size.
                Using mapBmp = mapResult.Item1
                    g.DrawImage(mapBmp, New Rectangle(New Point(0, 0), New Size(map.originalImageSize.Width, map.originalImageSize.Height)))
                End Using

                ' Skipped whenever Form1.PropagationDisabled is set, whatever the request says.
                If showPropagation AndAlso Not Form1.PropagationDisabled Then
                    Dim propagationBand As String = propBand
                    Dim propagationMode As String = propMode
                    Dim propagationMinutes As Integer = propMinutes

                    ' The value "auto" takes the live band and mode from RadioState at render
                    ' time. Any other value is passed through unchanged.
                    If propagationBand = "auto" Then propagationBand = RadioState.CurrentBand
                    If propagationMode = "auto" Then propagationMode = RadioState.CurrentModeGroup

                    Logger.WriteDebug("Map - GetMapBitmap() band=" & propagationBand & " mode=" & propagationMode & " minutes=" & propagationMinutes & " propwidth=" & propWidth, LogLevel.DebugLevel)

                    currentStage = "UpdatePropagationCacheAsync"
                    Logger.WriteExtended("Render BEFORE UpdatePropagationCacheAsync")
                    ' The cache update is timed as its own stage before DrawPropagation, so a slow
                    ' refresh is logged separately from the drawing.
                    stageSw.Restart()
                    map.UpdatePropagationCacheAsync(propagationMinutes, propagationBand, propagationMode, propWidth, True)
                    stageSw.Stop()
                    LogSlowStage("UpdatePropagationCacheAsync", stageSw.ElapsedMilliseconds, "band=" & propagationBand & ", mode=" & propagationMode & ", minutes=" & propagationMinutes)
                    currentStage = "DrawPropagation"
                    Logger.WriteExtended("Render BEFORE DrawPropagation")
                    stageSw.Restart()
                    map.DrawPropagation(g, propagationBand, propagationMode, True)
                    stageSw.Stop()
                    LogSlowStage("DrawPropagation", stageSw.ElapsedMilliseconds, "band=" & propagationBand & ", mode=" & propagationMode)
                End If

                If showAurora Then
                    currentStage = "DrawWebAurora"
                    Logger.WriteExtended("Render BEFORE DrawWebAurora")
                    stageSw.Restart()
                    map.DrawWebAurora(g)
                    stageSw.Stop()
                    LogSlowStage("DrawWebAurora", stageSw.ElapsedMilliseconds, "")
                End If

                ' Example: a GreylineColor of 1000 keeps the style default returned by setMapWeb.
                ' Any other integer is read as an ARGB value by Color.FromArgb.
                If showGreyline Then
                    Dim greylineColor = mapGreylineColor
                    If indivGreylineColor <> 1000 Then greylineColor = Color.FromArgb(indivGreylineColor)
                    currentStage = "DrawWebGreyline"
                    Logger.WriteExtended("Render BEFORE DrawWebGreyline")
                    stageSw.Restart()
                    map.DrawWebGreyline(g, greylineColor, req.ShowTwilightLines, req.ShowGreylineLegend)
                    stageSw.Stop()
                    LogSlowStage("DrawWebGreyline", stageSw.ElapsedMilliseconds, "")
                End If

                ' Spots need both the flag and a non-null table. If either is missing, both the
                ' cluster update and the spot drawing are skipped.
                If showSpots AndAlso renderTable IsNot Nothing Then
                    currentStage = "UpdateClusterPositions"
                    Logger.WriteExtended("Render BEFORE UpdateClusterPositions")
                    stageSw.Restart()
                    map.UpdateClusterPositions(True)
                    stageSw.Stop()
                    LogSlowStage("UpdateClusterPositions", stageSw.ElapsedMilliseconds, "")
                    currentStage = "DrawAllSpotsFromTable"
                    Logger.WriteExtended("Render BEFORE DrawAllSpotsFromTable")
                    stageSw.Restart()
                    map.DrawAllSpotsFromTable(g, showBlobs, renderTable, True)
                    stageSw.Stop()
                    Dim rowCount As Integer = 0
                    If renderTable IsNot Nothing Then rowCount = renderTable.Rows.Count
                    LogSlowStage("DrawAllSpotsFromTable", stageSw.ElapsedMilliseconds, "rows=" & rowCount & ", blobs=" & showBlobs.ToString)
                End If

                ' The three ISS calls share one stage name and one timing, and are drawn in this
                ' order.
                If showISS Then
                    currentStage = "DrawISS"
                    Logger.WriteExtended("Render BEFORE DrawISS")
                    stageSw.Restart()
                    map.DrawISSVisibility(g)
                    map.DrawISSPredictedCourse(g)
                    map.DrawISSForWebServer(g)
                    stageSw.Stop()
                    LogSlowStage("DrawISS", stageSw.ElapsedMilliseconds, "")
                End If

                ' Sun and moon markers follow the greyline flag and are drawn after spots and ISS,
                ' so they end up on top of them.
                If showGreyline Then
                    currentStage = "DrawWebSunAndMoon"
                    Logger.WriteExtended("Render BEFORE DrawWebSunAndMoon")
                    stageSw.Restart()
                    map.DrawWebSunAndMoon(g)
                    stageSw.Stop()
                    LogSlowStage("DrawWebSunAndMoon", stageSw.ElapsedMilliseconds, "")
                End If

                ' A value of 999 in either home coordinate means there is no home position, so no
                ' beam is drawn. The outer and center colors each come from the request or else
                ' from the style.
                If showBeam AndAlso homeLat <> 999 AndAlso homeLon <> 999 Then
                    Dim beamColor = ResolveBeamColor(renderMap, indivBeamColor, True)
                    Dim centerBeamColor = ResolveBeamColor(renderMap, indivBeamCenterColor, False)
                    currentStage = "DrawWebBeam"
                    Logger.WriteExtended("Render BEFORE DrawWebBeam")
                    stageSw.Restart()
                    map.DrawWebBeam(homeLat, homeLon, req.BeamDistance, req.BeamSteps, req.BeamWidth, req.BeamAzimuth, g, beamColor, centerBeamColor)
                    stageSw.Stop()
                    LogSlowStage("DrawWebBeam", stageSw.ElapsedMilliseconds, "")
                End If
            End Using
            sw.Stop()
            If sw.ElapsedMilliseconds > SlowRenderThresholdMs Then
                Logger.WriteDebug("MapWebRenderService - RenderCore took " & sw.ElapsedMilliseconds & " ms (map=" & renderMap & ", spots=" & showSpots.ToString & ", prop=" & showPropagation.ToString & ", greyline=" & showGreyline.ToString & ", beam=" & showBeam.ToString & ", iss=" & showISS.ToString & ")", LogLevel.Warn)
            End If

            Return bmp
        Catch ex As Exception
            Logger.WriteDebug("MapWebRenderService - RenderCore FAILED at stage=" & currentStage & " (map=" & renderMap & ", spots=" & showSpots.ToString & ", prop=" & showPropagation.ToString & ", aurora=" & showAurora.ToString & ", greyline=" & showGreyline.ToString & ", beam=" & showBeam.ToString & ", iss=" & showISS.ToString & ") ex=" & ex.ToString, LogLevel.Error)
            If bmp IsNot Nothing Then bmp.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Always writes the AFTER trace, but writes the warning only above SlowRenderStageThresholdMs.
    ''' Example: 1500 ms with empty details logs "slow render stage DrawWebAurora: 1500 ms" with no
    ''' suffix in parentheses.
    ''' </summary>
    Private Sub LogSlowStage(stageName As String, elapsedMilliseconds As Long, details As String)
        Logger.WriteExtended("Render AFTER " & stageName & " elapsedMs=" & elapsedMilliseconds & " " & details)
        If elapsedMilliseconds <= SlowRenderStageThresholdMs Then Return

        Dim detailSuffix As String = String.Empty
        If Not String.IsNullOrWhiteSpace(details) Then
            detailSuffix = " (" & details & ")"
        End If

        Logger.WriteDebug("MapWebRenderService - slow render stage " & stageName & ": " & elapsedMilliseconds & " ms" & detailSuffix, LogLevel.Warn)
    End Sub

    ''' <summary>
    ''' A value of 1000 means no override; any other percentage becomes a factor, so 150 gives 1.5.
    ''' Without an override the style's stored percentage is used, and an unknown style gives 1.0.
    ''' </summary>
    Private Shared Function ResolveBrightness(renderMap As String, indivBrightness As Integer) As Single
        If indivBrightness <> 1000 Then
            Return indivBrightness / 100.0F
        End If

        Dim cfg As MapStyleConfig = Nothing
        If Globals.MapStyleConfigs.TryGetValue(renderMap, cfg) Then
            Return cfg.Brightness / 100.0F
        End If

        Return 1.0F
    End Function

    ''' <summary>
    ''' Follows the same rule as ResolveBrightness: 80 gives 0.8, and 1000 falls back to the style
    ''' config and then to 1.0.
    ''' </summary>
    Private Shared Function ResolveContrast(renderMap As String, indivContrast As Integer) As Single
        If indivContrast <> 1000 Then
            Return indivContrast / 100.0F
        End If

        Dim cfg As MapStyleConfig = Nothing
        If Globals.MapStyleConfigs.TryGetValue(renderMap, cfg) Then
            Return cfg.Contrast / 100.0F
        End If

        Return 1.0F
    End Function

    ''' <summary>
    ''' An override ARGB value other than 1000 wins. Otherwise outerBeam selects the style's
    ''' BeamColor or BeamCenterColor, and an unknown style falls back to gray for the outer beam and
    ''' green for the center.
    ''' </summary>
    Private Shared Function ResolveBeamColor(renderMap As String, overrideArgb As Integer, outerBeam As Boolean) As Color
        If overrideArgb <> 1000 Then
            Return Color.FromArgb(overrideArgb)
        End If

        Dim cfg As MapStyleConfig = Nothing
        If Globals.MapStyleConfigs.TryGetValue(renderMap, cfg) Then
            If outerBeam Then Return cfg.BeamColor Else Return cfg.BeamCenterColor
        End If

        If outerBeam Then Return Color.Gray
        Return Color.Green
    End Function
End Class
