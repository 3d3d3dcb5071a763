' Opens the SWL station-list window and runs the log importers for the main form. Each importer
' method makes lblADIFInfo visible with a loading message. It then wires a Progress(Of Integer) to
' set_progress so record counts reach the label on the UI thread. Next it hands the loader's task
' to RunWithImporterOverlayAsync, which shows a translucent swlloading overlay only if the task is
' still running after three seconds. After the await, each method logs and shows totals from
' Globals.QsoData. ShowSWLForm uses the shared swlWindowOpening flag to block reentry and always
' clears it in Finally.
Imports System.Data.SQLite
Imports Microsoft.Web.WebView2.Core
Imports GMap.NET.WindowsForms
Imports GMap.NET
Imports GMap.NET.WindowsForms.Markers
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography.Pkcs

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' If an SWL window is already open, it is restored and activated. Otherwise a loading form is
    ''' shown while the station data loads, and then the default SWL instance is shown. Callers
    ''' cannot await this Async Sub, so the flag below stops a second request from starting a
    ''' parallel load during the await.
    ''' </summary>
    Public Async Sub ShowSWLForm()
        If swlWindowOpening Then Return

        Dim swlWindow As SWL = Application.OpenForms.OfType(Of SWL).FirstOrDefault()

        If swlWindow IsNot Nothing Then
            If swlWindow.WindowState = FormWindowState.Minimized Then
                swlWindow.WindowState = FormWindowState.Normal
            End If
            swlWindow.Show()
            swlWindow.Activate()
            Return
        End If

        ' The flag is set before the first Await so calls made while data loads return at the
        ' guard above. Finally clears it on every path, including early returns and exceptions.
        swlWindowOpening = True
        Dim loadingForm As New swlloading()
        Try
            loadingForm.StartPosition = FormStartPosition.CenterScreen
            loadingForm.Label2.Text = Application.ProductName
            loadingForm.Opacity = 0.7
            loadingForm.Show()
            ' Yielding lets the message loop paint the loading form before the data load begins.
            Await Task.Yield()

            ' The window is not shown if loading reports failure, or if the form was disposed or
            ' shutdown began during the await. The loading form is still closed in Finally.
            If Not Await EnsureSwlDataLoadedAsync() OrElse IsDisposed OrElse isShuttingDown Then Return

            ' The default instance, which writeConnStatus reaches for FormatVFO.
            Dim newSwlWindow As SWL = SWL
            ' Tag hands the loading form to the SWL window. Finally closes and disposes it right
            ' after Show regardless, so SWL code reading Tag may find a disposed form.
            newSwlWindow.Tag = loadingForm
            newSwlWindow.Show()
        Catch ex As Exception
            ' Failures are logged as warnings instead of rethrown. An exception escaping an Async
            ' Sub would be raised on the UI synchronization context.
            Logger.WriteDebug("SWL: could not open station list. " & ex.ToString, LogLevel.Warn)
        Finally
            ' Close is skipped if the form is already disposed, and Dispose then releases it
            ' either way.
            If Not loadingForm.IsDisposed Then
                loadingForm.Close()
            End If
            loadingForm.Dispose()
            swlWindowOpening = False
        End Try

    End Sub



    ''' <summary>
    ''' Some importers can run for a long time. If they take longer than three
    ''' seconds, show swlloading overlay with the message in label1.
    ''' On completion remove the overlay if not already closed by user.
    ''' </summary>
    ''' <param name="operation">Operation to run.</param>
    ''' <param name="message">Message to go in label1</param>
    Private Async Function RunWithImporterOverlayAsync(operation As Func(Of Task), message As String) As Task
        Dim importerOverlay As swlloading = Nothing
        ' Calling operation starts the work immediately, so the delay below races against an
        ' import already in progress.
        Dim operationTask As Task = operation() '' Start the importer.
        Dim timerTask As Task = Task.Delay(TimeSpan.FromSeconds(3))

        ' Example: an import that finishes in 1.2 s wins WhenAny, so no overlay is created and the
        ' Await below just observes the finished task. One that takes 10 s loses to the 3 s delay,
        ' and the overlay stays up for about the remaining 7 s.
        Dim completedTask As Task = Await Task.WhenAny(operationTask, timerTask)

        ''' If 3 seconds have passed and the importer is still running
        ''' display the overlay with the message.

        If completedTask Is timerTask AndAlso Not operationTask.IsCompleted Then
            importerOverlay = New swlloading With {
                    .StartPosition = FormStartPosition.CenterScreen,
                    .Opacity = 0.7
               }
            importerOverlay.Label2.Text = Application.ProductName
            importerOverlay.Label1.Text = message
            importerOverlay.Show()
            ' Forces the overlay to paint now rather than on the next idle pass of the message
            ' loop.
            importerOverlay.Refresh()
        End If

        Try
            ' Awaiting rethrows any importer exception to the caller after Finally has closed the
            ' overlay. The delay task is simply left to expire.
            Await operationTask
        Finally
            If importerOverlay IsNot Nothing AndAlso Not importerOverlay.IsDisposed Then
                importerOverlay.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Progress handler of the log imports (runs on the UI thread through Progress): shows how many
    ''' records the importer has read so far.
    ''' </summary>
    Private Sub set_progress(value As Integer)
        lblADIFInfo.Text = $"Loading log... {value} records read. Please wait...."
    End Sub

    Private Async Function LoadAdifAsync(adifFilePath As String) As Task
        ''' The adif import runs asynchronously and reports its progress
        ''' through set_progress.

        Logger.WriteDebug(String.Format("LoadAdifAsync() Starting adif importer. CTY manager ready: {0}", CTYManager IsNot Nothing), LogLevel.Info)

        lblADIFInfo.Visible = True
        lblADIFInfo.Text = "Loading adif file " & adifFilePath & ". Please wait...."
        lblADIFInfo.BringToFront()

        ' Progress captures the synchronization context when it is constructed, so creating it
        ' here on the UI thread makes set_progress run on the UI thread.
        Dim adifprogress As New Progress(Of Integer)(AddressOf set_progress)

        ' The lambda defers the call so that the overlay helper is what starts the import.
        Await RunWithImporterOverlayAsync(Function() AdifData.LoadAsync(adifFilePath, adifprogress),
                                          "Log importer running...")

        ' The counts are read after the awaited import, so they reflect what the loader put into
        ' Globals.QsoData. If the import throws, this logging and the final label text are
        ' skipped.
        Logger.WriteDebug(String.Format("initApp() ADIF loaded: {0} Callsigns, {1} Countries", Globals.QsoData.WorkedCallsigns.Count, Globals.QsoData.WorkedCountries.Count), LogLevel.Info)
        lblADIFInfo.Text = String.Format("{0} QSOs loaded from ADIF. {1} countries worked.", Globals.QsoData.QSOCount, Globals.QsoData.WorkedCountriesCount)
    End Function

    ''' <summary>
    ''' Same sequence as LoadAdifAsync, with the Log4OM database path and loader.
    ''' </summary>
    Private Async Function LoadLog4OMAsync(log4omFilePath As String) As Task
        ''' For details see LoadAdifAsync() above

        Logger.WriteDebug(String.Format("InitApp() Starting Log4OM importer. " &
   "CTY manager ready: {0}", CTYManager IsNot Nothing), LogLevel.Info)

        lblADIFInfo.Visible = True
        lblADIFInfo.Text = "Loading Log4OM database " & log4omFilePath & ". Please wait...."
        lblADIFInfo.BringToFront()

        Dim log4omProgress As New Progress(Of Integer)(AddressOf set_progress)

        Await RunWithImporterOverlayAsync(Function() Log4OMData.LoadAsync(log4omFilePath, log4omProgress),
                            "Log importer running...")

        Logger.WriteDebug(String.Format("Form1 - LoadLog4OMAsync() Log4OM loaded: {0} Callsigns, {1} Countries", Globals.QsoData.WorkedCallsigns.Count, Globals.QsoData.WorkedCountries.Count), LogLevel.Info)
        lblADIFInfo.Text = String.Format("{0} QSOs loaded from Log4OM. {1} countries worked.", Globals.QsoData.QSOCount, Globals.QsoData.WorkedCountriesCount)
    End Function

    ''' <summary>
    ''' LogHX import: the table name is shown as the log in the label and is passed with the path to
    ''' LogHXData.LoadAsync.
    ''' </summary>
    Private Async Function LoadLogHXAsync(loghxpath As String, loghxtable As String) As Task
        Logger.WriteDebug(String.Format("InitApp() Starting LogHX importer. " &
   "CTY manager ready: {0}", CTYManager IsNot Nothing), LogLevel.Info)

        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading LogHX database {loghxpath} log {loghxtable}. Please wait...."
        lblADIFInfo.BringToFront()

        Dim loghxProgress As New Progress(Of Integer)(AddressOf set_progress)

        Await RunWithImporterOverlayAsync(Function() LogHXData.LoadAsync(loghxpath, loghxtable, loghxProgress),
                                "Log importer running...")

        Logger.WriteDebug(String.Format("Form1 - LoadLogHXAsync() LogHX loaded: {0} Callsigns, " &
            "{1} Countries", Globals.QsoData.WorkedCallsigns.Count, Globals.QsoData.WorkedCountries.Count), LogLevel.Info)

        lblADIFInfo.Text = String.Format("{0} QSOs loaded from LogHX. {1} countries worked.", Globals.QsoData.QSOCount, Globals.QsoData.WorkedCountriesCount)
    End Function

    ''' <summary>
    ''' N1MM import: the contest names are joined with commas only for the label text. The array
    ''' itself goes unchanged to N1MMData.LoadAsync.
    ''' </summary>
    Private Async Function LoadN1MMAsync(n1mmpath As String, n1mmcontests() As String) As Task
        Logger.WriteDebug(String.Format("InitApp() Starting N1MM importer. " &
   "CTY manager ready: {0}", CTYManager IsNot Nothing), LogLevel.Info)

        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading N1MM database {n1mmpath} log {String.Join(",", n1mmcontests)}. Please wait...."
        lblADIFInfo.BringToFront()

        Dim n1mmProgress As New Progress(Of Integer)(AddressOf set_progress)

        Await RunWithImporterOverlayAsync(Function() N1MMData.LoadAsync(n1mmpath, n1mmcontests, n1mmProgress),
                            "Log importer running...")

        Logger.WriteDebug(String.Format("Form1 - LoadN1MMAsync() N1MM loaded: {0} Callsigns, " &
            "{1} Countries", Globals.QsoData.WorkedCallsigns.Count, Globals.QsoData.WorkedCountries.Count), LogLevel.Info)
        lblADIFInfo.Text = String.Format("{0} QSOs loaded from N1MM. {1} countries worked.", Globals.QsoData.QSOCount, Globals.QsoData.WorkedCountriesCount)
    End Function

    ''' <summary>
    ''' Swisslog import follows the same label, progress and overlay sequence with a single database
    ''' path.
    ''' </summary>
    Private Async Function LoadSwisslogAsync(swisslogpath As String) As Task
        Logger.WriteDebug(String.Format("InitApp() Starting Swisslog importer. " &
            "CTY manager ready: {0}", CTYManager IsNot Nothing), LogLevel.Info)

        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading Swisslog database {swisslogpath}. Please wait...."
        lblADIFInfo.BringToFront()

        Dim swisslogProgress As New Progress(Of Integer)(AddressOf set_progress)

        Await RunWithImporterOverlayAsync(Function() SwisslogData.LoadAsync(swisslogpath, swisslogProgress),
                            "Log importer running...")

        Logger.WriteDebug(String.Format("Form1 - LoadSwisslogAsync() Swisslog loaded: {0} Callsigns, " &
            "{1} Countries", Globals.QsoData.WorkedCallsigns.Count, Globals.QsoData.WorkedCountries.Count), LogLevel.Info)
        lblADIFInfo.Text = String.Format("{0} QSOs loaded from Swisslog. {1} countries worked.", Globals.QsoData.QSOCount, Globals.QsoData.WorkedCountriesCount)
    End Function


End Class
