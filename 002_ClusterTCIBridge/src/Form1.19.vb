' Loads a semicolon-separated shortwave station list into SWLDataList, turning each row into an
' SWLData entry with parsed season dates, last-report month, UTC on-air times, country, language
' and band. A background loop then waits one minute and, every 30 minutes while TCI is connected,
' sends an AM spot for each entry that SWLData.GetMatchingEntries reports as on air. The GUIDs of
' spots already sent are kept in sentSWLGuids, so each airing is spotted only once. Both parts
' drive lblSWL, lblSWLCount and ToolTip1 to show the state. The last method opens the settings
' window behind a short-lived loading form.
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Entries are only ever appended to SWLDataList, so loading several files adds them together,
    ''' and duplicate lines are caught only within one file. A missing swl-user.csv is silently
    ''' ignored and leaves the labels untouched. Any other missing file throws an IOException, which
    ''' the catch below turns into an orange-red label.
    ''' </summary>
    Public Async Function LoadSWLDataAsync(filePath As String) As Task
        Try
            If Not IO.File.Exists(filePath) Then
                ' ToLower makes the match case-insensitive, so the user file counts as optional
                ' whatever the casing of its path.
                If filePath.ToLower.Contains("swl-user.csv") Then
                    Exit Function
                Else
                    Throw New IOException($"File not found: {filePath}")
                End If
            End If

            Logger.WriteDebug($"Form1 - LoadSWLDataAsync: Started {filePath}", LogLevel.Info)
            Me.lblSWL.ForeColor = Color.LimeGreen
            Me.lblSWLCount.Visible = True
            Me.lblSWLCount.ForeColor = Color.Lime

            Dim linesList As List(Of String)
            ' The whole file is read on a thread-pool thread. The reader is disposed only after
            ' that read has been awaited, so it is never closed under the running loop.
            Using sr As New StreamReader(filePath, System.Text.Encoding.Default)
                linesList = Await Task.Run(Function()
                                               Dim result As New List(Of String)()
                                               Dim nextLine As String
                                               Do
                                                   nextLine = sr.ReadLine()
                                                   If nextLine IsNot Nothing Then result.Add(nextLine)
                                               Loop While nextLine IsNot Nothing
                                               Return result
                                           End Function)
            End Using

            Dim seenLines As New HashSet(Of String)(StringComparer.Ordinal)
            Dim skippedCount As Integer = 0

            ' Starting at index 1 always skips the first line, treated as a header, so a file with
            ' only one line imports nothing.
            For i As Integer = 1 To linesList.Count - 1
                ' Me.line is a field, not a local, so both catch blocks can log the line that was
                ' being handled when an exception was thrown.
                Me.line = linesList(i).Trim()
                If String.IsNullOrWhiteSpace(Me.line) Then Continue For

                ' Duplicates are whole trimmed lines compared ordinally, so rows that differ only
                ' in case or inner spacing both get imported.
                If Not seenLines.Add(Me.line) Then
                    skippedCount += 1
                    Continue For
                End If

                ' Rows with fewer than 11 fields are dropped without being counted in
                ' skippedCount.
                Dim field As String() = Me.line.Split(";"c)
                If field.Length >= 11 Then
                    Dim LastReportDate As DateTime? = Nothing
                    Dim StartDate As DateTime? = Nothing
                    Dim EndDate As DateTime? = Nothing
                    Dim frequency As Double = 0

                    'Parse start ddmm
                    If Not String.IsNullOrWhiteSpace(field(9)) AndAlso field(9).Length = 4 Then
                        Dim day, month As Integer
                        ' For example, "0111" gives day 01 and month 11. The date always uses the
                        ' current year, and the day is checked against that year, so "2902" gives
                        ' a start date only in leap years.
                        If Integer.TryParse(field(9).Substring(0, 2), day) AndAlso Integer.TryParse(field(9).Substring(2, 2), month) AndAlso month >= 1 AndAlso month <= 12 AndAlso day >= 1 Then
                            If day <= Date.DaysInMonth(Date.Now.Year, month) Then
                                StartDate = New DateTime(Date.Now.Year, month, day)
                            End If
                        End If
                    End If
                    ' The end field may carry a report month in brackets, e.g. "3103[0324]" gives
                    ' end date 31 March and report month March 2024.
                    Dim EndDateStr As String = field(10)
                    If Not String.IsNullOrWhiteSpace(EndDateStr) Then
                        'Parse end ddmm
                        Dim parseDate As String = EndDateStr
                        If EndDateStr.Contains("[") Then
                            ' If '[' is the first character, parseDate is empty and no end date is
                            ' set, but the bracketed month is still read below.
                            parseDate = EndDateStr.Substring(0, EndDateStr.IndexOf("["c))
                        End If
                        Dim day, month As Integer
                        If Not String.IsNullOrWhiteSpace(parseDate) AndAlso parseDate.Length = 4 Then
                            If Integer.TryParse(parseDate.Substring(0, 2), day) AndAlso Integer.TryParse(parseDate.Substring(2, 2), month) AndAlso month >= 1 AndAlso month <= 12 AndAlso day >= 1 Then
                                If day <= Date.DaysInMonth(Date.Now.Year, month) Then
                                    EndDate = New DateTime(Date.Now.Year, month, day)
                                    ' A season that wraps the new year gets its end moved forward
                                    ' one year, or, while today is still before its end, its start
                                    ' moved back one. For example, start 0111 and end 3103 gives 1
                                    ' Nov this year to 31 Mar next year, and in February 1 Nov last
                                    ' year to 31 Mar this year.
                                    If StartDate.HasValue AndAlso EndDate.HasValue AndAlso EndDate < StartDate Then
                                        If Date.Now.Date <= EndDate.Value Then StartDate = StartDate.Value.AddYears(-1) Else EndDate = EndDate.Value.AddYears(1)
                                    End If
                                End If
                            End If
                        End If

                        'Parse [mmyy]
                        If EndDateStr.Contains("[") AndAlso EndDateStr.Contains("]") Then
                            ' Fewer than four characters after '[' give a shorter monthPart, which
                            ' the length check below ignores. Any exception ends the import of the
                            ' remaining lines, but entries already added are kept.
                            Dim monthPart As String = EndDateStr.Substring(EndDateStr.IndexOf("[") + 1, Math.Min(4, EndDateStr.Length - EndDateStr.IndexOf("[") - 1))
                            Dim reportMonth, reportYear As Integer
                            If monthPart.Length = 4 Then
                                If Integer.TryParse(monthPart.Substring(0, 2), reportMonth) AndAlso Integer.TryParse(monthPart.Substring(2, 2), reportYear) AndAlso reportMonth >= 1 AndAlso reportMonth <= 12 Then
                                    reportYear += 2000
                                    ' The month in [mmyy] must be 01 to 12, or no report date is
                                    ' set. The year is taken as 20yy, so [0324]
                                    ' becomes 1 March 2024.
                                    LastReportDate = New DateTime(reportYear, reportMonth, 1)
                                End If
                            End If
                        End If
                    End If

                    'Parse frequency field(0) Double
                    If Not Double.TryParse(field(0), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, frequency) Then Continue For

                    ' field(1) must hold "start-end" with a '-', or the line is skipped.
                    If Not field(1).Contains("-") Then Continue For
                    ' The field is split on every '-', and only the first two parts are used, e.g.
                    ' "0600-0800" gives 0600 as start and 0800 as end.
                    Dim startTimeUtc As TimeSpan = ParseTime(field(1).Split("-"c)(0))
                    Dim endTimeUtc As TimeSpan = ParseTime(field(1).Split("-"c)(1))
                    ' A new GUID is made on every load, so entries from a reload never match GUIDs
                    ' already in sentSWLGuids. A non-numeric Persistence becomes 0, and an unknown
                    ' country or language code becomes an empty string.
                    Dim swl As New SWLData With {
                        .Frequency = frequency,
                        .Starttime = startTimeUtc,
                        .Endtime = endTimeUtc,
                        .Days = field(2),
                        .ITUCountry = field(3),
                        .Station = field(4),
                        .LanguageCode = field(5),
                        .Target = field(6),
                        .Remarks = field(7),
                        .Persistence = If(Integer.TryParse(field(8), Nothing), Integer.Parse(field(8)), 0),
                        .Start = field(9),
                        .Stopp = field(10),
                        .GUID = Guid.NewGuid(),
                        .LastHeardDate = LastReportDate,
                        .StartDate = StartDate,
                        .EndDate = EndDate,
                        .Country = helper.SWLCountryDictionary.GetValueOrDefault(field(3), ""),
                        .Language = helper.SWLLanguageCodes.GetValueOrDefault(field(5), ""),
                        .Band = helper.GetSWLBandForFrequency(frequency)
                    }

                    SWLDataList.Add(swl)
                End If
            Next i

            ' The count shown is the size of the whole list, including entries from earlier loads.
            ToolTip1.SetToolTip(Me.lblSWL, "SWL station list: " & SWLDataList.Count & " entries loaded.")
            Me.lblSWLCount.Text = CStr(SWLDataList.Count)
            Logger.WriteDebug($"Form1 - LoadSWLDataAsync: Completed {filePath}! Imported entries, total now: {SWLDataList.Count}", LogLevel.Info)
            Logger.WriteDebug($"Form1 - LoadSWLDataAsync: Skipped (duplicates) {skippedCount}", LogLevel.Info)
        Catch ex As IOException
            ' Both handlers set the same error state. Entries added before the failure stay in
            ' SWLDataList even though the count label is hidden.
            Logger.WriteDebug($"Form1 - LoadSWLDataAsync: Error importing from {filePath}. Line={Me.line} Ex={ex.Message}", LogLevel.Warn)
            Me.lblSWL.ForeColor = Color.OrangeRed
            Me.lblSWLCount.Visible = False
            Me.ToolTip1.SetToolTip(Me.lblSWL, "SWL error. Ex=" & ex.Message)
        Catch ex As Exception
            Logger.WriteDebug($"Form1 - LoadSWLDataAsync: Error importing from {filePath}. {Me.line} Ex={ex.Message}", LogLevel.Warn)
            Me.lblSWL.ForeColor = Color.OrangeRed
            Me.lblSWLCount.Visible = False
            Me.ToolTip1.SetToolTip(Me.lblSWL, "SWL error. Ex=" & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Cancelling during the first one-minute wait ends the task as canceled, because that delay is
    ''' outside the Try. Later cancellations are caught during the 30-minute wait and exit the loop.
    ''' </summary>
    Private Async Function PeriodicSWLSpotSendTaskAsync(form As Form1) As Task
        Logger.WriteDebug("Form1 - PeriodicSWLSpotSendTaskAsync: initialize. Waiting 1 minute to start.", LogLevel.Info)
        Await Task.Delay(TimeSpan.FromMinutes(1), Me._cancellationTokenSourceSWLTask.Token)
        Logger.WriteDebug("Form1 - PeriodicSWLSpotSendTaskAsync: starting now.", LogLevel.Info)

        ' Tri-state flag. While it is Nothing, an offline first pass logs entering offline mode and
        ' an online first pass logs nothing.
        Dim offlineMode As Boolean? = Nothing

        ' An exception other than cancellation skips the 30-minute wait at the end of the Try, so
        ' the next pass starts at once.
        Do Until Me._cancellationTokenSourceSWLTask.Token.IsCancellationRequested
            Try
                If Not form.commStateTCI Then
                    ' Logging happens only on the change into offline mode, so repeated offline
                    ' passes add no Info lines.
                    If Not offlineMode.GetValueOrDefault(False) Then
                        Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: entering offline mode. No SWL spots will be sent. state={Me.GetUiStateSummary()}", LogLevel.Info)
                        offlineMode = True
                    End If

                    ' BeginInvoke posts the label update to the form's UI thread without waiting.
                    ' The handle and disposal check keeps it from being called before the window
                    ' exists or after it is gone.
                    If form.IsHandleCreated AndAlso Not form.IsDisposed Then
                        form.BeginInvoke(Sub()
                                             form.lblSWL.ForeColor = Color.OrangeRed
                                             form.lblSWLCount.Visible = False
                                             form.ToolTip1.SetToolTip(form.lblSWL, "TCI offline is detected. SWL spots will not be sent!")
                                         End Sub)
                    End If

                    Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: TCI offline - nothing to do now", LogLevel.DebugLevel)
                Else
                    If offlineMode.GetValueOrDefault(False) Then
                        Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: leaving offline mode. TCI is available again.", LogLevel.Info)
                        offlineMode = False
                    End If

                    If form.IsHandleCreated AndAlso Not form.IsDisposed Then
                        form.BeginInvoke(Sub()
                                             form.lblSWL.ForeColor = Color.LimeGreen
                                             form.lblSWLCount.Visible = True
                                             form.lblSWLCount.ForeColor = Color.Lime
                                             ' SWLDataList.Count is read when the posted delegate
                                             ' runs, not when it is queued.
                                             form.ToolTip1.SetToolTip(form.lblSWL, "SWL station list: " & SWLDataList.Count & " entries loaded.")
                                         End Sub)
                    End If

                    ' The time is taken once, so matching and the reported last-sent time refer to
                    ' the same instant.
                    Dim nowUtc As DateTime = DateTime.UtcNow
                    Dim nowUTCTime As TimeSpan = nowUtc.TimeOfDay

                    Dim counter As Integer = 0
                    ' Each match pairs an entry with an Integer, which is passed on to TCI as the
                    ' seconds left on air.
                    Dim matches As List(Of (SWLData, Integer)) = SWLData.GetMatchingEntries(nowUTCTime)
                    Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: Looping over on air SWL spots and send via TCI. Spots to send: {matches.Count}", LogLevel.Info)
                    Dim loopingCompleted As Boolean = True
                    ' Entries gone off air are forgotten, so their next airing is spotted again.
                    sentSWLGuids.IntersectWith(matches.Select(Function(m) m.Item1.GUID))

                    ' counter counts every match not yet in sentSWLGuids that reaches the send
                    ' step, including failed sends. For example, 5 matches with 3 already sent
                    ' give counter 2.
                    For Each swl In matches
                        Dim station As String = swl.Item1.Station
                        Dim spotter As String = "SWL"      'Spotter
                        Dim freq As Double = swl.Item1.Frequency
                        Dim commentParts As New List(Of String)
                        If Not String.IsNullOrWhiteSpace(swl.Item1.Country) Then commentParts.Add(swl.Item1.Country.Trim)
                        If Not String.IsNullOrWhiteSpace(swl.Item1.Language) Then commentParts.Add(swl.Item1.Language.Trim)
                        Dim commentText As String = String.Join(" ", commentParts)
                        Dim secondsLeftOnAir As Integer = swl.Item2
                        Dim spotGuid As Guid = swl.Item1.GUID
                        Dim mode As String = "AM"

                        If Not sentSWLGuids.Contains(spotGuid) Then
                            counter += 1
                            ' The TCI state is checked again for each spot because it can drop
                            ' during the loop. Unsent entries stay out of sentSWLGuids and are
                            ' tried on the next pass if they are still on air.
                            If form.commStateTCI Then
                                Try
                                    ' The GUID is recorded only if this call does not throw, so a
                                    ' failed spot is retried on the next pass.
                                    TCI.sendSpotAsync(True, station, freq, spotter, commentText, SWLSpotColor, mode, 999S, "", swl.Item1.Country, DateTime.UtcNow, Nothing, True, secondsLeftOnAir, "", Nothing)

                                    sentSWLGuids.Add(spotGuid) 'Remember guid once the spot was handed to TCI
                                    ' The 100 ms pause spaces out the spots, so 20 new spots take
                                    ' about 2 seconds.
                                    Await Task.Delay(100)
                                Catch ex As Exception
                                    Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: Error sending spot. GUID={spotGuid.ToString} ex={ex.Message}", LogLevel.Error)
                                End Try
                            Else
                                Logger.WriteDebug("Form1 - PeriodicSWLSpotSendTaskAsync: TCI offline. Exit loop!", LogLevel.Error)
                                loopingCompleted = False
                                Exit For
                            End If
                        End If
                    Next

                    If loopingCompleted = True Then
                        Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: Looping done! Send {counter} swl spots.", LogLevel.Info)
                    Else
                        Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: Looping aborted! Maybe TCI offline. Not all swl spots sent!", LogLevel.Warn)
                    End If

                    If form.IsHandleCreated AndAlso Not form.IsDisposed Then
                        form.BeginInvoke(Sub()
                                             form.lblSWLCount.Visible = False
                                             ' Count before time: setting the time raises SWLSpotsSent.
                                             form.SWLSpotsLastSentCount = counter
                                             form.SWLSpotsLastSentTime = nowUtc
                                         End Sub)
                    End If

                    Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: {counter} swl spots sent. Next run in 30 mins.", LogLevel.Info)
                End If

                ' The wait uses the same token, so cancelling also cuts the 30-minute pause short.
                Await Task.Delay(TimeSpan.FromMinutes(30), Me._cancellationTokenSourceSWLTask.Token)
            Catch ex As OperationCanceledException
                Logger.WriteDebug("Form1 - PeriodicSWLSpotSendTaskAsync: Aysnc task cancel received", LogLevel.Info)
                Exit Do
            Catch ex As Exception
                Logger.WriteDebug($"Form1 - PeriodicSWLSpotSendTaskAsync: Aysnc task exception. ex={ex.Message}", LogLevel.Error)
            End Try
        Loop

    End Function
    ''' <summary>
    ''' An existing visible settings window is only brought to the front. An existing hidden one is
    ''' reused and shown again rather than recreated.
    ''' </summary>
    Public Async Sub ShowSettingsForm()
        ' Check if the settings form is already open
        If settingsForm IsNot Nothing AndAlso Not settingsForm.IsDisposed AndAlso settingsForm.Visible Then
            settingsForm.BringToFront()
            Return
        End If

        ' Display the loading form on the MainThread
        Dim loadingForm As New setuploading()
        ' The loading form is shown first and painted with Refresh, because the UI thread is about
        ' to yield at the await below.
        loadingForm.StartPosition = FormStartPosition.CenterScreen
        loadingForm.Opacity = 0.7
        loadingForm.Show()
        loadingForm.Refresh()

        ' Simulate a time-consuming task
        Await Task.Run(Sub() Threading.Thread.Sleep(500))

        ' Show the settings form; one that was never made or was closed for good is made anew.
        If settingsForm Is Nothing OrElse settingsForm.IsDisposed Then settingsForm = New settings()
        ' The loading form is stored in Tag before being closed below, so the settings window
        ' holds a reference to it.
        Me.settingsForm.Tag = loadingForm
        ' The main form's TopMost is saved in ontopState and then cleared, so the settings window,
        ' set TopMost, shows above it.
        Me.ontopState = Me.TopMost
        Me.TopMost = False
        Me.settingsForm.TopMost = True
        Me.settingsForm.Show()

        If loadingForm IsNot Nothing AndAlso Not loadingForm.IsDisposed Then
            ' The loading form is closed only after the settings window has been shown, so there
            ' is no gap with no window on screen.
            loadingForm.Close()
        End If
    End Sub

End Class
