' Prepares the shortwave station list behind the SWL feature. A deferred timer tick starts
' initialization, which first makes sure a local swl.csv exists: it offers a download when the
' file is missing, and once per session offers an update when the online copy differs. It then
' loads swl.csv and the optional swl-user.csv into SWLDataList, sorted by frequency. Overlapping
' callers await one shared load through swlInitializationTask, and swlDataAlreadyLoaded
' short-circuits later calls until an installed update clears it.
Imports One_Sgp4
Imports System.Data
Imports System.Data.SQLite
Imports System.IO
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Windows.Forms
Imports System.Management
Imports System.IO.Ports
Imports Newtonsoft.Json.Linq
Imports System.IO.Compression
Imports System.Threading.Tasks

Partial Public Class Form1

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fetches and validates a candidate CSV through DataFileUpdate and installs it over
    ''' targetPath; no valid candidate or any exception yields False and leaves the local file in
    ''' place.
    ''' </summary>
    Private Async Function DownloadLatestSwlCsvAsync(targetPath As String) As Task(Of Boolean)
        Try
            Using update As DataFileUpdate = Await DataFileUpdate.PrepareAsync(
                    targetPath,
                    GetSwlCsvCandidateUrls(),
                    AddressOf DataFileUpdate.ValidateSwlCsv)
                If update Is Nothing Then
                    Return False
                End If

                update.Install()
                ' Clearing the loaded flag makes the next EnsureSwlDataLoadedAsync reread the
                ' file, and marking the online check done skips a second comparison against a file
                ' just fetched.
                swlDataAlreadyLoaded = False
                swlOnlineCheckCompleted = True
                Return True
            End Using
        Catch ex As Exception
            Logger.WriteDebug("SWL download: local file retained. " & ex.Message, LogLevel.Warn)
            Return False
        End Try
    End Function

    Private Async Function EnsureSwlCsvReadyAsync() As Task(Of Boolean)
        Dim target As String = Path.Combine(Application.StartupPath, "swl.csv")

        If Not File.Exists(target) Then
            Logger.WriteDebug("Form1: SWL CSV missing. Prompting for download.", LogLevel.Info)
            Const missingText As String = "SWL.csv missing. Download the latest from eibispace.de?"
            Dim result As DialogResult = MessageBox.Show(missingText, "SWL", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If result = DialogResult.Yes Then
                Dim downloadOk As Boolean = Await DownloadLatestSwlCsvAsync(target)
                If downloadOk Then
                    Logger.WriteDebug("Form1: SWL CSV downloaded successfully.", LogLevel.Info)
                    Return True
                Else
                    MessageBox.Show("Downloading SWL.csv failed.", "SWL", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Else
                Logger.WriteDebug("SWL: station list download declined; spot sending preference unchanged.", LogLevel.Info)
                Return False
            End If
        End If

        ' The flag is set before the first await, so the online comparison runs at most once per
        ' session, even if another call arrives while this one is waiting.
        If Not swlOnlineCheckCompleted Then
            swlOnlineCheckCompleted = True
            Try
                Dim update As DataFileUpdate = Await DataFileUpdate.PrepareAsync(
                        target,
                        GetSwlCsvCandidateUrls(),
                        AddressOf DataFileUpdate.ValidateSwlCsv)
                If update IsNot Nothing Then
                    Using update
                        ' The prompt is shown only when the content differs and the form is still
                        ' alive and not shutting down.
                        If update.HasChanges AndAlso Not IsDisposed AndAlso Not Disposing AndAlso Not isShuttingDown Then
                            Const updateText As String = "The online EiBi station list differs from your local SWL.csv. Update it now?"
                            If MessageBox.Show(Me, updateText, "SWL update", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                update.Install()
                                swlDataAlreadyLoaded = False
                            End If
                        End If
                    End Using
                End If
            Catch ex As Exception
                Logger.WriteDebug("SWL update: local file retained. " & ex.Message, LogLevel.Warn)
            End Try
        End If

        ' True whenever a local file exists, even if the update was declined or failed.
        Return File.Exists(target)
    End Function

    Private Async Function EnsureSwlDataLoadedAsync() As Task(Of Boolean)
        If swlDataAlreadyLoaded Then
            Return SWLDataList.Count > 0
        End If

        ' An unfinished task is reused so concurrent callers share one load; a completed task is
        ' replaced, so a failed or empty load is retried on the next call.
        If swlInitializationTask Is Nothing OrElse swlInitializationTask.IsCompleted Then
            swlInitializationTask = LoadSwlStationListAsync()
        End If

        Return Await swlInitializationTask
    End Function

    Private Async Function LoadSwlStationListAsync() As Task(Of Boolean)
        ' EnsureSwlCsvReadyAsync runs first and may prompt the user before the disposal checks are
        ' evaluated.
        If Not (Await EnsureSwlCsvReadyAsync()) OrElse IsDisposed OrElse isShuttingDown Then
            Return False
        End If

        SWLDataList.Clear()
        ' User entries are appended after the main list, and the combined list is then sorted, so
        ' frequencies 9500 and 6000 from the two files end up ordered 6000, 9500.
        Await LoadSWLDataAsync(Path.Combine(Application.StartupPath, "swl.csv"))
        Await LoadSWLDataAsync(Path.Combine(Application.StartupPath, "swl-user.csv"))
        SWLDataList = SWLDataList.OrderBy(Function(x) x.Frequency).ToList()
        ' An empty result leaves the flag false, so later calls attempt the load again.
        swlDataAlreadyLoaded = SWLDataList.Count > 0
        Return swlDataAlreadyLoaded
    End Function

    Private Async Function InitializeSwlAsync() As Task
        If Not SWLEnabled AndAlso Not SWLAutostart Then
            Return
        End If

        Dim initialized As Boolean = Await EnsureSwlDataLoadedAsync()

        ' The periodic task runs only with loaded data and SWLEnabled; otherwise it is stopped.
        If initialized AndAlso SWLEnabled Then
            StartPeriodicSWLTask()
        Else
            StopPeriodicSWLTask(False, 5000)
        End If

        If initialized AndAlso SWLAutostart AndAlso Not IsDisposed AndAlso Not isShuttingDown Then
            ShowSWLForm()
        End If
    End Function

    Private Async Sub swlCsvCheckTimer_Tick(sender As Object, e As EventArgs) Handles swlCsvCheckTimer.Tick
        ' Stopping the timer makes this a one-shot deferred start, and the Try keeps exceptions
        ' inside this Async Sub.
        swlCsvCheckTimer.Stop()
        Try
            Await InitializeSwlAsync()
        Catch ex As Exception
            Logger.WriteDebug("Form1: deferred SWL initialization failed. Ex=" & ex.Message, LogLevel.Warn)
        End Try
    End Sub

End Class
