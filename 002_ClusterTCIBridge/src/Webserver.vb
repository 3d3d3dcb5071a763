' Serves rendered map images as PNG over HTTP from a background listener thread. StartWebServer
' copies the main form's web-rendering settings into module fields and starts HandleRequests,
' which accepts connections and hands each one to a pool task. A single-slot semaphore lets only
' one ProcessRequest render at a time, and every other request gets an immediate 503.
' ProcessRequest lays query-string values over the stored defaults, fetches cached spots from the
' form and calls GetMapImage. GetMapImage drives MapWebRenderService, crops or halves the result,
' and keeps a copy to fall back on when a later render fails. ShutDownWebserver clears isRunning
' and stops the listener, which ends the accept loop.
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing.Imaging


Module Webserver
    ' --- Globale Variablen für Web-Parameter ---
    Private listener As HttpListener
    ''' <summary>
    ''' Thread running HandleRequests; ShutDownWebserver joins it for up to 500 ms and aborts it if
    ''' it has not ended by then.
    ''' </summary>
    Private serverThread As Thread

    ''' <summary>
    ''' Address and port used for the listener prefix, read from the main form at start; also shown
    ''' in the status label and used by StressTestWebServer.
    ''' </summary>
    Private currentWebIp As String = ""
    Private currentWebPort As String = ""

    ' --- Neue globale Variablen für Web-Karten-Rendering ---
    Private renderGreyline As Boolean
    ''' <summary>
    ''' Rendering defaults captured once in StartWebServer; ProcessRequest copies them into locals
    ''' and lets query parameters override them per request without changing these fields.
    ''' </summary>
    Private renderTwilightLines As Boolean
    Private renderGreylineLegend As Boolean
    Private renderSpots As Boolean
    Private renderMap As String
    Private isRunning As Boolean
    Private Blobs As Boolean
    Private Lat As Double
    Private Lon As Double
    Private Zoom As Double
    ''' <summary>
    ''' Hires holds -1 when the form's hires option is on and 0 otherwise; ProcessRequest treats any
    ''' non-zero value as true.
    ''' </summary>
    Private Hires As Double
    ' --- Neue globale Variablen ISS ---
    Private ISSEnabled As Boolean
    Private renderISS As Boolean
    Private renderBeam As Boolean

    ' --- Neue globale Variablen für Web-Karten-Rendering ---
    Private renderAurora As Boolean ' Für Aurora aus Webparameter

    ' WICHTIG: Neue globale Parameter für das Web-Rendering
    Private brightness As Integer
    ''' <summary>
    ''' Set to 1000 in StartWebServer; these are the fallbacks ProcessRequest uses when the matching
    ''' query value is missing or rejected.
    ''' </summary>
    Private contrast As Integer
    Private greylineColor As Integer
    Private beamColor As Integer
    Private beamColorCenter As Integer

    ' NEU: Cache für schnellere Web-Anfragen  
    Private lastGoodMap As Bitmap = Nothing
    ''' <summary>
    ''' UTC time at which lastGoodMap was stored; it is read only to log the cache age when the
    ''' cached map is served.
    ''' </summary>
    Private lastGoodTimestamp As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Guards lastGoodMap and lastGoodTimestamp, which any request task may replace or read.
    ''' </summary>
    Private cacheLock As New Object()

    ' NEU: Rendering-Semaphore für Thread-Safety
    Private ReadOnly renderSemaphore As New SemaphoreSlim(1)

    ' Singleton map renderer for the web server
    Private ReadOnly webMapRenderer As New MapWebRenderService()

    ' Hilfsfunktion: Hole das aktuelle Form1-Objekt
    Private Function GetMainForm() As Form1
        ' Returns Nothing when no Form1 is open, and callers check for that before touching its
        ' controls.
        Return Application.OpenForms.OfType(Of Form1).FirstOrDefault()
    End Function

    ' Statusanzeige des Webservers aktualisieren
    Private Sub UpdateWebserverStatus(ByVal text As String, ByVal foreColor As Color)
        ' Can be called from any thread. Off the UI thread it re-posts itself to the label's
        ' thread via BeginInvoke, where the second call takes the direct branch. A missing or
        ' disposed form or label makes it a silent no-op, and exceptions are only logged.
        Try
            Dim frm = GetMainForm()
            If frm Is Nothing OrElse frm.IsDisposed OrElse Not frm.IsHandleCreated OrElse frm.lblWebserverInfo Is Nothing Then Return

            Dim lbl = frm.lblWebserverInfo
            If lbl.IsDisposed OrElse Not lbl.IsHandleCreated Then Return

            If lbl.InvokeRequired Then
                If Not lbl.IsHandleCreated Then Return
                ' BeginInvoke does not wait, so the calling thread carries on before the label has
                ' changed.
                lbl.BeginInvoke(
                    Sub()
                        UpdateWebserverStatus(text, foreColor)
                    End Sub
                )
            Else
                lbl.Text = text
                lbl.Visible = True
                lbl.ForeColor = foreColor
            End If
        Catch ex As Exception
            Logger.WriteDebug("Webserver - UpdateWebserverStatus: Exception ex=" & ex.ToString(), LogLevel.Warn)
        End Try
    End Sub

    Public Sub StartWebServer()
        Try
            ' A second call while running returns early, so only one listener and one accept
            ' thread exist at a time.
            If isRunning Then
                Logger.WriteDebug("WebServer - StartWebServer: already running", LogLevel.DebugLevel)
                Return
            End If

            ' Versuche zunächst, Werte aus Form1 zu übernehmen (falls Serverstart im Kontext der Form erfolgt)
            ' WICHTIG: Hier liegt der Fehler/Ursache: Pro Anfrage müssen diese aus Form1 geholt werden!
            ' -> Die Parameter-Abarbeitung erfolgt in ProcessRequest und nicht hier.
            renderGreyline = My.Forms.Form1.webrendergreyline
            renderTwilightLines = My.Forms.Form1.webrendertwilightlines
            renderGreylineLegend = My.Forms.Form1.webgreylinelegend
            renderSpots = My.Forms.Form1.webrenderspots
            renderMap = My.Forms.Form1.webmap
            Blobs = My.Forms.Form1.webblobs
            Lat = My.Forms.Form1.weblat
            Lon = My.Forms.Form1.weblon
            Zoom = My.Forms.Form1.webzoom
            Hires = If(My.Forms.Form1.webhires, -1, 0)
            ISSEnabled = My.Forms.Form1.ISSEnabled
            renderISS = My.Forms.Form1.webiss

            ' Beam Variablen
            renderBeam = My.Forms.Form1.webbeam

            ' Aurora Variable
            renderAurora = My.Forms.Form1.webrenderaurora
            ' Setze WICHTIG: Neue globale Variablen
            brightness = 1000
            ' Brightness, contrast and the colour defaults are fixed at 1000 here; the form is not
            ' consulted for these values.
            contrast = 1000
            greylineColor = 1000
            beamColor = 1000
            beamColorCenter = 1000

            ' Prefers a live, open Form1 for address and port, falling back to the default
            ' instance if none is found.
            Dim mainForm = GetMainForm()
            If mainForm IsNot Nothing AndAlso Not mainForm.IsDisposed Then
                currentWebIp = mainForm.webip
                currentWebPort = mainForm.webport
            Else
                ' Fallback: Übernehme aus My.Forms.Form1
                currentWebIp = My.Forms.Form1.webip
                currentWebPort = My.Forms.Form1.webport
            End If

            listener = New HttpListener()
            ' The prefix ends in a slash and names the root, so a request to any path on this
            ' address and port reaches ProcessRequest.
            listener.Prefixes.Add("http://" & currentWebIp & ":" & currentWebPort & "/")
            ' isRunning is set before the thread starts because HandleRequests loops only while it
            ' is true. listener.Start runs on that thread, so binding failures surface in
            ' HandleRequests rather than in this Catch.
            isRunning = True
            UpdateWebserverStatus("Webserver starting...", Color.Gainsboro)

            serverThread = New Thread(AddressOf HandleRequests)
            serverThread.Start()
        Catch ex As Exception
            UpdateWebserverStatus("Webserver start error", Color.OrangeRed)
            Logger.WriteDebug("WebServer: StartWebServer() Exception ex=" & ex.ToString(), LogLevel.Error)
        End Try
    End Sub

    ' Anfragebearbeitung beim Webserver
    Private Sub ProcessRequest(context As HttpListenerContext)
        ' Runs on a pool task while holding the render semaphore. The response is closed in
        ' Finally on every path, including the early 503 return and exceptions.
        Dim response = context.Response
        Dim requestWatch = Stopwatch.StartNew()
        Dim rawUrl = context.Request.RawUrl
        Dim requestId = Guid.NewGuid().ToString("N")
        ' logStage tags each log line with a per-request id and the elapsed milliseconds, so the
        ' stages of overlapping requests can be told apart in the log.
        Dim logStage As Action(Of String) =
            Sub(stage)
                Logger.WriteExtended("request=" & requestId & " elapsedMs=" & requestWatch.ElapsedMilliseconds & " " & stage)
            End Sub

        logStage("ENTER url=" & rawUrl & "; remote=" & Convert.ToString(context.Request.RemoteEndPoint))

        ' Log: Starte Kartenrendering (nur bei Bedarf)
        Logger.WriteDebug("Webserver - rendering map", LogLevel.DebugLevel)

        Try
            ' The PNG is encoded into memory first so the exact ContentLength64 is known before
            ' anything is written to the client.
            Using memStream As New IO.MemoryStream()
                ' 1. Lokale Defaults holen (nur als Fallback)
                Dim useRenderMap As String = renderMap
                Dim useRenderGreyline As Boolean = renderGreyline
                Dim useRenderTwilightLines As Boolean = renderTwilightLines
                Dim useRenderGreylineLegend As Boolean = renderGreylineLegend
                Dim useRenderSpots As Boolean = renderSpots
                ' Lat, Lon, Zoom, iss and beam are held as strings here. The Double and Boolean
                ' defaults convert to text, and the iss and beam values convert back to Boolean
                ' implicitly when passed to GetMapImage.
                Dim useHires As Boolean = Not (Hires = 0)
                Dim useBlobs As Boolean = Blobs
                Dim useLat As String = Lat
                Dim useLon As String = Lon
                Dim useZoom As String = Zoom
                Dim useIss As String = renderISS
                Dim useBeam As String = renderBeam
                Dim useBrightness As Integer = brightness
                Dim useContrast As Integer = contrast
                Dim useGreylineColor As Integer = greylineColor
                Dim useBeamColor As Integer = beamColor
                Dim useBeamColorCenter As Integer = beamColorCenter
                Dim useProp As Boolean = False
                Dim useAurora As Boolean = renderAurora

                ' Propagation defaults
                Dim usePropBand As String = "auto"
                ' Propagation settings have no module defaults: band and mode start as auto, width
                ' as 80 and minutes as 20.
                Dim usePropMode As String = "auto"
                Dim usePropWidth As Integer = 80
                Dim usePropMinutes As Integer = 20

                ' 2. Parameter aus Request-URL auswerten, wenn vorhanden
                Dim rawQuery = context.Request.Url.Query
                Logger.WriteDebug($"WebServer - ProcessRequest: {rawQuery}", LogLevel.Info)
                ' Without a query string every default stays as captured, and the QueryString
                ' collection is read only when a query is present.
                If Not String.IsNullOrEmpty(rawQuery) Then
                    logStage("BEFORE HttpListenerRequest.QueryString")
                    Dim args = context.Request.QueryString
                    logStage("AFTER HttpListenerRequest.QueryString")
                    ' Übernimm alle Parameter explizit aus dem Request (falls vorhanden!)
                    If Not String.IsNullOrEmpty(args("map")) Then useRenderMap = args("map")
                    ' Boolean flags are true only for the exact value 1; any other non-empty
                    ' value, such as 0 or true, turns the feature off.
                    If Not String.IsNullOrEmpty(args("greyline")) Then useRenderGreyline = (args("greyline") = "1")
                    If Not String.IsNullOrEmpty(args("twilightlines")) Then useRenderTwilightLines = (args("twilightlines") = "1")
                    If Not String.IsNullOrEmpty(args("greylinelegend")) Then useRenderGreylineLegend = (args("greylinelegend") = "1")
                    If Not String.IsNullOrEmpty(args("spots")) Then useRenderSpots = (args("spots") = "1")
                    If Not String.IsNullOrEmpty(args("hires")) Then useHires = (args("hires") = "1")
                    If Not String.IsNullOrEmpty(args("blobs")) Then useBlobs = (args("blobs") = "1")
                    If Not String.IsNullOrEmpty(args("lat")) Then useLat = args("lat")
                    If Not String.IsNullOrEmpty(args("lon")) Then useLon = args("lon")
                    If Not String.IsNullOrEmpty(args("zoom")) Then useZoom = args("zoom")
                    If Not String.IsNullOrEmpty(args("iss")) Then useIss = args("iss")
                    If Not String.IsNullOrEmpty(args("beam")) Then useBeam = args("beam")

                    ' Parameter-Validierung für WebserverParameter
                    Dim intVal As Integer
                    If Not String.IsNullOrEmpty(args("brightness")) Then
                        ' Brightness and contrast accept 0 to 200. An out-of-range or non-numeric
                        ' value keeps the module value; for example, brightness=250 falls back to
                        ' the stored brightness.
                        If Integer.TryParse(args("brightness"), intVal) AndAlso intVal >= 0 AndAlso intVal <= 200 Then
                            useBrightness = intVal
                        Else
                            useBrightness = brightness
                        End If
                    Else
                        useBrightness = brightness
                    End If

                    If Not String.IsNullOrEmpty(args("contrast")) Then
                        If Integer.TryParse(args("contrast"), intVal) AndAlso intVal >= 0 AndAlso intVal <= 200 Then
                            useContrast = intVal
                        Else
                            useContrast = contrast
                        End If
                    Else
                        useContrast = contrast
                    End If

                    If Not String.IsNullOrEmpty(args("greylinecolor")) Then
                        ' Colour values accept any parseable integer with no range check;
                        ' unparsable text keeps the module default.
                        If Integer.TryParse(args("greylinecolor"), intVal) Then
                            useGreylineColor = intVal
                        Else
                            useGreylineColor = greylineColor
                        End If
                    Else
                        useGreylineColor = greylineColor
                    End If

                    If Not String.IsNullOrEmpty(args("beamcolor")) Then
                        If Integer.TryParse(args("beamcolor"), intVal) Then
                            useBeamColor = intVal
                        Else
                            useBeamColor = beamColor
                        End If
                    Else
                        useBeamColor = beamColor
                    End If

                    If Not String.IsNullOrEmpty(args("beamcolorcenter")) Then
                        If Integer.TryParse(args("beamcolorcenter"), intVal) Then
                            useBeamColorCenter = intVal
                        Else
                            useBeamColorCenter = beamColorCenter
                        End If
                    Else
                        useBeamColorCenter = beamColorCenter
                    End If

                    If Not String.IsNullOrEmpty(args("prop")) Then
                        useProp = (args("prop") = "1")
                        ' Enabling propagation forces zoom to 1, replacing any zoom parameter
                        ' given in the same request.
                        If useProp Then
                            useZoom = 1  ' Wichtig für Propagation Calculation
                        End If
                    End If

                    If Not String.IsNullOrEmpty(args("aurora")) Then
                        useAurora = (args("aurora") = "1")
                    End If

                    If Not String.IsNullOrEmpty(args("propband")) Then usePropBand = args("propband")
                    If Not String.IsNullOrEmpty(args("propmode")) Then usePropMode = args("propmode")

                    Dim propWidthVal As Integer
                    ' propwidth and propminutes take any parseable integer, including zero or
                    ' negatives; otherwise the 80 and 20 defaults stay.
                    If Not String.IsNullOrEmpty(args("propwidth")) AndAlso Integer.TryParse(args("propwidth"), propWidthVal) Then
                        usePropWidth = propWidthVal
                    End If
                    Dim propMinutesVal As Integer
                    If Not String.IsNullOrEmpty(args("propminutes")) AndAlso Integer.TryParse(args("propminutes"), propMinutesVal) Then
                        usePropMinutes = propMinutesVal
                    End If
                End If
                ' --- ENDE Request-Parameterauswertung ---

                ' Greyline Parameter-Logik anwenden
                If Not useRenderGreyline Then
                    ' Enforces the chain in which the legend needs twilight lines and twilight
                    ' lines need the greyline. For example,
                    ' greyline=0&twilightlines=1&greylinelegend=1 renders none of the three, and
                    ' greyline=1&twilightlines=0 also drops the legend.
                    useRenderTwilightLines = False
                    useRenderGreylineLegend = False
                ElseIf Not useRenderTwilightLines Then
                    useRenderGreylineLegend = False
                End If

                Logger.WriteDebug("Webserver - ProcessRequest: Thread ID = " & System.Threading.Thread.CurrentThread.ManagedThreadId, LogLevel.Info)


                ' Gecachte Spots holen
                Dim stopWatchSpots As Stopwatch = Stopwatch.StartNew()
                logStage("BEFORE GetCachedSpots")
                ' Spots come from the form's cache on each request; a load taking more than 100 ms
                ' is logged as a warning.
                Dim spotTable As DataTable = My.Forms.Form1.GetCachedSpots()
                logStage("AFTER GetCachedSpots")
                stopWatchSpots.Stop()
                If stopWatchSpots.ElapsedMilliseconds > 100 Then
                    Logger.WriteDebug("Webserver - ProcessRequest: loading cached spots took " & stopWatchSpots.ElapsedMilliseconds & " ms", LogLevel.Warn)
                End If

                ' Hole Bild von GetMapImage mit lokalen Parametern
                logStage("BEFORE GetMapImage")
                Dim renderPerfRequest As Stopwatch = Stopwatch.StartNew()
                ' The returned bitmap belongs to this request, and the Using disposes it once the
                ' bytes have been sent.
                Using mapImage = GetMapImage(useRenderGreyline, useRenderTwilightLines, useRenderGreylineLegend, useRenderSpots, useRenderMap, useHires, useBlobs, useLat, useLon, useZoom, useIss, useBeam, spotTable, useBrightness, useContrast, useGreylineColor, useBeamColor, useBeamColorCenter, useProp, useAurora, usePropBand, usePropMode, usePropWidth, usePropMinutes)
                    renderPerfRequest.Stop()
                    logStage("AFTER GetMapImage; imageNothing=" & Convert.ToString(mapImage Is Nothing))

                    If renderPerfRequest.ElapsedMilliseconds > 2000 Then
                        Logger.WriteDebug("Webserver - ProcessRequest: GetMapImage took " & renderPerfRequest.ElapsedMilliseconds &
                                          " ms for " & rawUrl, LogLevel.Warn)
                    End If

                    ' Log: Rendering abgeschlossen
                    Logger.WriteDebug("Webserver - rendering finished", LogLevel.DebugLevel)

                    ' A Nothing image means that both rendering and the cached fallback failed;
                    ' the client gets a 503 with a plain-text reason.
                    If mapImage Is Nothing Then
                        Logger.WriteDebug("Webserver - mapImage returned Nothing", LogLevel.Warn)

                        response.StatusCode = HttpStatusCode.ServiceUnavailable
                        response.StatusDescription = "Map rendering failed"
                        ' The ISS-specific text is used only when the ISS overlay was requested.
                        Dim msg As String = GetMapUnavailableMessage(useIss)
                        Dim buf As Byte() = System.Text.Encoding.UTF8.GetBytes(msg)
                        response.ContentType = "text/plain"
                        response.ContentLength64 = buf.Length
                        response.OutputStream.Write(buf, 0, buf.Length)

                        Return
                    End If

                    ' Output-Handling
                    logStage("BEFORE PNG encoding")
                    mapImage.Save(memStream, Imaging.ImageFormat.Png)
                    logStage("AFTER PNG encoding")
                    Dim imageSizeKb = memStream.Length / 1024.0

                    Logger.WriteDebug("Webserver - ProcessRequest: Delivering map image. size=" & Math.Round(imageSizeKb, 1) & " kB", LogLevel.Info)
                    response.ContentType = "image/png"
                    response.ContentLength64 = memStream.Length
                    ' Rewind after Save, which leaves the position at the end; without this,
                    ' CopyTo would write nothing.
                    memStream.Position = 0
                    Try
                        logStage("BEFORE response write")
                        memStream.CopyTo(response.OutputStream)
                        logStage("AFTER response write")
                    Catch ioEx As System.IO.IOException
                        Logger.WriteDebug("Webserver - client disconnected during send", LogLevel.DebugLevel)
                    Catch objEx As System.ObjectDisposedException
                        Logger.WriteDebug("Webserver - stream already closed", LogLevel.DebugLevel)
                    End Try

                End Using ' mapImage disposed sofort nach Senden
            End Using

        Catch ex As Exception
            Logger.WriteDebug("WebServer - ProcessRequest: Exception ex=" & ex.ToString(), LogLevel.Error)
        Finally
            logStage("FINALLY")
            requestWatch.Stop()
            ' Requests slower than 3 s are logged with their URL; this Finally also runs after the
            ' early return.
            If requestWatch.ElapsedMilliseconds > 3000 Then
                Logger.WriteDebug("Webserver - ProcessRequest: total request time " & requestWatch.ElapsedMilliseconds & " ms for " & rawUrl, LogLevel.Warn)
            End If
            Try
                ' Closing inside its own Try keeps a failed close from escaping the request task.
                response.Close()
            Catch ex As Exception
                Logger.WriteDebug("WebServer - ProcessRequest: Exception on closing response ex=" & ex.ToString(), LogLevel.Warn)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Answers a request that could not take the render semaphore with 503 and the text Renderer
    ''' busy, without waiting for the running render. It closes the response itself because
    ''' ProcessRequest is not called for this request.
    ''' </summary>
    Private Sub SendBusyResponse(context As HttpListenerContext)
        Try
            Logger.WriteDebug("Webserver - render busy, returning 503", LogLevel.Warn)
            Dim response = context.Response
            Dim buf As Byte() = System.Text.Encoding.UTF8.GetBytes("Renderer busy")
            response.StatusCode = HttpStatusCode.ServiceUnavailable
            response.StatusDescription = "Renderer busy"
            response.ContentType = "text/plain"
            response.ContentLength64 = buf.Length
            response.OutputStream.Write(buf, 0, buf.Length)
            response.Close()
        Catch ex As Exception
            Logger.WriteDebug("Webserver - SendBusyResponse: Exception ex=" & ex.ToString(), LogLevel.Warn)
        End Try
    End Sub

    ' Anforderung von Webseiten
    Private Sub HandleRequests()
        ' Accept loop on serverThread: GetContext blocks until a request arrives, and each context
        ' is dispatched to a pool task so the loop returns to accepting at once.
        Try
            listener.Start()
            UpdateWebserverStatus("Webserver: http://" & currentWebIp & ":" & currentWebPort, Color.Lime)
            Logger.WriteDebug($"WebServer - StartWebServer: Started on http://{currentWebIp}:{currentWebPort}", LogLevel.Info)
            While isRunning
                Try
                    Dim context = listener.GetContext()
                    Logger.WriteExtended("HTTP accepted url=" & context.Request.RawUrl)
                    Task.Run(
                        Sub()
                            ' With a count of one, Wait(0) never blocks, so a request arriving
                            ' while another renders is refused immediately instead of queuing.
                            ' Release sits in Finally so an exception in ProcessRequest cannot
                            ' leave the semaphore held.
                            If renderSemaphore.Wait(0) Then
                                Try
                                    ProcessRequest(context)
                                Finally
                                    renderSemaphore.Release()
                                End Try
                            Else
                                Logger.WriteExtended("HTTP busy url=" & context.Request.RawUrl)
                                SendBusyResponse(context)
                            End If
                        End Sub)
                Catch ex As HttpListenerException
                    ' Wird geworfen, wenn der Listener sauber gestoppt wird
                    Exit While
                End Try
            End While
        Catch ex As Exception
            ' Any other failure, such as listener.Start being refused the prefix, ends the loop
            ' and clears isRunning, so a later StartWebServer call is not blocked by the running
            ' check.
            isRunning = False
            UpdateWebserverStatus("Webserver start error", Color.OrangeRed)
            Logger.WriteDebug("Webserver - HandleRequests: Exception ex=" & ex.ToString(), LogLevel.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Only logs unless isRunning is set. Stopping the listener makes the blocked GetContext throw
    ''' HttpListenerException, which ends the accept loop; the thread then gets 500 ms before Abort.
    ''' Requests already dispatched to tasks are not awaited.
    ''' </summary>
    Public Sub ShutDownWebserver()
        Try
            Logger.WriteDebug("WebServer - ShutDownWebServer: trying to shutdown!", LogLevel.State)
            If isRunning Then
                isRunning = False
                If listener IsNot Nothing Then
                    If listener.IsListening Then
                        listener.Stop()
                    End If
                    listener.Close()
                    ' Clearing the field means that a later StartWebServer builds a fresh
                    ' listener.
                    listener = Nothing
                End If
                If serverThread IsNot Nothing AndAlso serverThread.IsAlive Then
                    If Not serverThread.Join(500) Then
                        serverThread.Abort()
                    End If
                End If
                ' Updates the status label through the Form1 default instance, going through
                ' BeginInvoke when called off the UI thread.
                If My.Forms.m_Form1 IsNot Nothing AndAlso Not Form1.IsDisposed Then
                    If Form1.InvokeRequired Then
                        Form1.BeginInvoke(Sub()
                                              Form1.lblWebserverInfo.Text = "Webserver stopped"
                                              Form1.lblWebserverInfo.Visible = True
                                              Form1.lblWebserverInfo.ForeColor = Color.Gray
                                          End Sub)
                    Else
                        Form1.lblWebserverInfo.Text = "Webserver stopped"
                        Form1.lblWebserverInfo.Visible = True
                        Form1.lblWebserverInfo.ForeColor = Color.Gray
                    End If
                End If
            End If
            Logger.WriteDebug("WebServer - ShutDownWebServer: shutdown complete!", LogLevel.Info)
        Catch ex As HttpListenerException
            Logger.WriteDebug("Webserver: ShutDownWebServer: Exception ex=" & ex.ToString(), LogLevel.Warn)
        Catch ex As ObjectDisposedException
            Logger.WriteDebug("Webserver: ShutDownWebServer: Exception ex=" & ex.ToString(), LogLevel.Warn)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' SICHERE KOPIE: Vermeidet "Objekt wird bereits in einem anderen Thread verwendet"
    ''' Verwendet DrawImageUnscaled() statt Clone()
    ''' </summary>
    Private Function SafeCopyBitmap(src As Bitmap) As Bitmap
        ' Returns a new bitmap, owned by the caller, drawn from src. It returns Nothing for a
        ' null, empty or uncopyable source, and exceptions are logged rather than thrown.
        If src Is Nothing Then Return Nothing
        Try
            If src.Width <= 0 OrElse src.Height <= 0 Then Return Nothing

            Dim pf = src.PixelFormat
            ' Graphics.FromImage cannot draw onto indexed pixel formats, so 1- and 4-bit sources
            ' get a 32-bit ARGB copy. DontCare and Undefined do not name a concrete format and are
            ' mapped the same way.
            If pf = PixelFormat.DontCare OrElse pf = PixelFormat.Undefined OrElse pf = PixelFormat.Format1bppIndexed OrElse pf = PixelFormat.Format4bppIndexed Then pf = PixelFormat.Format32bppArgb

            ' Erstelle neue Bitmap & zeichne statt Clone()
            Dim copy As New Bitmap(src.Width, src.Height, pf)
            Using g = Graphics.FromImage(copy)
                g.DrawImageUnscaled(src, 0, 0)
            End Using

            Return copy
        Catch ex As Exception
            Logger.WriteDebug("WebServer - SafeCopyBitmap(): exception " & ex.ToString(), LogLevel.Warn)
            Return Nothing
        End Try
    End Function

    Private Function GetMapImage(_greyline As Boolean _
                                 , _twilightlines As Boolean _
                                 , _greylinelegend As Boolean _
                                 , _spots As Boolean _
                                 , _map As String _
                                 , _hires As Boolean _
                                 , _blobs As Boolean _
                                 , _lat As String _
                                 , _lon As String _
                                 , _zoom As String _
                                 , _iss As Boolean _
                                 , _beam As Boolean _
                                 , spotTable As DataTable _
                                 , _brightness As Integer _
                                 , _contrast As Integer _
                                 , _greylinecolor As Integer _
                                 , _beamcolor As Integer _
                                 , _beamcolorcenter As Integer _
                                 , _prop As Boolean _
                                 , _aurora As Boolean _
                                 , _propband As String _
                                 , _propmode As String _
                                 , _propwidth As Integer _
                                 , _propminutes As Integer) As Bitmap
        ' Renders through webMapRenderer, then either crops a zoomed window (hires) or halves the
        ' size (otherwise), and stores a copy in the cache. On any exception it falls back to a
        ' copy of the cached map, or returns Nothing. The caller owns and disposes the result.
        Dim renderedMap As Bitmap = Nothing
        Dim debugParams As String = $"map={_map}, spots={_spots}, prop={_prop}, aurora={_aurora}, greyline={_greyline}, hires={_hires}"

        Try
            ' Home position, beam azimuth and beam width are read from the live form at render
            ' time, not from request parameters.
            Dim renderRequest As New MapRenderRequest() With {
                .MapStyle = _map,
                .ShowGreyline = _greyline,
                .ShowTwilightLines = _twilightlines,
                .ShowGreylineLegend = _greylinelegend,
                .ShowSpots = _spots,
                .ShowBlobs = _blobs,
                .ShowISS = _iss,
                .ShowBeam = _beam,
                .ShowPropagation = _prop,
                .ShowAurora = _aurora,
                .Brightness = _brightness,
                .Contrast = _contrast,
                .GreylineColor = _greylinecolor,
                .BeamColor = _beamcolor,
                .BeamCenterColor = _beamcolorcenter,
                .PropBand = _propband,
                .PropMode = _propmode,
                .PropWidth = _propwidth,
                .PropMinutes = _propminutes,
                .SpotTable = spotTable,
                .HomeLat = Form1.Current.homelocatorLat,
                .HomeLon = Form1.Current.homelocatorLon,
                .BeamAzimuth = Form1.Current.beamAzimuth,
                .BeamWidth = Form1.Current.beamWidth
            }

            Dim renderWatch As Stopwatch = Stopwatch.StartNew()
            Dim rendered As Bitmap = webMapRenderer.Render(renderRequest)
            ' rendererMs measures the renderer alone, while renderWatch keeps running through the
            ' copy, so the later 2 s check covers both steps.
            Dim rendererMs As Long = renderWatch.ElapsedMilliseconds

            If rendered Is Nothing Then Return Nothing

            Dim copyWatch As Stopwatch = Stopwatch.StartNew()
            ' The renderer output is copied into a separate bitmap and disposed right away, so
            ' cropping and resizing work only on the copy.
            renderedMap = SafeCopyBitmap(rendered)
            copyWatch.Stop()
            rendered.Dispose()
            renderWatch.Stop()
            If renderWatch.ElapsedMilliseconds > 2000 Then
                Logger.WriteDebug("Webserver - GetMapImage: render and bitmap copy took " & renderWatch.ElapsedMilliseconds & " ms (" & debugParams & ")", LogLevel.Warn)
            End If
            If copyWatch.ElapsedMilliseconds > 500 Then
                Logger.WriteDebug("Webserver - GetMapImage: SafeCopyBitmap took " & copyWatch.ElapsedMilliseconds & " ms (" & debugParams & ")", LogLevel.Warn)
            End If
            If renderedMap Is Nothing Then Return Nothing

            ' Hires/lowres mix
            Dim mapImage As Bitmap = Nothing
            If _hires Then
                Dim hiresWatch As Stopwatch = Stopwatch.StartNew()
                Dim newLat As Double
                Dim newLon As Double
                Dim newZoom As Double
                ' Cropping happens only when helper.ValidateMapParameters accepts lat, lon and
                ' zoom and the zoom exceeds 1; otherwise a full-size copy of the rendered map is
                ' returned.
                If helper.ValidateMapParameters(_lat, _lon, _zoom, newLat, newLon, newZoom) Then
                    If newZoom > 1 Then
                        Dim centerX As Integer = My.Forms.Map.ConvertLatLonToXY(newLat, newLon, renderedMap.Width, renderedMap.Height, 1).X
                        Dim centerY As Integer = My.Forms.Map.ConvertLatLonToXY(newLat, newLon, renderedMap.Width, renderedMap.Height, 1).Y

                        ' The crop keeps a 2:1 window centred on the point and clamped inside the
                        ' map. For example, a 4000 by 2000 map at zoom 4 gives a 1000 by 500
                        ' window. A centre at x=3900, y=100 then yields cropX = min(3400, 3000) =
                        ' 3000 and cropY = max(0, -150) = 0.
                        Dim cropWidth As Integer = CInt(renderedMap.Width / newZoom)
                        Dim cropHeight As Integer = CInt(cropWidth / 2)

                        Dim cropX As Integer = Math.Max(0, centerX - (cropWidth \ 2))
                        Dim cropY As Integer = Math.Max(0, centerY - (cropHeight \ 2))

                        cropX = Math.Min(cropX, renderedMap.Width - cropWidth)
                        cropY = Math.Min(cropY, renderedMap.Height - cropHeight)

                        Dim cropRect As New Rectangle(cropX, cropY, cropWidth, cropHeight)
                        Using croppedImage = renderedMap.Clone(cropRect, renderedMap.PixelFormat)
                            mapImage = SafeCopyBitmap(croppedImage)
                        End Using
                    End If
                End If
                If mapImage Is Nothing Then mapImage = SafeCopyBitmap(renderedMap)
                hiresWatch.Stop()
                If hiresWatch.ElapsedMilliseconds > 500 Then
                    Logger.WriteDebug("Webserver - GetMapImage: hires processing took " & hiresWatch.ElapsedMilliseconds & " ms (" & debugParams & ", zoom=" & _zoom & ")", LogLevel.Warn)
                End If
            Else
                Dim resizeWatch As Stopwatch = Stopwatch.StartNew()
                ' Output without hires is half the rendered size in each dimension, drawn with
                ' bicubic interpolation; for example, 4000 by 2000 becomes 2000 by 1000.
                Dim targetWidth As Integer = renderedMap.Width \ 2
                Dim targetHeight As Integer = renderedMap.Height \ 2
                Using resized As New Bitmap(targetWidth, targetHeight)
                    Using g As Graphics = Graphics.FromImage(resized)
                        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        g.DrawImage(renderedMap, 0, 0, targetWidth, targetHeight)
                    End Using
                    mapImage = SafeCopyBitmap(resized)
                End Using
                resizeWatch.Stop()
                If resizeWatch.ElapsedMilliseconds > 500 Then
                    Logger.WriteDebug("Webserver - GetMapImage: resize processing took " & resizeWatch.ElapsedMilliseconds & " ms (" & debugParams & ")", LogLevel.Warn)
                End If
            End If

            ' Cache the current map
            If mapImage IsNot Nothing Then
                ' The cache holds its own copy, so the caller may dispose mapImage freely. The
                ' replaced bitmap is disposed only after the lock is released.
                Dim oldCacheBitmap As Bitmap = Nothing
                SyncLock cacheLock
                    oldCacheBitmap = lastGoodMap
                    lastGoodMap = SafeCopyBitmap(mapImage)
                    lastGoodTimestamp = DateTime.UtcNow
                End SyncLock
                If oldCacheBitmap IsNot Nothing Then
                    oldCacheBitmap.Dispose()
                End If
            End If

            If rendererMs > 2000 AndAlso mapImage IsNot Nothing Then
                Logger.WriteDebug("Webserver - GetMapImage: web renderer alone took " & rendererMs & " ms (" & debugParams & ")", LogLevel.Warn)
            End If

            Return mapImage

        Catch ex As Exception
            Logger.WriteDebug("Webserver - GetMapImage: Exception ex=" & ex.ToString() & " (" & debugParams & ")", LogLevel.Error)
            ' Fallback path: the cached map is copied under the lock. If the copy fails, the cache
            ' entry is disposed and cleared so later failures do not retry it.
            SyncLock cacheLock
                If lastGoodMap IsNot Nothing Then
                    Dim age = (DateTime.UtcNow - lastGoodTimestamp).TotalSeconds
                    Logger.WriteDebug($"Webserver - GetMapImage: returning cached lastGoodMap (age={age:N0}s)", LogLevel.Info)
                    Dim cacheCopy = SafeCopyBitmap(lastGoodMap) ' Kopie statt Original zurückgeben, um Threading/Cloning-Konflikte zu vermeiden
                    If cacheCopy IsNot Nothing Then
                        Return cacheCopy
                    Else
                        Logger.WriteDebug("Webserver - Cache bitmap invalid, clearing cache", LogLevel.Warn)
                        lastGoodMap.Dispose()
                        lastGoodMap = Nothing
                    End If
                End If
            End SyncLock
            Logger.WriteDebug("Webserver - GetMapImage: no cached map available, returning Nothing", LogLevel.Warn)
            Return Nothing

        Finally
            ' renderedMap is only an intermediate, and every bitmap returned from here is a
            ' separate copy, so it is disposed on all paths, including the fallback.
            If renderedMap IsNot Nothing Then renderedMap.Dispose() ' Cleanup to free memory
        End Try
    End Function

    Private Function GetMapUnavailableMessage(showIss As Boolean) As String
        ' The ISS explanation is returned only when the request asked for ISS and the ISS manager
        ' reports that no TLE data is available.
        If showIss AndAlso Form1.ISSManager IsNot Nothing AndAlso Not Form1.ISSManager.TLEDataAvailable Then
            Return "Map not available: " & Form1.ISSManager.GetIssNoTleStatusText()
        End If

        Return "Map not available"
    End Function

    ''' <summary>
    ''' Sends 5000 GET requests (100 concurrent tasks of 50 each) for the default map with spots
    ''' through one shared HttpClient. Every failure is swallowed, including the 503 replies the
    ''' single render slot produces under load. As an Async Sub, its completion cannot be awaited by
    ''' callers.
    ''' </summary>
    Public Async Sub StressTestWebServer()
        Dim endpoint As String = $"http://{currentWebIp}:{currentWebPort}/?map=default&spots=1"
        Dim client As New HttpClient()
        Dim tasks As New List(Of Task)
        For i As Integer = 1 To 100
            tasks.Add(Task.Run(Async Function()
                                   For j As Integer = 1 To 50
                                       Try
                                           Await client.GetByteArrayAsync(endpoint)
                                       Catch
                                       End Try
                                   Next
                               End Function))
        Next
        Await Task.WhenAll(tasks)
    End Sub

End Module
