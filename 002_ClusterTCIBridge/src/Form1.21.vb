' Imports the database of one of several logging programs into the shared QSO totals while the
' form stays responsive. Each loader runs the same steps: bring the status label to the front,
' build a Progress that forwards percentages to set_progress, and wrap the importer's LoadAsync in
' a delegate. It then hands that delegate to RunWithImporterOverlayAsync, and finally logs and
' shows the totals read from QsoData. The loaders differ only in the importer, the path and the
' wording. Clicking the status label starts a reload through ReloadLog.
Imports Newtonsoft.Json.Linq
Imports GMap.NET.MapProviders
Imports GMap.NET
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.Data.SQLite

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Must run on the UI thread, because it sets lblADIFInfo directly and both the progress object
    ''' and the code after the await depend on the UI synchronization context.
    ''' </summary>
    Private Async Function LoadRUMLogNGAsync(rumlogpath As String) As Task
        Logger.WriteDebug($"InitApp() Starting RUMLogNG importer. CTY manager ready: {CTYManager IsNot Nothing}", LogLevel.Info)
        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading RUMLogNG database {RUMLogNGPath}. Please wait...."
        lblADIFInfo.BringToFront()

        ' Progress(Of Integer) captures the synchronization context at construction, so
        ' set_progress runs on the UI thread even when the importer reports from a worker task.
        ' Building it off the UI thread would lose that.
        Dim progress As IProgress(Of Integer) =
            New Progress(Of Integer)(AddressOf set_progress)

        ' No work starts until RunWithImporterOverlayAsync invokes the delegate. LoadAsync is
        ' started here on the UI thread (it reads Form1.CTYManager, whose default instance is per
        ' thread) and does its reading in its own Task.Run.
        Dim bgaRun As Func(Of Task) = Function() RUMLogNGData.LoadAsync(rumlogpath, progress)

        ' Execution resumes here only after the overlay runner has awaited the delegate. The
        ' continuation returns to the UI thread, which is what allows the label update below.
        Await RunWithImporterOverlayAsync(
    bgaRun, "Log importer running...")

        ' Totals are read from the shared QsoData state only after the await, once the importer's
        ' task has completed.
        Logger.WriteDebug($"Form1 - LoadRUMLogNGAsync() RUMLogNG loaded: {QsoData.WorkedCallsigns.Count} Callsigns, {QsoData.WorkedCountries.Count} Countries", LogLevel.Info)
        lblADIFInfo.Text = $"{QsoData.QSOCount} QSOs loaded from RUMLogNG. {QsoData.WorkedCountriesCount} countries worked."

    End Function

    Private Async Function LoadDXLogAsync(_dxlogpath As String) As Task
        Logger.WriteDebug($"InitApp() Starting DXLog importer. CTY manager ready: {CTYManager IsNot Nothing}", LogLevel.Info)
        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading DXLog database {DXLogPath}. Please wait...."
        lblADIFInfo.BringToFront()

        Dim progress As IProgress(Of Integer) =
            New Progress(Of Integer)(AddressOf set_progress)

        ' This uses the same deferred pattern as the RUMLogNG loader, so the lambda does nothing
        ' until the overlay runner invokes it.
        Dim bgaRun As Func(Of Task) = Function() DXLogData.LoadAsync(_dxlogpath, progress)

        Await RunWithImporterOverlayAsync(
    bgaRun, "Log importer running...")

        Logger.WriteDebug($"Form1 - LoadDXLogAsync() DXLog loaded: {QsoData.WorkedCallsigns.Count} Callsigns, {QsoData.WorkedCountries.Count} Countries", LogLevel.Info)
        lblADIFInfo.Text = $"{QsoData.QSOCount} QSOs loaded from DXLog. {QsoData.WorkedCountriesCount} countries worked."

    End Function

    ''' <summary>
    ''' This is the Twigger variant of the same sequence; only the importer, path and label text
    ''' differ.
    ''' </summary>
    Private Async Function LoadTwiggerAsync(_twiggerpath As String) As Task
        Logger.WriteDebug($"InitApp() Starting Twigger importer. CTY manager ready: {CTYManager IsNot Nothing}", LogLevel.Info)
        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading Twigger database {TwiggerPath}. Please wait...."
        lblADIFInfo.BringToFront()

        Dim progress As IProgress(Of Integer) =
            New Progress(Of Integer)(AddressOf set_progress)

        Dim bgaRun As Func(Of Task) = Function() TwiggerData.LoadAsync(_twiggerpath, progress)

        Await RunWithImporterOverlayAsync(
    bgaRun, "Log importer running...")

        Logger.WriteDebug($"Form1 - LoadTwiggerAsync() Twigger loaded: {QsoData.WorkedCallsigns.Count} Callsigns, {QsoData.WorkedCountries.Count} Countries", LogLevel.Info)
        lblADIFInfo.Text = $"{QsoData.QSOCount} QSOs loaded from Twigger. {QsoData.WorkedCountriesCount} countries worked."

    End Function

    ''' <summary>
    ''' This is the QLog variant of the same sequence, using QLogData as the importer.
    ''' </summary>
    Private Async Function LoadQLogAsync(_qlogpath As String) As Task
        Logger.WriteDebug($"InitApp() Starting QLog importer. CTY manager ready: {CTYManager IsNot Nothing}", LogLevel.Info)
        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading Qlog database {QLogPath}. Please wait...."
        lblADIFInfo.BringToFront()

        Dim progress As IProgress(Of Integer) =
            New Progress(Of Integer)(AddressOf set_progress)

        Dim bgaRun As Func(Of Task) = Function() QLogData.LoadAsync(_qlogpath, progress)

        Await RunWithImporterOverlayAsync(
    bgaRun, "Log importer running...")

        Logger.WriteDebug($"Form1 - LoadQLogAsync() Qlog loaded: {QsoData.WorkedCallsigns.Count} Callsigns, {QsoData.WorkedCountries.Count} Countries", LogLevel.Info)
        lblADIFInfo.Text = $"{QsoData.QSOCount} QSOs loaded from Qlog. {QsoData.WorkedCountriesCount} countries worked."

    End Function

    ''' <summary>
    ''' This is the DXLab variant of the same sequence, using DXLabData as the importer.
    ''' </summary>
    Private Async Function LoadDXLabAsync(_dxlabpath As String) As Task
        Logger.WriteDebug($"InitApp() Starting DXLab importer. CTY manager ready: {CTYManager IsNot Nothing}", LogLevel.Info)
        lblADIFInfo.Visible = True
        lblADIFInfo.Text = $"Loading DXLab database {DXLabPath}. Please wait...."
        lblADIFInfo.BringToFront()

        Dim progress As IProgress(Of Integer) =
            New Progress(Of Integer)(AddressOf set_progress)

        Dim bgaRun As Func(Of Task) = Function() DXLabData.LoadAsync(_dxlabpath, progress)

        Await RunWithImporterOverlayAsync(
    bgaRun, "Log importer running...")

        Logger.WriteDebug($"Form1 - LoadDXLabAsync() DXLab loaded: {QsoData.WorkedCallsigns.Count} Callsigns, {QsoData.WorkedCountries.Count} Countries", LogLevel.Info)
        lblADIFInfo.Text = $"{QsoData.QSOCount} QSOs loaded from DXLab. {QsoData.WorkedCountriesCount} countries worked."

    End Function
    ''' <summary>
    ''' Async Sub is needed because an event handler must be a Sub. An exception from ReloadLog is
    ''' raised on the UI context rather than returned to a caller.
    ''' </summary>
    Private Async Sub lblADIFInfo_Click(sender As Object, e As EventArgs) Handles lblADIFInfo.Click
        Await ReloadLog()
    End Sub

End Class
