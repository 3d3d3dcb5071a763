Imports System.Globalization
Imports System.Windows.Forms.Design
Imports Newtonsoft.Json
Imports System.IO.Ports

Public Class SWL

    ''' <summary>
    ''' Frequency in kHz, rounded to whole kHz by ApplyLiveFreqVisuals, that ApplyFilters uses for
    ''' the exact-frequency filter and for highlighting matching grid rows.
    ''' </summary>
    Private lookupFreq As Double
    ''' <summary>
    ''' Scale position in kHz: the centre of the out-of-band scale or the marker inside currentBand,
    ''' and the value the scale sends to the radio after multiplying by 1000 to get Hz.
    ''' </summary>
    Private tuneFreq As Double
    ''' <summary>
    ''' Mirrors cbFilterBand; when True and currentBand is set, ApplyFilters restricts rows to the
    ''' band's kHz range and skips the exact-frequency filter.
    ''' </summary>
    Private isBandFiltered As Boolean = False
    ''' <summary>
    ''' Band that holds the active VFO frequency; Nothing selects the 200 kHz out-of-band scale in
    ''' PanelScale_Paint and FrequencyFromScaleX.
    ''' </summary>
    Private currentBand As BandInfo = Nothing
    ''' <summary>
    ''' Created in code and added to the form in SWL_Load, which also wires its mouse and paint
    ''' handlers.
    ''' </summary>
    Private PanelScale As New DoubleBufferedPanel()
    ''' <summary>
    ''' Set while the left button is held on the scale; PanelScale_MouseMove retunes only during a
    ''' drag.
    ''' </summary>
    Private isScaleDragging As Boolean = False
    ''' <summary>
    ''' Set once the mouse moves during a drag so the MouseClick that WinForms raises after MouseUp
    ''' does not send a second, immediate tune command.
    ''' </summary>
    Private suppressNextScaleClick As Boolean = False
    ''' <summary>
    ''' Horizontal distance in pixels within which the pointer counts as hovering the band marker
    ''' and gets the resize cursor.
    ''' </summary>
    Private Const ScaleMarkerHoverTolerancePx As Integer = 12
    ''' <summary>
    ''' Last frequency in kHz that sendTciAsync reported as sent; Nothing until the first successful
    ''' send, so the first tune is never suppressed by the 0.05 kHz repeat check.
    ''' </summary>
    Private lastSentTuneFreqKhz As Double? = Nothing
    ''' <summary>
    ''' Table currently bound to DataGridView1; replaced on every rebuild and read by Button3_Click
    ''' for sorting.
    ''' </summary>
    Private dt As DataTable
    ''' <summary>
    ''' One-shot timer created in SWL_Load and disposed on its first tick.
    ''' </summary>
    Private freqInitTimer As Timer
    ''' <summary>
    ''' Coalesces grid rebuilds: frequency events only store the latest value, and each 50 ms tick
    ''' runs ApplyFilters once for however many events arrived since the last one.
    ''' </summary>
    Private WithEvents freqUiUpdateTimer As New Timer With {.Interval = 50}
    ''' <summary>
    ''' Set by QueueFreqUiUpdate and cleared by freqUiUpdateTimer_Tick; pendingFreqValue is the
    ''' newest active-VFO frequency.
    ''' </summary>
    Private pendingFreqUiUpdate As Boolean = False
    Private pendingFreqValue As Double = 0
    ''' <summary>
    ''' Timestamps that throttle the queue and flush debug log lines to one each per 2 seconds.
    ''' </summary>
    Private lastQueuedFreqLogUtc As DateTime = DateTime.MinValue
    Private lastFlushedFreqLogUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Debounces scale tuning: every wheel step or drag move restarts it, so the TCI command goes
    ''' out only after 100 ms without further changes.
    ''' </summary>
    Private WithEvents sendDelayTimer As New Timer With {.Interval = 100}
    ''' <summary>
    ''' Raised around programmatic changes to cbBand so cbBand_SelectionChangeCommitted ignores
    ''' them.
    ''' </summary>
    Private isInternalBandChange As Boolean = False
    ''' <summary>
    ''' Band table filled by InitAllBands; its order decides which band GetBandForFrequency returns
    ''' where ranges overlap.
    ''' </summary>
    Private allBands As New List(Of BandInfo)()
    ''' <summary>
    ''' Guards cbBand_SelectionChangeCommitted while its awaited TCI send is pending, so a second
    ''' pick during the await is dropped.
    ''' </summary>
    Private bandSelectionInProgress As Boolean = False
    ''' <summary>
    ''' Backing value for activeVFO; 3 matches neither VFO, so an assignment of 0 or 1 made while it
    ''' is still 3 passes the property's change test and runs HandleActiveVFOChanged.
    ''' </summary>
    Private _activeVFO As Short = 3

    ''' <summary>
    ''' Fills the grid from Form1.SWLDataList before the form is shown; with no data BindSWLData
    ''' shows its message box from inside the constructor.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        BindSWLData()
        ' searchTimer debounces typing in tbSearch: each TextChanged restarts this one-second wait
        ' and searchTimer_Tick applies the filters once.
        searchTimer = New Timer()
        searchTimer.Interval = 1000 ' Wartezeit in Millisekunden

    End Sub

    ' Handler für die Load-Methode des Formulars "SWL"
    Private Sub SWL_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)

        Me.Text = "SWL-Data - " & Application.ProductName

        Me.BackColor = Color.FromArgb(25, 35, 45)
        lblFreqA.BackColor = Color.FromArgb(47, 52, 64)
        lblFreqB.BackColor = Color.FromArgb(47, 52, 64)
        lblVFOA.BackColor = Color.FromArgb(47, 52, 64)
        lblVFOB.BackColor = Color.FromArgb(47, 52, 64)


        cbBand.BackColor = Color.FromArgb(47, 52, 64)

        lblVFOA.Text = ""
        lblVFOB.Text = ""

        lblFreqA.Font = CustomFont.GetInstance(18, FontStyle.Regular, "LCDMU")
        lblFreqB.Font = CustomFont.GetInstance(18, FontStyle.Regular, "LCDMU")


        Dim onAir As String = Nothing
        Dim BCOnly As String = Nothing
        Dim filterVFO As String = Nothing
        Dim onTop As String = Nothing
        Dim autostart As String = Nothing
        Dim filterBand As String = Nothing
        Dim savedActiveVFO As String = Nothing

        ' Restores the saved window position before the settings below are applied.
        Form1.RestorePosition(Me, Application.ProductName)

        onAir = helper.INI_ReadValueFromFile("SWL", "FilterOnAir", "", Form1.inifile)

        BCOnly = helper.INI_ReadValueFromFile("SWL", "FilterBCOnly", "", Form1.inifile)

        filterVFO = helper.INI_ReadValueFromFile("SWL", "FilterVFO", "", Form1.inifile)

        onTop = helper.INI_ReadValueFromFile("SWL", "OnTop", "", Form1.inifile)

        autostart = helper.INI_ReadValueFromFile("SWL", "Autostart", "", Form1.inifile)

        filterBand = helper.INI_ReadValueFromFile("SWL", "FilterBand", "", Form1.inifile)

        savedActiveVFO = helper.INI_ReadValueFromFile("SWL", "ActiveVFO", "", Form1.inifile)

        ' Assigning activeVFO goes through the property setter, which saves the choice, recolours
        ' the VFO labels and pushes that VFO's current frequency through OnFreqVFOAChanged or
        ' OnFreqVFOBChanged. At this point allBands is still empty, so the band lookup finds
        ' nothing; freqInitTimer repeats the step once bands exist.
        If savedActiveVFO = "0" Or savedActiveVFO = "" Then
            activeVFO = 0
        Else
            activeVFO = 1
        End If

        ' Setting Checked raises the CheckedChanged handlers wired with Handles wherever the
        ' restored state differs from the designer state, so restoring a filter here already runs
        ' ApplyFilters and writes the same value back to the INI file.
        If onAir = "1" Then
            cbOnAir.Checked = True
        Else
            cbOnAir.Checked = False
        End If


        ' FreqVFOA and FreqVFOB are kHz values; the format shows one decimal with group
        ' separators, e.g. 7099.9 becomes 7,099.9 under an English culture.
        lblFreqA.Text = Form1.FreqVFOA.ToString("#,0.0", CultureInfo.CurrentCulture)
        lblFreqB.Text = Form1.FreqVFOB.ToString("#,0.0", CultureInfo.CurrentCulture)

        lblVFOA.Text = "VFO A"
        lblVFOB.Text = "VFO B"


        ' Only the checked case is handled here; the band setting restored below can still turn
        ' the band filter on, and its handler then unchecks this box again.
        If filterVFO = "1" Then
            cbFilterTuneFreq.Checked = True
            cbFilterBand.Checked = False
        End If

        If BCOnly = "1" Then
            cbBConly.Checked = True
        Else
            cbBConly.Checked = False
        End If

        If onTop = "1" Then
            cbOnTop.Checked = True
        Else
            cbOnTop.Checked = False
        End If

        If autostart = "1" Then
            cbAutostart.Checked = True
        Else
            cbAutostart.Checked = False
        End If

        ' isBandFiltered is set next to Checked because the CheckedChanged handler runs only when
        ' the state actually changes.
        If filterBand = "1" Then
            cbFilterBand.Checked = True
            isBandFiltered = True
        Else
            cbFilterBand.Checked = False
            isBandFiltered = False
        End If

        ' Bands must be loaded before freqInitTimer fires so GetBandForFrequency can find the
        ' active band.
        FormatAndFillCBBand()

        ' These subscriptions are removed again in SWL_FormClosing; without that a closed SWL
        ' instance would keep receiving Form1's updates.
        AddHandler Form1.FreqVFOAChanged, AddressOf OnFreqVFOAChanged
        AddHandler Form1.FreqVFOBChanged, AddressOf OnFreqVFOBChanged
        AddHandler Form1.SWLSpotsSent, AddressOf OnSpotsSent

        DataGridView1.BackgroundColor = Color.DarkSlateGray

        For Each col As DataGridViewColumn In DataGridView1.Columns
            col.DefaultCellStyle.ForeColor = Color.Wheat
        Next

        ' A default DateTime means no spots have been sent yet, so the label keeps its designer
        ' text.
        If Form1.SWLSpotsLastSentTime <> Nothing Then
            lblSpotsLastSent.Text = $"{Form1.SWLSpotsLastSentTime} ({Form1.SWLSpotsLastSentCount} spots)"
        End If

        ' The scale sits at y = 73 and spans the full client width; SWL_Resize repeats these
        ' values so it keeps that place.
        PanelScale.Location = New Point(0, 73)
        PanelScale.Size = New Size(ClientSize.Width, 67)
        PanelScale.BackgroundImage = My.Resources.swl_scale_background
        PanelScale.BackgroundImageLayout = ImageLayout.Stretch
        Me.Controls.Add(PanelScale)
        AddHandler PanelScale.MouseClick, AddressOf PanelScale_MouseClick
        AddHandler PanelScale.MouseDown, AddressOf PanelScale_MouseDown
        AddHandler PanelScale.MouseMove, AddressOf PanelScale_MouseMove
        AddHandler PanelScale.MouseUp, AddressOf PanelScale_MouseUp
        AddHandler PanelScale.Paint, AddressOf PanelScale_Paint
        AddHandler PanelScale.MouseWheel, AddressOf PanelScale_MouseWheel

        ' Items are anonymous objects with Text and Value; PanelScale_MouseWheel reads Value
        ' through reflection, and the values are kHz, matching tuneFreq.
        cbStepSize.Items.Clear()

        cbStepSize.DisplayMember = "Text"
        cbStepSize.ValueMember = "Value"
        cbStepSize.Items.Add(New With {.Text = "10 kHz", .Value = 10.0})
        cbStepSize.Items.Add(New With {.Text = "5 kHz", .Value = 5.0})
        cbStepSize.Items.Add(New With {.Text = "1 kHz", .Value = 1.0})
        cbStepSize.Items.Add(New With {.Text = "0.5 kHz", .Value = 0.5})
        cbStepSize.Items.Add(New With {.Text = "0.1 kHz", .Value = 0.1})

        ' Versuche, den gespeicherten StepSize aus der INI zu lesen
        Dim iniStepSize As String = helper.INI_ReadValueFromFile("SWL", "StepSize", "", Form1.inifile)
        Dim idx As Integer
        ' The saved index is range-checked against the five entries; anything else falls back to
        ' index 2, the 1 kHz step. Setting SelectedIndex raises cbStepSize_SelectedIndexChanged,
        ' which writes the index back.
        If Integer.TryParse(iniStepSize, idx) AndAlso idx >= 0 AndAlso idx < cbStepSize.Items.Count Then
            cbStepSize.SelectedIndex = idx
        Else
            cbStepSize.SelectedIndex = 2 ' Default fallback
        End If
        cbStepSize.BackColor = Color.FromArgb(47, 52, 64)
        cbStepSize.ForeColor = Color.White
        cbStepSize.FlatStyle = FlatStyle.Flat

        ' Deferring the first scale update by 100 ms lets the form finish loading, with the band
        ' list filled, before the active VFO frequency is applied.
        freqInitTimer = New Timer()
        freqInitTimer.Interval = 100
        AddHandler freqInitTimer.Tick, AddressOf FreqInitTimer_Tick
        freqInitTimer.Start()

        ' Fenster aus dem Tag-Property holen und schließen:
        Dim loadingForm As Form = TryCast(Me.Tag, Form)

        ' A loading window may be passed in Tag; when it was created on another thread it is
        ' closed through Invoke on that thread.
        If loadingForm IsNot Nothing AndAlso Not loadingForm.IsDisposed Then
            If loadingForm.InvokeRequired Then
                loadingForm.Invoke(New MethodInvoker(Sub()
                                                        loadingForm.Close()
                                                    End Sub))
            Else
                loadingForm.Close()
            End If
        End If


    End Sub


    ''' <summary>
    ''' Fills allBands and binds it to cbBand; isInternalBandChange is held True so selection
    ''' changes raised by the binding are treated as internal.
    ''' </summary>
    Private Sub FormatAndFillCBBand()
        InitAllBands()

        isInternalBandChange = True

        cbBand.DataSource = allBands
        cbBand.DisplayMember = "Name"
        cbBand.BackColor = Color.FromArgb(47, 52, 64)
        cbBand.ForeColor = Color.White
        cbBand.FlatStyle = FlatStyle.Flat

        isInternalBandChange = False

    End Sub

    ''' <summary>
    ''' Runs once: the timer is stopped and disposed first. If Form1 has not reported any frequency
    ''' yet it gives up, leaving the VFO change events to update the scale when values arrive.
    ''' </summary>
    Private Sub FreqInitTimer_Tick(sender As Object, e As EventArgs)
        freqInitTimer.Stop()
        freqInitTimer.Dispose()
        freqInitTimer = Nothing

        If Form1.FreqVFOA = 0 AndAlso Form1.FreqVFOB = 0 Then
            Logger.WriteDebug("SWL_Load: Frequenzen noch nicht gesetzt. Warte auf weiteren Update...", LogLevel.Info)
            Return
        End If

        ' Replays the active VFO frequency so currentBand, the scale and the grid reflect it now
        ' that allBands is filled.
        If activeVFO = 0 Then
            OnFreqVFOAChanged(Form1.FreqVFOA)
        Else
            OnFreqVFOBChanged(Form1.FreqVFOB)
        End If
    End Sub


    Private Sub SWL_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' PanelScale oben andocken und Startposition beibehalten
        PanelScale.Location = New Point(0, 73)
        PanelScale.Size = New Size(ClientSize.Width, 67)
    End Sub

    ''' <summary>
    ''' Draws the scale in one of two modes. With no currentBand it shows a 200 kHz window centred
    ''' on tuneFreq with the general indicator; otherwise it spans currentBand from LowKhz to
    ''' HighKhz and places the band-specific indicator at tuneFreq. Small, medium and large ticks
    ''' reach 10, 20 and 28 px up from the bottom, and only large ticks get labels.
    ''' </summary>
    Private Sub PanelScale_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim w As Integer = PanelScale.ClientSize.Width
        Dim h As Integer = PanelScale.ClientSize.Height

        Dim topColor As Color, bottomColor As Color
        Dim backgroundRect = New Rectangle(0, 0, w, 19)

        ' Seitlicher Abstand
        Dim leftPadding As Integer = 35
        ' The 35 px margins are repeated in FrequencyFromScaleX and TryGetScaleMarkerX; all three
        ' must agree or clicks and the hover cursor stop lining up with the drawn ticks.
        Dim rightPadding As Integer = 35
        Dim usableWidth As Integer = w - leftPadding - rightPadding
        Dim axisY As Integer = h - 1

        ' Achsenlinie
        Using axisPen As New Pen(Color.SlateGray, 1)
            g.DrawLine(axisPen, leftPadding, axisY, w - rightPadding, axisY)
        End Using

        If currentBand Is Nothing Then
            topColor = Color.FromArgb(59, 16, 12)
            bottomColor = Color.Black

            Using backgroundBrush As New Drawing2D.LinearGradientBrush(backgroundRect, topColor, bottomColor, Drawing2D.LinearGradientMode.Vertical)
                g.FillRectangle(backgroundBrush, backgroundRect)
            End Using

            ' SKALA: adaptiver Frequenzbereich um tuneFreq
            Dim scaleRange As Integer = 200 ' z. B. ±100 kHz
            ' Integer division makes the half-span exactly 100 kHz: tuneFreq 9050 gives 8950 to
            ' 9150. Below 100 kHz the window is pinned to 0–200 instead of reaching negative
            ' values.
            Dim rangeStart As Double = tuneFreq - scaleRange \ 2
            Dim rangeEnd As Double = tuneFreq + scaleRange \ 2
            If rangeStart < 0 Then
                rangeStart = 0
                rangeEnd = scaleRange
            End If

            Dim frequencyRange As Double = rangeEnd - rangeStart

            ' Dynamisches Step-Verhältnis:
            Dim stepLarge As Integer = GetScaleStep("large", rangeStart, rangeEnd, usableWidth)
            Dim stepMedium As Integer = GetScaleStep("medium", rangeStart, rangeEnd, usableWidth)
            Dim stepSmall As Integer = GetScaleStep("small", rangeStart, rangeEnd, usableWidth)

            ' TEXT oben links
            Using unitsFont As Font = CustomFont.GetInstance(14, FontStyle.Bold Or FontStyle.Italic, "Gomarice")
                g.DrawString("out of band", unitsFont, Brushes.Gray, leftPadding, 18)
            End Using

            Dim centerX As Integer = leftPadding + usableWidth \ 2

            ' HILFSSKALA: Kleine Frequenz
            Dim fMin As Double = (rangeStart \ stepSmall) * stepSmall
            ' fMin rounds rangeStart to a multiple of the small step, and the f >= rangeStart test
            ' drops any tick that would land left of the visible window; the medium and large
            ' loops use the same pattern.
            For f As Double = fMin To rangeEnd Step stepSmall
                If f >= rangeStart Then
                    ' rel runs from 0 at rangeStart to 1 at rangeEnd; e.g. f 9000 in 8950–9150
                    ' gives 0.25, so x = 35 + 0.25 × usableWidth.
                    Dim rel As Double = (f - rangeStart) / frequencyRange
                    Dim x As Integer = leftPadding + CInt(rel * usableWidth)
                    g.DrawLine(Pens.DimGray, x, h - 10, x, h)
                End If
            Next

            Dim fMinFine As Double = (rangeStart \ stepMedium) * stepMedium
            For f As Double = fMinFine To rangeEnd Step stepMedium
                ' Medium ticks skip multiples of the large step, where the taller large tick is
                ' drawn instead.
                If f >= rangeStart AndAlso f Mod stepLarge <> 0 Then
                    Dim rel As Double = (f - rangeStart) / frequencyRange
                    Dim x As Integer = leftPadding + CInt(rel * usableWidth)
                    g.DrawLine(Pens.Gray, x, h - 20, x, h)
                End If
            Next

            ' SKALA: Große & mittlere Frequenz
            Dim fMinLarge As Double = (rangeStart \ stepLarge) * stepLarge
            For f As Double = fMinLarge To rangeEnd Step stepLarge
                If f >= rangeStart Then
                    Dim rel As Double = (f - rangeStart) / frequencyRange
                    Dim x As Integer = leftPadding + CInt(rel * usableWidth)
                    g.DrawLine(Pens.LightGray, x, h - 28, x, h)
                    ' Labels über der Skala
                    Dim label As String
                    ' In this mode the label unit is chosen by value: from 4000 kHz upward the
                    ' tick shows MHz with two decimals, e.g. 9000 becomes 9.00 MHz; lower values
                    ' stay in kHz.
                    If f >= 4000 Then
                        label = $"{(f / 1000).ToString("0.00")} MHz"
                    Else
                        label = $"{f.ToString} kHz"
                    End If
                    Using f2 As Font = New Font(Font.FontFamily, 8, FontStyle.Bold)
                        g.DrawString(label, f2, Brushes.Gray, x - 25, 3)
                    End Using

                End If
            Next

            ' HÖHENLINIE zwischen den zwei Skalen
            g.DrawLine(Pens.DarkSlateGray, 0, h \ 2 + 2, w, h \ 2 + 2)

            ' INDICATOR
            Dim genIndicator As Image = My.Resources.gen_indicator
            ' The general indicator is drawn at the horizontal centre, which is the position of
            ' tuneFreq in the centred window.
            Dim genX As Integer = centerX - genIndicator.Width \ 2
            Dim genY As Integer = (PanelScale.Height - genIndicator.Height) \ 2
            g.DrawImage(genIndicator, genX, genY + 10)

            ' Returning here keeps the band-mode drawing below from running.
            Return
        End If

        ' HAM BAND
        Dim fromFreq As Integer = currentBand.LowKhz
        ' In band mode the scale spans exactly the band, so rel 0 is LowKhz and rel 1 is HighKhz.
        Dim toFreq As Integer = currentBand.HighKhz

        ' SKALA: Große & mittlere Frequenz
        Dim bandStepLarge As Integer = GetScaleStep("large", fromFreq, toFreq, usableWidth)
        Dim bandStepMedium As Integer = GetScaleStep("medium", fromFreq, toFreq, usableWidth)
        Dim bandStepSmall As Integer = GetScaleStep("small", fromFreq, toFreq, usableWidth)

        ' HINTERGRUND: Verlauf + Hamband-Name
        Dim units = currentBand.Units
        Dim scaleColor = currentBand.ScaleColor
        Dim indicatorColor = currentBand.IndicatorColor
        Dim bandName = currentBand.Name

        ' Band kind is read from the name: a name containing HAM RADIO gets the teal gradient,
        ' name colour and ham indicator; all others use the amber set.
        If InStr(bandName, "HAM RADIO") Then
            topColor = Color.FromArgb(13, 71, 71)
            bottomColor = Color.Black
            Using backgroundBrush As New Drawing2D.LinearGradientBrush(backgroundRect, topColor, bottomColor, Drawing2D.LinearGradientMode.Vertical)
                g.FillRectangle(backgroundBrush, backgroundRect)
            End Using
        Else
            topColor = Color.FromArgb(56, 42, 12)
            bottomColor = Color.Black
            Using backgroundBrush As New Drawing2D.LinearGradientBrush(backgroundRect, topColor, bottomColor, Drawing2D.LinearGradientMode.Vertical)
                g.FillRectangle(backgroundBrush, backgroundRect)
            End Using
        End If

        Dim NameColor As Color

        If InStr(bandName, "HAM RADIO") Then
            NameColor = Color.DarkCyan
        Else
            NameColor = Color.FromArgb(125, 91, 6)
        End If

        Using nameFont As Font = CustomFont.GetInstance(14, FontStyle.Bold Or FontStyle.Italic, "Gomarice")
            Using nameBrush As New SolidBrush(NameColor)
                g.DrawString(bandName, nameFont, nameBrush, leftPadding, 18)
            End Using
        End Using

        ' HILFSSKALA: Kleine Frequenz
        Dim bandTotal As Integer = toFreq - fromFreq
        ' Ticks start at fromFreq itself, and bandTotal must be non-zero because it divides every
        ' position. Example, 40m band 7000–7200 at usable width 729: large 50, medium 25, small 5,
        ' so long ticks at 7000, 7050 … 7200 and medium ones at 7025, 7075 and so on.
        For f As Integer = fromFreq To toFreq Step bandStepSmall
            Dim rel = (f - fromFreq) / bandTotal
            Dim x = leftPadding + CInt(rel * usableWidth)
            g.DrawLine(Pens.DimGray, x, h - 10, x, h)
        Next
        For f As Integer = fromFreq To toFreq Step bandStepMedium
            If f Mod bandStepLarge <> 0 Then
                Dim rel = (f - fromFreq) / bandTotal
                Dim x = leftPadding + CInt(rel * usableWidth)
                g.DrawLine(Pens.Gray, x, h - 20, x, h)
            End If
        Next

        ' SKALA: Große & mittlere Frequenz
        For f As Integer = fromFreq To toFreq Step bandStepLarge
            Dim rel = (f - fromFreq) / bandTotal
            Dim x = leftPadding + CInt(rel * usableWidth)
            g.DrawLine(Pens.LightGray, x, h - 28, x, h)

            ' Labels über der Skala
            Dim label As String
            ' Units comes from the band table, where only VLF, LW and MW use kHz; with MHz units
            ' 7050 becomes 7.05 MHz.
            If units = "MHz" Then
                label = $"{(f / 1000).ToString("0.00")} MHz"
            Else
                label = $"{f.ToString} kHz"
            End If

            Using scaleBrush As New SolidBrush(scaleColor)
                Using f2 As Font = New Font(Font.FontFamily, 8, FontStyle.Bold)
                    g.DrawString(label, f2, scaleBrush, x - 25, 3)
                End Using
            End Using
        Next

        ' Bandbegrenzungslinien im Scale-Farbton
        ' x-Koordinaten für LowKhz und HighKhz
        Dim bandLowX As Integer = leftPadding + CInt(((currentBand.LowKhz - fromFreq) / bandTotal) * usableWidth)
        ' Because fromFreq is the band's LowKhz, these lines fall at the left and right ends of
        ' the usable width.
        Dim bandHighX As Integer = leftPadding + CInt(((currentBand.HighKhz - fromFreq) / bandTotal) * usableWidth)

        ' Alpha 128 draws the band edges at half opacity in the band's scale colour.
        Using outOfBand As New Pen(Color.FromArgb(128, scaleColor), 1)
            outOfBand.DashStyle = Drawing2D.DashStyle.Dash
            g.DrawLine(outOfBand, bandLowX, 0, bandLowX, h)
            g.DrawLine(outOfBand, bandHighX, 0, bandHighX, h)
        End Using

        ' Höhenlinie
        g.DrawLine(Pens.DarkSlateGray, 0, h \ 2 + 2, w, h \ 2 + 2)

        ' The marker is drawn only while tuneFreq lies inside the band; e.g. 7100 in 7000–7200
        ' gives rel 0.5 and, at usable width 729, x = 35 + 364 = 399.
        If tuneFreq >= currentBand.LowKhz AndAlso tuneFreq <= currentBand.HighKhz Then
            Dim rel = (tuneFreq - currentBand.LowKhz) / (currentBand.HighKhz - currentBand.LowKhz)
            Dim x = leftPadding + CInt(rel * usableWidth)


            Dim indicator As Image

            If bandName.Contains("HAM RADIO") Then
                indicator = My.Resources.ham_indicator
            Else
                indicator = My.Resources.swl_indicator
            End If

            ' The indicator image is centred horizontally on x and vertically in the panel, then
            ' moved 10 px down.
            Dim ndX As Integer = x - indicator.Width \ 2
            Dim ndY As Integer = (PanelScale.Height - indicator.Height) \ 2
            g.DrawImage(indicator, ndX, ndY + 10)

        End If

    End Sub

    ''' <summary>
    ''' Chooses tick spacing in kHz, aiming at about one large label per 100 px. Example: 7000–7200
    ''' at width 729 gives 7 labels, a rough step of 200 \ 7 = 28, rounded up to 50; medium is then
    ''' 25 and small 5. A large step of 25 is odd, so medium stays 25 and small becomes 5. Empty or
    ''' inverted ranges and unknown step names return 10.
    ''' </summary>
    Private Function GetScaleStep(ByVal stepType As String,
                                  ByVal freqFromKhz As Integer,
                                  ByVal freqToKhz As Integer,
                                  ByVal clientWidth As Integer) As Integer

        Dim range As Integer = freqToKhz - freqFromKhz
        If range <= 0 Then Return 10

        ' Ziel: ca. 1 Labelschritt pro 100px
        Dim targetPixelsPerLabel As Integer = 100
        Dim numberOfLabels As Integer = Math.Max(1, clientWidth \ targetPixelsPerLabel)
        Dim roughStep = Math.Max(1, range \ numberOfLabels)

        ' Rohschritte
        Dim largeStep As Integer = RoundStepToNiceValue(roughStep)
        Dim mediumStep As Integer = largeStep
        If largeStep >= 10 Then
            mediumStep = largeStep \ 2
            If largeStep Mod 2 <> 0 Then mediumStep = largeStep ' fallback wenn ungerade
        End If
        Dim smallStep As Integer = mediumStep
        ' Below 4 the small step equals the medium step; e.g. the 3 kHz wide 2200m band gives 1
        ' for all three, one tick per kHz.
        If mediumStep >= 4 Then
            smallStep = mediumStep \ 5
        End If

        ' stepType is compared lower-cased, so "Large" works as well as "large".
        Select Case stepType.ToLower()
            Case "large" : Return largeStep
            Case "medium" : Return mediumStep
            Case "small" : Return smallStep
        End Select

        Return 10
    End Function

    ' Hilfsfunktion: nächsten „schönen“ Wert aufrunden
    Private Function RoundStepToNiceValue(ByVal value As Integer) As Integer
        Dim niceValues As Integer() = {1, 2, 5, 10, 20, 25, 50, 100, 200, 250, 500, 1000, 2000, 5000, 10000}
        For Each nv In niceValues
            If nv >= value Then Return nv
        Next
        Return 10000
    End Function

    ''' <summary>
    ''' Each wheel event moves tuneFreq by the selected step in kHz, up for forward rotation and
    ''' down for backward, clamped to 0–1,000,000 kHz. The repaint is immediate but the TCI command
    ''' waits for sendDelayTimer.
    ''' </summary>
    Private Sub PanelScale_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs)

        Dim selected = cbStepSize.SelectedItem
        ' Relies on cbStepSize having a selection, which SWL_Load sets before the scale receives
        ' input.
        Dim dynamicSmallStep As Double = CDbl(selected.GetType().GetProperty("Value").GetValue(selected, Nothing))

        If e.Delta > 0 Then
            tuneFreq += dynamicSmallStep
        ElseIf e.Delta < 0 Then
            tuneFreq -= dynamicSmallStep
        End If

        If tuneFreq < 0 Then tuneFreq = 0
        If tuneFreq > 1000000 Then tuneFreq = 1000000

        PanelScale.Invalidate()

        sendDelayTimer.Stop()
        sendDelayTimer.Start()

    End Sub

    ''' <summary>
    ''' Inverse of the scale drawing: maps a panel x coordinate to kHz with the same margins and
    ''' ranges as PanelScale_Paint. Positions inside the margins are clamped to the nearest scale
    ''' end.
    ''' </summary>
    Private Function FrequencyFromScaleX(ByVal mouseX As Integer) As Double

        ' Example with 35 px margins at width 799 and band 7000–7200: usable width is 729. x = 399
        ' gives 7000 + 364/729 × 200 ≈ 7099.86 kHz.
        Dim dualModeLeftPadding As Integer = 35
        Dim dualModeRightPadding As Integer = 35
        Dim dualModeUsableWidth As Integer = Math.Max(1, PanelScale.ClientSize.Width - dualModeLeftPadding - dualModeRightPadding)
        Dim clampedMouseX As Integer = Math.Max(dualModeLeftPadding, Math.Min(PanelScale.ClientSize.Width - dualModeRightPadding, mouseX))

        ' Out of band the window depends on the current tuneFreq, so after
        ' UpdateScaleTuneFromMouse stores a result, the next call maps the same x against a
        ' shifted window.
        If currentBand Is Nothing Then
            Dim offFreqSpan As Integer = 200
            Dim offFreqStartKhz As Double = tuneFreq - offFreqSpan \ 2
            ' Clamping at 0 matches the pinned 0–200 kHz window drawn for low frequencies.
            If offFreqStartKhz < 0 Then offFreqStartKhz = 0
            Dim offFreqRangeKhz As Integer = offFreqSpan
            Return offFreqStartKhz + ((clampedMouseX - dualModeLeftPadding) / CDbl(dualModeUsableWidth)) * offFreqRangeKhz
        End If

        Dim hamFreqRangeKhz As Integer = currentBand.HighKhz - currentBand.LowKhz
        Return currentBand.LowKhz + ((clampedMouseX - dualModeLeftPadding) / CDbl(dualModeUsableWidth)) * hamFreqRangeKhz

    End Function

    ''' <summary>
    ''' Gives the band marker's x with the same formula as the paint code. Returns False with
    ''' markerX 0 when there is no band or tuneFreq lies outside it, so hover detection works only
    ''' on a band scale.
    ''' </summary>
    Private Function TryGetScaleMarkerX(ByRef markerX As Integer) As Boolean

        markerX = 0

        Dim dualModeLeftPadding As Integer = 35
        Dim dualModeRightPadding As Integer = 35
        Dim dualModeUsableWidth As Integer = Math.Max(1, PanelScale.ClientSize.Width - dualModeLeftPadding - dualModeRightPadding)

        If currentBand Is Nothing Then

            Return False

        End If

        If tuneFreq < currentBand.LowKhz OrElse tuneFreq > currentBand.HighKhz Then

            Return False

        End If

        Dim rel As Double = (tuneFreq - currentBand.LowKhz) / (currentBand.HighKhz - currentBand.LowKhz)
        markerX = dualModeLeftPadding + CInt(rel * dualModeUsableWidth)
        Return True

    End Function

    ''' <summary>
    ''' During a drag the resize cursor stays even when the pointer leaves the marker; otherwise it
    ''' appears only within 12 px of the marker.
    ''' </summary>
    Private Sub UpdateScaleCursor(ByVal mouseX As Integer)

        If isScaleDragging Then
            PanelScale.Cursor = Cursors.SizeWE
            Return
        End If

        Dim markerX As Integer
        If TryGetScaleMarkerX(markerX) AndAlso Math.Abs(mouseX - markerX) <= ScaleMarkerHoverTolerancePx Then
            PanelScale.Cursor = Cursors.SizeWE
        Else
            PanelScale.Cursor = Cursors.Default
        End If

    End Sub

    ''' <summary>
    ''' Rounds the mapped frequency to 0.1 kHz before storing it, e.g. 7099.86 becomes 7099.9.
    ''' scheduleSend restarts the 100 ms send debounce; the click path passes False because it sends
    ''' directly.
    ''' </summary>
    Private Sub UpdateScaleTuneFromMouse(ByVal mouseX As Integer, ByVal scheduleSend As Boolean)

        Dim newTune As Double = Math.Round(FrequencyFromScaleX(mouseX), 1)
        tuneFreq = newTune
        PanelScale.Invalidate()

        If scheduleSend Then
            sendDelayTimer.Stop()
            sendDelayTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Capturing the mouse keeps MouseMove and MouseUp coming to the panel when the pointer leaves
    ''' it during a drag. The press itself already retunes to the pressed point and schedules a
    ''' send.
    ''' </summary>
    Private Sub PanelScale_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)

        If e.Button = MouseButtons.Left Then
            isScaleDragging = True
            suppressNextScaleClick = False
            PanelScale.Capture = True
            UpdateScaleTuneFromMouse(e.X, True)
        End If

    End Sub

    ''' <summary>
    ''' Any movement with the button held marks the gesture as a drag, so the trailing MouseClick is
    ''' skipped.
    ''' </summary>
    Private Sub PanelScale_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)

        UpdateScaleCursor(e.X)
        If isScaleDragging AndAlso e.Button = MouseButtons.Left Then
            suppressNextScaleClick = True
            UpdateScaleTuneFromMouse(e.X, True)
        End If

    End Sub

    ''' <summary>
    ''' Retunes once more at the release point and ends the drag; releasing capture before
    ''' UpdateScaleCursor lets the cursor fall back to the hover rule.
    ''' </summary>
    Private Sub PanelScale_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)

        If e.Button = MouseButtons.Left Then
            If isScaleDragging Then
                UpdateScaleTuneFromMouse(e.X, True)
            End If

            isScaleDragging = False
            PanelScale.Capture = False
            UpdateScaleCursor(e.X)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the whole Form1.SWLDataList, with no filters and without the
    ''' ValidityInSeconds column that ApplyFilters adds. Missing dates are stored as DBNull so the
    ''' grid shows empty cells.
    ''' </summary>
    Private Sub BindSWLData()

        If Form1.SWLDataList IsNot Nothing AndAlso Form1.SWLDataList.Count > 0 Then

            dt = New DataTable()

            dt.Columns.Add("Frequency", GetType(Double))
            dt.Columns.Add("Band", GetType(String))
            dt.Columns.Add("Station", GetType(String))
            dt.Columns.Add("Country", GetType(String))
            dt.Columns.Add("Language", GetType(String))
            dt.Columns.Add("Starttime", GetType(TimeSpan))
            dt.Columns.Add("Endtime", GetType(TimeSpan))
            dt.Columns.Add("StartDate", GetType(DateTime))
            dt.Columns.Add("EndDate", GetType(DateTime))
            dt.Columns.Add("LastHeardDate", GetType(DateTime))
            dt.Columns.Add("Days", GetType(String))
            dt.Columns.Add("ITUCountry", GetType(String))
            dt.Columns.Add("Target", GetType(String))
            dt.Columns.Add("Remarks", GetType(String))
            dt.Columns.Add("Start", GetType(String))
            dt.Columns.Add("Stopp", GetType(String))

            For Each entry In Form1.SWLDataList

                Dim newRow As DataRow = dt.NewRow()

                ' Füllen der normalen Spalten
                newRow("Frequency") = entry.Frequency
                newRow("Band") = entry.Band
                newRow("Station") = entry.Station
                newRow("Country") = entry.Country
                newRow("Language") = entry.Language
                newRow("Starttime") = entry.Starttime
                newRow("Endtime") = entry.Endtime
                newRow("StartDate") = If(entry.StartDate.HasValue, entry.StartDate.Value, DBNull.Value)
                newRow("EndDate") = If(entry.EndDate.HasValue, entry.EndDate.Value, DBNull.Value)
                newRow("LastHeardDate") = If(entry.LastHeardDate.HasValue, entry.LastHeardDate.Value, DBNull.Value)
                newRow("Days") = entry.Days
                newRow("ITUCountry") = entry.ITUCountry
                newRow("Target") = entry.Target
                newRow("Remarks") = entry.Remarks
                newRow("Start") = entry.Start
                newRow("Stopp") = entry.Stopp

                ' Neue Zeile zur DataTable hinzufügen
                dt.Rows.Add(newRow)

            Next


            ' DataTable an das Grid binden
            DataGridView1.DataSource = Nothing
            ' Clearing DataSource first makes the grid regenerate its columns from the new table.
            DataGridView1.DataSource = dt
            LblSpots.Text = Form1.SWLDataList.Count.ToString
            ' Füge Button-Spalte hinzu, sofern nicht bereits vorhanden
            If Not DataGridView1.Columns.Contains("TuneButton") Then
                ' The Tune button column is inserted at index 0; the name check prevents a second
                ' copy when the grid is rebound with its columns kept.
                Dim btnCol As New DataGridViewButtonColumn()

                btnCol.Name = "TuneButton"
                btnCol.HeaderText = ""
                btnCol.Text = "Tune"
                btnCol.UseColumnTextForButtonValue = True
                btnCol.Width = 50
                btnCol.DefaultCellStyle.ForeColor = Color.Yellow  ' <-- Textfarbe für Button
                DataGridView1.Columns.Insert(0, btnCol) ' Position nach Bedarf ("0" = Anfang, "-1" = Ende)

            End If

            ' Every data column gets wheat text; the button column keeps its yellow.
            For Each col As DataGridViewColumn In DataGridView1.Columns
                ' Spalte "TuneButton" ausnehmen, falls vorhanden
                If col.Name <> "TuneButton" Then
                    col.DefaultCellStyle.ForeColor = Color.Wheat
                End If
            Next

        Else
            MessageBox.Show("No SWL-Data available", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Receives Form1's SWLSpotsSent event and shows the send time with the spot count.
    ''' </summary>
    Private Sub OnSpotsSent(newTime As DateTime, newCount As Integer)
        lblSpotsLastSent.Text = $"{newTime} ({newCount} spots)"
    End Sub

    ''' <summary>
    ''' Enter applies the filters at once instead of waiting for searchTimer; SuppressKeyPress keeps
    ''' the key from reaching the text box.
    ''' </summary>
    Private Sub tbSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles tbSearch.KeyDown
        If e.KeyCode = Keys.Enter Then
            ApplyFilters(cbOnAir.Checked, cbBConly.Checked, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the filters in order: on-air (entries matching the current UTC time of day, from
    ''' SWLData.GetMatchingEntries), broadcast-only, then either the band range or the exact
    ''' frequency, then the search text. The band filter wins when both are set, since they share
    ''' one If/ElseIf. A freq with the frequency filter off is used only to highlight matching rows.
    ''' </summary>
    Private Sub ApplyFilters(filterOnAir As Boolean, filterBCOnly As Boolean, searchText As String, applyFreqFilter As Boolean, freq As Double?)

        Dim now As TimeSpan = DateTime.UtcNow.TimeOfDay
        Dim filteredData As IEnumerable(Of SWLData)
        Dim filteredByOnAir As List(Of (SWLData, Integer)) = Nothing

        ' GetMatchingEntries pairs each entry with an integer that later fills ValidityInSeconds;
        ' the pairs are kept so the number can be looked up per row.
        If filterOnAir Then
            ' Filter: nur Stationen, die zur aktuellen Zeit auf Sendung sind
            filteredByOnAir = SWLData.GetMatchingEntries(now)

            ' Gültigkeitsliste aus Tupeln ziehen
            filteredData = filteredByOnAir.Select(Function(entry) entry.Item1)
        Else
            filteredData = Form1.SWLDataList
        End If

        If filterBCOnly Then
            ' Broadcast-only keeps entries with a non-blank Band.
            filteredData = filteredData.Where(Function(entry) Not String.IsNullOrWhiteSpace(entry.Band))
        End If

        If isBandFiltered AndAlso currentBand IsNot Nothing Then
            Dim bandLow As Integer = currentBand.LowKhz
            Dim bandHigh As Integer = currentBand.HighKhz
            ' Both band checks compare CInt of the entry frequency, which rounds to the nearest
            ' kHz, so 7200.4 still passes for a band ending at 7200.
            filteredData = filteredData.Where(Function(entry) CInt(entry.Frequency) >= bandLow AndAlso CInt(entry.Frequency) <= bandHigh)
        ElseIf freq.HasValue Then
            ' Exact matching is on whole kHz: for freq 9410, entries at 9409.6 and 9410.4 both
            ' round to 9410 and pass.
            Dim freqVal As Integer = CInt(freq.Value)
            If applyFreqFilter Then
                filteredData = filteredData.Where(Function(entry) CInt(entry.Frequency) = freqVal)
            End If
        End If

        ' The search is case-insensitive and matches a substring of station, country, remarks or
        ' language.
        If Not String.IsNullOrWhiteSpace(searchText) Then
            Dim loweredSearchText = searchText.ToLowerInvariant()
            filteredData = filteredData.Where(Function(entry) entry.Station.ToLowerInvariant().Contains(loweredSearchText) OrElse
                                                               entry.Country.ToLowerInvariant().Contains(loweredSearchText) OrElse
                                                               entry.Remarks.ToLowerInvariant().Contains(loweredSearchText) OrElse
                                                               entry.Language.ToLowerInvariant().Contains(loweredSearchText))
        End If

        ' filteredData is a deferred LINQ query, so Any, the loop below and Count each evaluate
        ' the whole filter chain again.
        If filteredData.Any() Then
            dt = New DataTable()

            dt.Columns.Add("Frequency", GetType(Double))
            dt.Columns.Add("Band", GetType(String))
            dt.Columns.Add("Station", GetType(String))
            dt.Columns.Add("Country", GetType(String))
            dt.Columns.Add("Language", GetType(String))
            dt.Columns.Add("Starttime", GetType(TimeSpan))
            dt.Columns.Add("Endtime", GetType(TimeSpan))
            dt.Columns.Add("StartDate", GetType(DateTime))
            dt.Columns.Add("EndDate", GetType(DateTime))
            dt.Columns.Add("LastHeardDate", GetType(DateTime))
            dt.Columns.Add("Days", GetType(String))
            dt.Columns.Add("ITUCountry", GetType(String))
            dt.Columns.Add("Target", GetType(String))
            dt.Columns.Add("Remarks", GetType(String))
            dt.Columns.Add("Start", GetType(String))
            dt.Columns.Add("Stopp", GetType(String))
            ' Column present only in filtered tables; it holds the on-air number or DBNull.
            dt.Columns.Add("ValidityInSeconds", GetType(Integer))

            For Each entry In filteredData
                Dim row As DataRow = dt.NewRow()

                ' Normale Spalten
                row("Frequency") = entry.Frequency
                row("Band") = entry.Band
                row("Station") = entry.Station
                row("Country") = entry.Country
                row("Language") = entry.Language
                row("Starttime") = entry.Starttime
                row("Endtime") = entry.Endtime
                row("StartDate") = If(entry.StartDate.HasValue, entry.StartDate.Value, DBNull.Value)
                row("EndDate") = If(entry.EndDate.HasValue, entry.EndDate.Value, DBNull.Value)
                row("LastHeardDate") = If(entry.LastHeardDate.HasValue, entry.LastHeardDate.Value, DBNull.Value)
                row("Days") = entry.Days
                row("ITUCountry") = entry.ITUCountry
                row("Target") = entry.Target
                row("Remarks") = entry.Remarks
                row("Start") = entry.Start
                row("Stopp") = entry.Stopp

                ' Gültigkeitszeit bestimmen und hinzufügen
                If filterOnAir Then
                    ' Looks up the pair by reference; a default tuple has Item1 Nothing, which
                    ' marks the no-match case.
                    Dim match = filteredByOnAir.FirstOrDefault(Function(e) e.Item1 Is entry)
                    If match.Item1 IsNot Nothing Then
                        row("ValidityInSeconds") = match.Item2
                    Else
                        row("ValidityInSeconds") = DBNull.Value
                    End If
                Else
                    row("ValidityInSeconds") = DBNull.Value
                End If


                dt.Rows.Add(row)
            Next

            DataGridView1.DataSource = Nothing
            DataGridView1.DataSource = dt
            ' Column colours are reset after each rebind; the Tune column added below keeps its
            ' yellow.
            For Each col As DataGridViewColumn In DataGridView1.Columns
                col.DefaultCellStyle.ForeColor = Color.Wheat
            Next
            LblSpots.Text = filteredData.Count.ToString
            lblNoResults.Visible = False

            ' Füge Button-Spalte hinzu, sofern nicht bereits vorhanden
            If Not DataGridView1.Columns.Contains("TuneButton") Then
                Dim btnCol As New DataGridViewButtonColumn()
                btnCol.Name = "TuneButton"
                btnCol.HeaderText = ""
                btnCol.Text = "Tune"
                btnCol.UseColumnTextForButtonValue = True
                btnCol.Width = 50
                btnCol.DefaultCellStyle.ForeColor = Color.Yellow
                DataGridView1.Columns.Insert(0, btnCol)
            End If

        Else

            ' For an empty result an empty table is bound and all columns are cleared, including
            ' the Tune column, which the name check above adds again on the next non-empty result.
            dt = New DataTable()
            DataGridView1.DataSource = Nothing
            DataGridView1.Columns.Clear()
            DataGridView1.DataSource = dt
            LblSpots.Text = "0"
            lblNoResults.Visible = True
            lblNoResults.BringToFront()
        End If

        'Automatisches Scrollen und Markieren der Frequenz
        If (freq.HasValue AndAlso dt.Rows.Count > 0) And Not applyFreqFilter Then

            ' Highlighting runs only when the frequency filter is off and rows exist. Each row
            ' whose frequency rounds to the target kHz is selected, and the grid scrolls to the
            ' first one only when it is off screen.
            Dim targetFreq As Integer = CInt(freq.Value) ' Ganzzahlige Frequenz als Vergleichswert
            Dim firstMatchedRow As Integer = -1

            ' Alle Auswahlen aufheben und Treffer markieren
            DataGridView1.ClearSelection()
            For rowIndex As Integer = 0 To DataGridView1.Rows.Count - 1
                Dim cellValue = DataGridView1.Rows(rowIndex).Cells("Frequency").Value
                If cellValue IsNot Nothing AndAlso CInt(CDbl(cellValue)) = targetFreq Then
                    DataGridView1.Rows(rowIndex).Selected = True
                    If firstMatchedRow = -1 Then
                        firstMatchedRow = rowIndex
                    End If
                End If
            Next

            ' Scrollen an Anfang, falls nötig
            If firstMatchedRow >= 0 AndAlso Not DataGridView1.Rows(firstMatchedRow).Displayed Then
                DataGridView1.FirstDisplayedScrollingRowIndex = firstMatchedRow
            End If
        End If


    End Sub

    ''' <summary>
    ''' Rebinds the full list first, then clears each filter control; every checkbox that changes
    ''' state fires its handler, which runs ApplyFilters and writes its INI value, and clearing
    ''' non-empty search text restarts searchTimer.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles btnClearFilters.Click

        BindSWLData()
        cbFilterTuneFreq.Checked = False
        cbBConly.Checked = False
        cbOnAir.Checked = False
        cbFilterBand.Checked = False
        tbSearch.Text = ""

    End Sub

    ''' <summary>
    ''' Shows the current table sorted by Frequency through a DataView, leaving dt itself unsorted.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs)

        Dim dataView As New DataView(dt)
        dataView.Sort = "Frequency ASC"
        DataGridView1.DataSource = dataView

    End Sub

    ' Überarbeitete FormClosing-Methode
    Private Sub SWL_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        Logger.WriteDebug("SWL - FormClosing: Reason = " & e.CloseReason.ToString, LogLevel.Info)

        ' Detaches from Form1's events so they no longer reach this closing form, and stops the
        ' pending grid refresh timer.
        RemoveHandler Form1.FreqVFOAChanged, AddressOf OnFreqVFOAChanged
        RemoveHandler Form1.FreqVFOBChanged, AddressOf OnFreqVFOBChanged
        RemoveHandler Form1.SWLSpotsSent, AddressOf OnSpotsSent
        freqUiUpdateTimer.Stop()

        ' Position des Fensters speichern
        Form1.SavePosition(Me, Application.ProductName)

        ' A close not started by the user, such as Windows shutting down or the application
        ' closing its forms, shuts down the whole application, unless Form1 reports that its
        ' shutdown has already been called.
        If e.CloseReason <> CloseReason.UserClosing AndAlso Not Form1.shutdownAlreadyCalled Then
            ' SWL wird von außen geschlossen → ursprüngliches Verhalten übernehmen
            Logger.WriteDebug("SWL - FormClosing: External shutdown detected → calling ApplicationShutdown", LogLevel.Info)
            Form1.ApplicationShutdown("SWL_FormClosing (external)")
        Else
            ' Nur SWL wurde geschlossen – Anwendung bleibt aktiv
            Logger.WriteDebug("SWL - FormClosing: User closed only SWL window. No global shutdown.", LogLevel.Info)
        End If

    End Sub

    Private Sub OnModeVFOAChanged(newMode As String)
        lblVFOA.Text = newMode
    End Sub

    Private Sub OnModeVFOBChanged(newMode As String)
        lblVFOB.Text = newMode
    End Sub

    ''' <summary>
    ''' Handles Form1.FreqVFOAChanged. The label always follows VFO A; the scale, band selection and
    ''' grid change only while VFO A is active, since both helpers check activeVFO. The scale
    ''' updates at once while the grid rebuild waits for freqUiUpdateTimer.
    ''' </summary>
    Private Sub OnFreqVFOAChanged(newFreq As Double)
        lblFreqA.Text = newFreq.ToString("#,0.0", CultureInfo.CurrentCulture)
        ApplyLiveFreqVisuals(0, newFreq)
        QueueFreqUiUpdate(0, newFreq)
    End Sub

    ''' <summary>
    ''' Same as OnFreqVFOAChanged for VFO B, using index 1.
    ''' </summary>
    Private Sub OnFreqVFOBChanged(newFreq As Double)
        lblFreqB.Text = newFreq.ToString("#,0.0", CultureInfo.CurrentCulture)
        ApplyLiveFreqVisuals(1, newFreq)
        QueueFreqUiUpdate(1, newFreq)
    End Sub

    ''' <summary>
    ''' Immediate, cheap part of a frequency change: finds the band, moves the scale marker, stores
    ''' the whole-kHz lookup value and selects the band in cbBand. With no matching band currentBand
    ''' becomes Nothing and the scale switches to out-of-band mode. Example: 3950 kHz resolves to
    ''' 75m SW, not 80m HAM RADIO, because broadcast bands come first in allBands.
    ''' </summary>
    Private Sub ApplyLiveFreqVisuals(vfoIndex As Integer, newFreq As Double)

        ' The IsDisposed checks cover events that arrive after the form is closed.
        If Me.IsDisposed Then Exit Sub
        If activeVFO <> vfoIndex Then Exit Sub

        Dim band As BandInfo = GetBandForFrequency(newFreq)
        currentBand = band
        tuneFreq = newFreq
        lookupFreq = CInt(newFreq)
        isInternalBandChange = True
        cbBand.SelectedItem = band
        isInternalBandChange = False
        PanelScale.Invalidate()

    End Sub

    Private Sub QueueFreqUiUpdate(vfoIndex As Integer, newFreq As Double)

        If Me.IsDisposed Then Exit Sub

        If activeVFO <> vfoIndex Then Exit Sub

        ' Only the newest value is kept; an earlier one still waiting for the tick is overwritten.
        pendingFreqValue = newFreq

        pendingFreqUiUpdate = True

        ' The timer is started on the first queued value; later values before the next tick only
        ' overwrite pendingFreqValue.
        If Not freqUiUpdateTimer.Enabled Then freqUiUpdateTimer.Start()

        If (DateTime.UtcNow - lastQueuedFreqLogUtc).TotalSeconds >= 2 Then
            Logger.WriteDebug($"SWL - QueueFreqUiUpdate(): vfo={vfoIndex} freq={newFreq:#,0.0} activeVFO={activeVFO}", LogLevel.DebugLevel)
            lastQueuedFreqLogUtc = DateTime.UtcNow
        End If

    End Sub

    ''' <summary>
    ''' Flushes a queued frequency: clears the flag, then rebuilds the grid through ApplyFilters
    ''' with lookupFreq, which ApplyLiveFreqVisuals has already updated. The band lookup here feeds
    ''' the log line. The timer stops when nothing new was queued meanwhile.
    ''' </summary>
    Private Sub freqUiUpdateTimer_Tick(sender As Object, e As EventArgs) Handles freqUiUpdateTimer.Tick
        ' With nothing pending or a disposed form the timer stops instead of ticking idle.
        If Not pendingFreqUiUpdate OrElse Me.IsDisposed Then
            freqUiUpdateTimer.Stop()
            Exit Sub
        End If

        pendingFreqUiUpdate = False
        Dim newFreq = pendingFreqValue

        Dim band As BandInfo = GetBandForFrequency(newFreq)

        If (DateTime.UtcNow - lastFlushedFreqLogUtc).TotalSeconds >= 2 Then
            Logger.WriteDebug($"SWL - freqUiUpdateTimer_Tick(): applying freq={newFreq:#,0.0} band={If(band Is Nothing, "-", band.Name)}", LogLevel.DebugLevel)
            lastFlushedFreqLogUtc = DateTime.UtcNow
        End If

        ApplyFilters(cbOnAir.Checked, cbBConly.Checked, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)

        If pendingFreqUiUpdate Then
            freqUiUpdateTimer.Start()
        Else
            freqUiUpdateTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Turning the tune-frequency filter on unchecks the band filter, whose handler runs its own
    ''' filter pass, filters by the active VFO's frequency and replays that frequency so the scale
    ''' and lookupFreq match. Turning it off re-filters without the frequency filter and passes 0 as
    ''' the highlight frequency.
    ''' </summary>
    Private Sub cbFilterTuneFreq_CheckedChanged(sender As Object, e As EventArgs) Handles cbFilterTuneFreq.CheckedChanged
        If cbFilterTuneFreq.Checked Then
            cbFilterBand.Checked = False
            If activeVFO = 0 Then
                ApplyFilters(cbOnAir.Checked, cbBConly.Checked, tbSearch.Text, True, Form1.FreqVFOA)
                OnFreqVFOAChanged(Form1.FreqVFOA)
            Else
                ApplyFilters(cbOnAir.Checked, cbBConly.Checked, tbSearch.Text, True, Form1.FreqVFOB)
                OnFreqVFOBChanged(Form1.FreqVFOB)
            End If

        Else
            ApplyFilters(cbOnAir.Checked, cbBConly.Checked, tbSearch.Text, False, 0)
        End If
    End Sub

    ''' <summary>
    ''' Saves the on-air filter as "1" or "0", the values SWL_Load tests for.
    ''' </summary>
    Private Sub cbOnAir_CheckedChanged(sender As Object, e As EventArgs) Handles cbOnAir.CheckedChanged

        If cbOnAir.Checked Then

            ApplyFilters(True, cbBConly.Checked, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)
            helper.INI_WriteValueToFile("SWL", "FilterOnAir", "1", Form1.inifile)
        Else
            ApplyFilters(False, cbBConly.Checked, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)
            helper.INI_WriteValueToFile("SWL", "FilterOnAir", "0", Form1.inifile)
        End If

    End Sub

    ''' <summary>
    ''' TopMost keeps the window above other windows; the choice is saved to the INI file.
    ''' </summary>
    Private Sub cbOnTop_CheckedChanged(sender As Object, e As EventArgs) Handles cbOnTop.CheckedChanged

        If cbOnTop.Checked Then
            Me.TopMost = True
            Me.BringToFront()
            helper.INI_WriteValueToFile("SWL", "OnTop", "1", Form1.inifile)

        Else
            Me.TopMost = False
            helper.INI_WriteValueToFile("SWL", "OnTop", "0", Form1.inifile)
        End If

    End Sub

    ''' <summary>
    ''' Each keystroke restarts the one-second wait, so filtering happens once typing pauses.
    ''' </summary>
    Private Sub tbSearch_TextChanged(sender As Object, e As EventArgs) Handles tbSearch.TextChanged
        searchTimer.Stop()
        searchTimer.Start()
    End Sub

    ''' <summary>
    ''' One-shot per pause: the timer is stopped first. An empty text skips the search stage in
    ''' ApplyFilters.
    ''' </summary>
    Private Sub searchTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles searchTimer.Tick

        searchTimer.Stop()
        If String.IsNullOrEmpty(tbSearch.Text) Then
            ApplyFilters(cbOnAir.Checked, cbBConly.Checked, "", cbFilterTuneFreq.Checked, lookupFreq)
        Else
            ApplyFilters(cbOnAir.Checked, cbBConly.Checked, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as cbOnAir_CheckedChanged, for the broadcast-only filter.
    ''' </summary>
    Private Sub cbBConly_CheckedChanged(sender As Object, e As EventArgs) Handles cbBConly.CheckedChanged
        If cbBConly.Checked Then
            ApplyFilters(cbOnAir.Checked, True, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)
            helper.INI_WriteValueToFile("SWL", "FilterBCOnly", "1", Form1.inifile)
        Else
            ApplyFilters(cbOnAir.Checked, False, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)
            helper.INI_WriteValueToFile("SWL", "FilterBCOnly", "0", Form1.inifile)
        End If
    End Sub

    ''' <summary>
    ''' Clears the search text and re-filters at once; when the box had text, the change also raises
    ''' TextChanged, so searchTimer runs one more filter pass a second later.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        tbSearch.Text = Nothing
        ApplyFilters(cbOnAir.Checked, cbBConly.Checked, Nothing, cbFilterTuneFreq.Checked, lookupFreq)
    End Sub

    ''' <summary>
    ''' Appends the fixed band table to allBands, so it must run only once per form. All limits are
    ''' in kHz; Units only chooses label formatting. Broadcast bands precede ham bands, which
    ''' matters where ranges touch or overlap, e.g. 7200 is both the top of 40m HAM RADIO and the
    ''' bottom of 41m SW.
    ''' </summary>
    Private Sub InitAllBands()
        ' Rundfunk- und Amateurfunkbänder
        allBands.AddRange({
                        New BandInfo("VLF", 0, 30, "kHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("LW", 145, 285, "kHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("MW (AM)", 500, 1799, "kHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("120m SW", 2300, 2495, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("90m SW", 3200, 3400, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("75m SW", 3900, 4000, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("60m SW", 4750, 4995, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("49m SW", 5900, 6200, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("41m SW", 7200, 7450, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("31m SW", 9400, 9900, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("25m SW", 11600, 12100, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("22m SW", 13570, 13870, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("19m SW", 15100, 15830, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("16m SW", 17480, 17900, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("15m SW", 18900, 19020, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("13m SW", 21450, 21850, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("11m SW", 25600, 26100, "MHz", Color.DarkGoldenrod, Color.Yellow),
                        New BandInfo("2200m HAM RADIO", 135, 138, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("630m HAM RADIO", 472, 479, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("160m HAM RADIO", 1800, 2000, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("80m HAM RADIO", 3500, 4000, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("60m HAM RADIO", 5351, 5367, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("40m HAM RADIO", 7000, 7200, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("30m HAM RADIO", 10100, 10150, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("20m HAM RADIO", 14000, 14350, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("17m HAM RADIO", 18068, 18168, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("15m HAM RADIO", 21000, 21450, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("12m HAM RADIO", 24890, 24990, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("10m HAM RADIO", 28000, 29690, "MHz", Color.CadetBlue, Color.Lime),
                        New BandInfo("6m HAM RADIO", 50000, 52000, "MHz", Color.CadetBlue, Color.Lime)
                    })

        ' Three extra ham bands are appended at the end when Form1.useSpecialHamBandsInSWL is set;
        ' none of them overlaps an earlier entry.
        If Form1.useSpecialHamBandsInSWL Then

            allBands.Add(New BandInfo("8m HAM RADIO", 40000, 44000, "MHz", Color.CadetBlue, Color.Lime))
            allBands.Add(New BandInfo("5m HAM RADIO", 54000, 69900, "MHz", Color.CadetBlue, Color.Lime))
            allBands.Add(New BandInfo("4m HAM RADIO", 70000, 70500, "MHz", Color.CadetBlue, Color.Lime))
        End If
    End Sub


    ' Hilfsfunktion: Passendes Band ermitteln
    Public Function GetBandForFrequency(freqKhz As Double) As BandInfo
        ' Returns the first band in allBands whose inclusive range holds freqKhz, or Nothing.
        ' Examples: 3500 gives 80m HAM RADIO, 3950 gives 75m SW, 21450 gives 13m SW, and 8000
        ' gives Nothing.
        Return allBands.FirstOrDefault(Function(b) freqKhz >= b.LowKhz AndAlso freqKhz <= b.HighKhz)
    End Function

    ''' <summary>
    ''' Only records the autostart choice in the INI file.
    ''' </summary>
    Private Sub cbAutostart_CheckedChanged(sender As Object, e As EventArgs) Handles cbAutostart.CheckedChanged

        If cbAutostart.Checked Then


            helper.INI_WriteValueToFile("SWL", "Autostart", "1", Form1.inifile)
        Else


            helper.INI_WriteValueToFile("SWL", "Autostart", "0", Form1.inifile)
        End If
    End Sub

    ''' <summary>
    ''' The band and tune-frequency filters exclude each other: checking this one unchecks the
    ''' other, whose handler runs a filter pass before the one at the end of this method.
    ''' </summary>
    Private Sub cbFilterBand_CheckedChanged(sender As Object, e As EventArgs) Handles cbFilterBand.CheckedChanged
        If cbFilterBand.Checked Then
            cbFilterTuneFreq.Checked = False
            isBandFiltered = True
            helper.INI_WriteValueToFile("SWL", "FilterBand", "1", Form1.inifile)
        Else
            isBandFiltered = False
            helper.INI_WriteValueToFile("SWL", "FilterBand", "0", Form1.inifile)
        End If
        ApplyFilters(cbOnAir.Checked, cbBConly.Checked, tbSearch.Text, cbFilterTuneFreq.Checked, lookupFreq)

    End Sub

    ''' <summary>
    ''' Clicking a frequency display makes that VFO active; the property setter does the rest only
    ''' when the VFO actually changes.
    ''' </summary>
    Private Sub lblFreqA_Click(sender As Object, e As EventArgs) Handles lblFreqA.Click
        activeVFO = 0
    End Sub
    Private Sub lblFreqB_Click(sender As Object, e As EventArgs) Handles lblFreqB.Click
        activeVFO = 1
    End Sub
    ''' <summary>
    ''' Changing the value runs HandleActiveVFOChanged; assigning the current value does nothing.
    ''' </summary>
    Public Property activeVFO As Short
        Get
            Return _activeVFO
        End Get
        Set(value As Short)
            If _activeVFO <> value Then
                _activeVFO = value
                HandleActiveVFOChanged()
            End If
        End Set
    End Property
    ''' <summary>
    ''' With online True the active VFO's labels are gold and the other's dark goldenrod; with False
    ''' all four turn gray.
    ''' </summary>
    Public Sub FormatVFO(online As Boolean)
        If online = True Then
            If _activeVFO = 0 Then
                lblFreqA.ForeColor = Color.Gold
                lblFreqB.ForeColor = Color.DarkGoldenrod
                lblVFOA.ForeColor = Color.Gold
                lblVFOB.ForeColor = Color.DarkGoldenrod
            Else
                lblFreqA.ForeColor = Color.DarkGoldenrod
                lblFreqB.ForeColor = Color.Gold
                lblVFOA.ForeColor = Color.DarkGoldenrod
                lblVFOB.ForeColor = Color.Gold
            End If
        Else
            lblFreqA.ForeColor = Color.Gray
            lblFreqB.ForeColor = Color.Gray
            lblVFOA.ForeColor = Color.Gray
            lblVFOB.ForeColor = Color.Gray

        End If

    End Sub

    ''' <summary>
    ''' Saves the new active VFO, recolours the labels and replays that VFO's frequency. The replay
    ''' goes through ApplyLiveFreqVisuals, which, because _activeVFO already holds the new value,
    ''' sets tuneFreq and lookupFreq from the newly active VFO and queues a grid refresh.
    ''' </summary>
    Private Sub HandleActiveVFOChanged()
        If _activeVFO = 0 Then
            FormatVFO(True)
            tuneFreq = Form1.FreqVFOA
            lookupFreq = Form1.FreqVFOA
            helper.INI_WriteValueToFile("SWL", "ActiveVFO", "0", Form1.inifile)
            OnFreqVFOAChanged(Form1.FreqVFOA)
        Else
            FormatVFO(True)
            lblFreqA.ForeColor = Color.DarkGoldenrod
            lblFreqB.ForeColor = Color.Gold
            lblVFOA.ForeColor = Color.DarkGoldenrod
            lblVFOB.ForeColor = Color.Gold
            tuneFreq = Form1.FreqVFOA
            lookupFreq = Form1.FreqVFOB
            helper.INI_WriteValueToFile("SWL", "ActiveVFO", "1", Form1.inifile)
            OnFreqVFOBChanged(Form1.FreqVFOB)
        End If
    End Sub

    ' Event-Handler: verhindert, dass die Maus-Scrollbewegung den Eintrag ändert
    Private Sub cbStepSize_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbStepSize.SelectedIndexChanged

        ' The index is saved and read back by SWL_Load, which checks it against the item count.
        Dim idx As Integer = cbStepSize.SelectedIndex
        helper.INI_WriteValueToFile("SWL", "StepSize", idx.ToString(), Form1.inifile)
        Me.ActiveControl = Nothing

    End Sub

    ''' <summary>
    ''' Fires 100 ms after the last scale change. The command carries the active VFO index and the
    ''' frequency rounded to whole Hz. lastSentTuneFreqKhz advances only when sendTciAsync returns
    ''' True, so a failed send does not block a later one to the same frequency.
    ''' </summary>
    Private Async Sub sendDelayTimer_Tick(sender As Object, e As EventArgs) Handles sendDelayTimer.Tick

        ' Stopping first makes one send per burst of changes.
        sendDelayTimer.Stop()
        ' Prüfen, ob die Frequenz wirklich anders ist als zuletzt gesendet
        If lastSentTuneFreqKhz.HasValue AndAlso Math.Abs(lastSentTuneFreqKhz.Value - tuneFreq) < 0.05 Then
            Exit Sub ' (Toleranz: 0,05 kHz) -> nicht erneut senden!
        End If
        ' TCI takes Hz. 7099.9 kHz on VFO A becomes "VFO:0,0,7099900;".
        Dim tciCmd As String = "VFO:0," & activeVFO.ToString(CultureInfo.InvariantCulture) & "," & Math.Round(tuneFreq * 1000).ToString("0", CultureInfo.InvariantCulture) & ";"
        Logger.WriteDebug($"SWL - sendDelayTimer_Tick(): sending tuneFreq={tuneFreq:#,0.0}", LogLevel.DebugLevel)
        If Await Form1.Current.TCI.sendTciAsync(tciCmd, False) Then lastSentTuneFreqKhz = tuneFreq

    End Sub

    ''' <summary>
    ''' Handles a plain click: the trailing click of a drag is skipped, otherwise tuneFreq moves to
    ''' the clicked point and is sent at once. MouseDown has already scheduled a delayed send for
    ''' the same point; if this send has succeeded by then, that delayed send finds
    ''' lastSentTuneFreqKhz within 0.05 kHz and stops.
    ''' </summary>
    Private Async Sub PanelScale_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)

        If e.Button = MouseButtons.Left Then
            If suppressNextScaleClick Then
                suppressNextScaleClick = False
                Exit Sub
            End If

            UpdateScaleTuneFromMouse(e.X, False)
            ' Prüfen, ob die Frequenz wirklich anders ist als zuletzt gesendet
            If lastSentTuneFreqKhz.HasValue AndAlso Math.Abs(lastSentTuneFreqKhz.Value - tuneFreq) < 0.05 Then
                ' Refresh paints synchronously so the marker shows the new position even when
                ' nothing is sent.
                PanelScale.Refresh()
                Exit Sub ' (Toleranz: 0,05 kHz) -> nicht erneut senden!
            End If

            Dim tciCmd As String = "VFO:0," & activeVFO.ToString(CultureInfo.InvariantCulture) & "," & Math.Round(tuneFreq * 1000).ToString("0", CultureInfo.InvariantCulture) & ";"

            If Await Form1.Current.TCI.sendTciAsync(tciCmd, False) Then lastSentTuneFreqKhz = tuneFreq
            PanelScale.Refresh()

        End If

    End Sub

    ' Klick auf den Tune-Button einer Datagrid-Zeile
    Private Async Sub DataGridView1_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick

        ' Header clicks have RowIndex -1 and are ignored.
        If e.RowIndex >= 0 Then
            Dim columnName As String = DataGridView1.Columns(e.ColumnIndex).Name

            ' Sicherstellen, dass Button-Klick auf die "TuneButton"-Spalte ausgelöst wird
            If columnName = "TuneButton" Then

                ' The Frequency cell holds kHz, multiplied by 1000 for Hz: a 9410 row sends
                ' VFO:0,0,9410000; followed by Modulation:0,AM;.
                Dim row As DataGridViewRow = DataGridView1.Rows(e.RowIndex)
                Dim station = row.Cells("station").Value

                ' Daten aus der ausgewählten Zeile extrahieren
                Dim frequency = CLng(row.Cells("frequency").Value * 1000)

                'VFO ändern
                Dim cmd As String = "VFO:0,0," & frequency & ";"
                Await Form1.Current.TCI.sendTciAsync(cmd, False)

                'Modulation ändern
                cmd = "Modulation:0,AM;"
                Await Form1.Current.TCI.sendTciAsync(cmd, False)

            End If

        End If

    End Sub

    ' Doppelklick auf Datagrid-Zeile
    Private Async Sub DataGridView1_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DataGridView1.CellDoubleClick

        ' Double-clicking any cell of a data row sends the same two commands as the Tune button:
        ' the row's frequency in Hz, then AM modulation.
        If e.RowIndex >= 0 Then

            Dim row As DataGridViewRow = DataGridView1.Rows(e.RowIndex)
            Dim station = row.Cells("station").Value

            ' Daten aus der ausgewählten Zeile extrahieren
            Dim frequency = CLng(row.Cells("frequency").Value * 1000)

            'VFO ändern
            Dim cmd As String = "VFO:0,0," & frequency & ";"
            Await Form1.TCI.sendTciAsync(cmd, False)

            'Modulation ändern
            cmd = "Modulation:0,AM;"
            Await Form1.TCI.sendTciAsync(cmd, False)

        End If

    End Sub
    ''' <summary>
    ''' Runs only for user selections. It sends the active VFO to the centre of the chosen band,
    ''' e.g. 40m HAM RADIO 7000–7200 gives 7100 kHz, sent as 7100000 Hz, then turns on the band
    ''' filter unless the tune-frequency filter is active; checking that box runs its handler and a
    ''' filter pass.
    ''' </summary>
    Private Async Sub cbBand_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs) Handles cbBand.SelectionChangeCommitted

        ' Verhindert Rekursion, falls das Selection-Changed durch Code ausgelöst wird!
        If isInternalBandChange OrElse bandSelectionInProgress Then Exit Sub

        Dim band As BandInfo = TryCast(cbBand.SelectedItem, BandInfo)
        If band IsNot Nothing Then
            ' The Finally block clears the flag even when the send throws, so later selections are
            ' not blocked.
            bandSelectionInProgress = True

            Try
                Dim newFreq As Double = band.LowKhz
                Dim bandCenterKhz As Double = (band.LowKhz + band.HighKhz) / 2
                Dim tciCmd As String

                If activeVFO = 0 Then

                    tciCmd = "VFO:0,0," & CLng(bandCenterKhz * 1000).ToString() & ";"
                Else

                    tciCmd = "VFO:0,1," & CLng(bandCenterKhz * 1000).ToString() & ";"
                End If

                Await Form1.Current.TCI.sendTciAsync(tciCmd, False)
                If Not cbFilterTuneFreq.Checked Then
                    cbFilterBand.Checked = True
                End If
                tuneFreq = newFreq
                PanelScale.Refresh()
            Finally
                bandSelectionInProgress = False
            End Try
        End If

        ' Markierung sofort nach Auswahl entfernen:
        Me.ActiveControl = Nothing

    End Sub


End Class
