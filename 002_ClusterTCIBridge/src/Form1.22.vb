' ReloadLog refreshes the in-memory QSO log from the source named by QSOImportType. It reads that
' source's path from the QSOImport section of the ini file, and for some sources also a table or
' contest list, then awaits the matching loader. After the loader it writes the QSO and
' worked-country counts from Globals.QsoData into lblADIFInfo. The reload timer awaits ReloadLog
' on each tick and turns any exception into a warning. A double-clicked ticker entry restores and
' activates the form, then runs the action for the spot row that matches the entry.
Imports System.Data.SQLite
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json
Imports One_Sgp4.Structure

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Each branch follows the same order: read the configured path, validate it, store it in the
    ''' form field, await the loader, then update the label. A validation failure returns before the
    ''' loader runs, so lblADIFInfo keeps its previous text.
    ''' </summary>
    Private Async Function ReloadLog() As Task

        ' While Globals.QsoData.LoadFinished is False, nothing is read or reloaded and the label
        ' is left as it is.
        If Globals.QsoData.LoadFinished = False Then
            Logger.WriteDebug($"Form1() Reload Adif. Exiting, LoadFinished is false", LogLevel.DebugLevel)
            Return
        End If


        ' --- Adif Import ---
        If QSOImportType = "adif" Then

            ' Controllo filepath in ini
            Dim adifpath As String = INI_ReadValueFromFile("QSOImport", "AdifPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload Adif. Filepath from settings: {adifpath}", LogLevel.DebugLevel)
            ' ADIF is the only source that falls back instead of returning when the configured
            ' file is blank or missing.
            If (Not String.IsNullOrWhiteSpace(adifpath) AndAlso File.Exists(adifpath)) Then
                Me.AdifPath = adifpath
                Logger.WriteDebug($"Form1() Adif filepath {adifpath} found! Using for adif importer", LogLevel.Info)
            Else
                ' With an empty AdifPath setting, this resolves to all.adi beside the executable.
                ' LoadAdifAsync is still called even if that file does not exist.
                Me.AdifPath = Path.Combine(Application.StartupPath, "all.adi")
                Logger.WriteDebug($"Form1() Adif filepath {adifpath} not found. Using all.adi in application directory!", LogLevel.Warn)
            End If

            ' The label is written only after the await completes, so the counts come from the
            ' data this call just loaded.
            Await LoadAdifAsync(Me.AdifPath)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from ADIF. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): ADIF import manually started", LogLevel.Info)


            ' --- Log4OM Import ---
        ElseIf QSOImportType = "sqlite" OrElse QSOImportType = "log4om" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "Log4OMPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload Log4OM. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            ' A blank or missing path returns here, and Me.Log4OMPath keeps whatever value it held
            ' before.
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.Log4OMPath = logpath
                Logger.WriteDebug($"Form1() Log4OM filepath {logpath} found! Using for Log4OM importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() Log4OM filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If

            Await LoadLog4OMAsync(Me.Log4OMPath)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from Log4OM. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): Log4OM import manually started", LogLevel.Info)


            ' --- LogHX Import ---
        ElseIf QSOImportType = "loghx" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "LogHXPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload LogHX. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.LogHXPath = logpath
                Logger.WriteDebug($"Form1() LogHX filepath {logpath} found! Using for loghx importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() LogHX filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If
            ' LogHX needs both a file and a table name. Me.LogHXPath has already been updated at
            ' this point, so an empty table setting returns after changing the path but before
            ' loading.
            Dim logtable As String = INI_ReadValueFromFile("QSOImport", "LogHXTable", "", inifile)
            Logger.WriteDebug($"Form1() Reload LogHX. Table from settings: {logtable}", LogLevel.DebugLevel)
            If Not String.IsNullOrWhiteSpace(logtable) Then
                Me.LogHXTable = logtable
                Logger.WriteDebug($"Form1() LogHX Table {logtable} found!", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() LogHX Table {logtable} is not configured!", LogLevel.Warn)
                Return
            End If

            Await LoadLogHXAsync(Me.LogHXPath, Me.LogHXTable)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from LogHX. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): LogHX import manually started", LogLevel.Info)


            ' --- N1MM Import ---
        ElseIf QSOImportType = "n1mm" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "N1MMPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload N1MM. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.N1MMPath = logpath
                Logger.WriteDebug($"Form1() N1MM filepath {logpath} found! Using for n1mm importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() N1MM filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If
            ' N1MM needs both a file and a non-empty contest list. As with LogHX, the path field
            ' is set before the list is checked.
            Dim logcontests As String = INI_ReadValueFromFile("QSOImport", "N1MMContests", "", inifile)
            Logger.WriteDebug($"Form1() Reload LogHX. Table from settings: {logcontests}", LogLevel.DebugLevel)
            If Not String.IsNullOrWhiteSpace(logcontests) Then
                ' The split is on commas only and nothing is trimmed. For example, "CQWW, ARRL"
                ' yields "CQWW" and " ARRL" with a leading space, and a trailing comma yields an
                ' empty last element.
                Me.N1MMContests = logcontests.Split(","c)
                Logger.WriteDebug($"Form1() N1MM contests {logcontests} found!", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() N1MM contests is not configured!", LogLevel.Warn)
                Return
            End If

            Await LoadN1MMAsync(Me.N1MMPath, Me.N1MMContests)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from N1MM. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): N1MM import manually started", LogLevel.Info)


            ' --- Swisslog Import ---
        ElseIf QSOImportType = "swisslog" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "SwisslogPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload Swisslog. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.SwisslogPath = logpath
                Logger.WriteDebug($"Form1() Swisslog filepath {logpath} found! Using for Swisslog importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() Swisslog filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If

            Await LoadSwisslogAsync(Me.SwisslogPath)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from Swisslog. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): Swisslog import manually started", LogLevel.Info)


            ' --- RUMLogNG Import ---
        ElseIf QSOImportType = "rumlogng" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "RUMLogNGPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload RUMLogNG. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.RUMLogNGPath = logpath
                Logger.WriteDebug($"Form1() RUMLogNG filepath {logpath} found! Using for RUMLogNG importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() RUMLogNG filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If

            Await LoadRUMLogNGAsync(Me.RUMLogNGPath)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from RUMLogNG. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): RUMLogNG import manually started", LogLevel.Info)


            ' --- DXLog Import ---
        ElseIf QSOImportType = "dxlog" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "DXLogPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload DXLog. Filepath(s) from settings: {logpath}", LogLevel.DebugLevel)

            ' DXLog is the only source that accepts several files in one setting, separated by
            ' semicolons.
            If Not String.IsNullOrWhiteSpace(logpath) Then
                ' Supporta sia singolo path che multipli separati da ';'
                Dim filePaths = logpath.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' Empty segments are dropped by the split, and missing files are filtered out
                ' here. For example, "a.dxl;;b.dxl" with only a.dxl on disk leaves one valid path.
                Dim validPaths = filePaths.Where(Function(f) File.Exists(f)).ToList()

                If validPaths.Count > 0 Then
                    ' The field is rebuilt from the existing files only, so the loader receives
                    ' "a.dxl" from the example above. The load goes ahead as long as at least one
                    ' configured file exists.
                    Me.DXLogPath = String.Join(";", validPaths)
                    Logger.WriteDebug($"Form1() DXLog valid file(s) found: {Me.DXLogPath}", LogLevel.Info)
                    Await LoadDXLogAsync(Me.DXLogPath)

                    ' Label QSO and country updated
                    lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from DXLog. {Globals.QsoData.WorkedCountriesCount} countries worked."
                    Logger.WriteDebug($"Form1(): DXLog import manually started", LogLevel.Info)
                Else
                    ' The load is skipped only when none of the listed files exists.
                    Logger.WriteDebug($"Form1() DXLog no valid file found in: {logpath}", LogLevel.Warn)
                    Return
                End If
            Else
                Logger.WriteDebug($"Form1() DXLog path empty!", LogLevel.Warn)
                Return
            End If

            ' --- Twigger Import ---
        ElseIf QSOImportType = "twigger" Then
            ' Twigger, QLog and DXLab use the single-file pattern. A blank or missing path returns
            ' before the loader is called.
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "TwiggerPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload Twigger. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.TwiggerPath = logpath
                Logger.WriteDebug($"Form1() Twigger filepath {logpath} found! Using for Twigger importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() Twigger filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If

            Await LoadTwiggerAsync(Me.TwiggerPath)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from Twigger. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): Twigger import manually started", LogLevel.Info)

            ' --- QLog Import ---
        ElseIf QSOImportType = "qlog" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "QLogPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload QLog. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.QLogPath = logpath
                Logger.WriteDebug($"Form1() QLog filepath {logpath} found! Using for QLog importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() QLog filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If

            Await LoadQLogAsync(Me.QLogPath)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from QLog. {Globals.QsoData.WorkedCountriesCount} countries worked."

            Logger.WriteDebug($"Form1(): QLog import manually started", LogLevel.Info)

            ' --- DXLab Import ---
        ElseIf QSOImportType = "dxlab" Then
            Dim logpath As String = INI_ReadValueFromFile("QSOImport", "DXLabPath", "", inifile)
            Logger.WriteDebug($"Form1() Reload DXLab. Filepath from settings: {logpath}", LogLevel.DebugLevel)
            If (Not String.IsNullOrWhiteSpace(logpath) AndAlso File.Exists(logpath)) Then
                Me.DXLabPath = logpath
                Logger.WriteDebug($"Form1() DXLab filepath {logpath} found! Using for DXLab importer", LogLevel.Info)
            Else
                Logger.WriteDebug($"Form1() DXLab filepath {logpath} not found!", LogLevel.Warn)
                Return
            End If

            Await LoadDXLabAsync(Me.DXLabPath)

            ' Label QSO and paese aggiornata
            lblADIFInfo.Text = $"{Globals.QsoData.QSOCount} QSOs loaded from DXLab. {Globals.QsoData.WorkedCountriesCount} countries worked."

            ' Any QSOImportType that matches none of the branches falls past them all, so nothing
            ' is loaded and nothing is logged.
            Logger.WriteDebug($"Form1(): DXLab import manually started", LogLevel.Info)

        End If

    End Function

    ''' <summary>
    ''' This is an Async Sub event handler, so an exception escaping it would be raised on the UI
    ''' thread rather than returned to a caller. The Try block catches it and logs only the message,
    ''' and the timer goes on ticking.
    ''' </summary>
    Private Async Sub logReloadTimer_Tick(sender As Object, e As EventArgs) Handles logReloadTimer.Tick

        Try
            Await ReloadLog()
        Catch ex As Exception
            ' Only ex.Message is written, at Warn level.
            Logger.WriteDebug($"LogReloadTimer error: {ex.Message}", LogLevel.Warn)

        End Try

    End Sub

    ''' <summary>
    ''' Called with the ticker entry the user double-clicked; a Nothing entry is ignored before the
    ''' form is touched.
    ''' </summary>
    Private Async Sub HandleTickerEntryDoubleClicked(entry As TickerEntry)
        If entry Is Nothing Then Exit Sub

        ' The form is made visible and restored to Normal before BringToFront and Activate. This
        ' way a hidden or minimized window actually comes into view and takes focus.
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
        Me.Activate()

        ' SelectSpotRow maps the entry to a spot row. When it returns Nothing, only the window is
        ' brought forward and no spot action runs.
        Dim row = SelectSpotRow(entry)
        If row IsNot Nothing Then
            ' The action is awaited so it finishes before the handler ends. Because this is an
            ' Async Sub, any exception from it is not caught here.
            Await ExecuteSpotRowActionAsync(row)
        End If
    End Sub


End Class
