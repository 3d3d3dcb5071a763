' Runs the setup form: placing and initialising it on load, switching the Hamlib port editor
' between COM-port and endpoint entry, and owner-drawing the tab strip. Map styles flow from
' Globals.MapStyles and the INI file into a DataTable bound to DataGridViewMapStyles.
' InitMapStyleGrid must define that grid's columns with DataPropertyName values matching the
' table's column names, and SaveMapStyles writes the table back to the same Map_<key> sections.
' Colour cells hold signed ARGB integers, are shown as swatches by CellFormatting and are changed
' through a ColorDialog instead of typing. A style edit or a row change copies the row into the
' last* preview fields and restarts previewTimer, while the isLoading flag set during
' settings_Load keeps change handlers from reacting to values being filled in.
Imports Microsoft.Web.WebView2.Core
Imports System.Net.Sockets
Imports Newtonsoft.Json

Partial Public Class settings
    Inherits Form

    ' Normalizes endpoint examples that the UI should suggest when the selected rig
    ' does not require a serial port.
    Private Function GetHamlibEndpointExample(info As HamlibRigInfo) As String
        ' The null-conditional plus the If fallback turn a missing info or hint into an empty
        ' string, and Trim/ToLowerInvariant let values such as " Network " still match the
        ' lowercase cases below.
        Select Case If(info?.PortTypeHint, String.Empty).Trim().ToLowerInvariant()
            ' Both network-style hints get the same loopback host:port suggestion.
            Case "udp_network", "network"
                Return "127.0.0.1:5000"
            Case "device"
                ' A "device" hint gets a named-pipe style path as its suggestion.
                Return "\\.\pipe\dttsp"
            Case Else
                ' Any other hint, including none at all, yields an empty string, so the caller
                ' leaves an empty endpoint empty.
                Return String.Empty
        End Select
    End Function

    ' Switches the Hamlib endpoint editor between COM-port selection and free-form
    ' endpoint entry while preserving the current value.
    Private Sub UpdateHamlibPortEditors()
        ' Returns before touching any control when the endpoint text box does not exist, so the
        ' label and tooltip updates below also depend on it.
        If hamlibEndpointTextBox Is Nothing Then
            Return
        End If

        ' The value is read before the editors are swapped and written back at the end, so
        ' switching between serial and non-serial rigs carries the current text across.
        Dim currentEndpoint As String = GetHamlibEndpointText()
        Dim info As HamlibRigInfo = GetSelectedHamlibRigInfo()
        Dim useSerialPort As Boolean = HamlibRigUsesSerialPort(info)

        ' Exactly one of the two editors is visible; the baud combo stays on screen but is
        ' disabled when the rig does not use a serial port.
        cbHamlibPort.Visible = useSerialPort
        hamlibEndpointTextBox.Visible = Not useSerialPort
        cbHamlibBaud.Enabled = useSerialPort

        If useSerialPort Then
            Label77.Text = "COM port"
            Label80.Text = "Baud"
            ToolTip1.SetToolTip(cbHamlibPort, "Select the COM port used by the rig")
            ' The tooltip of the hidden editor is cleared so it does not keep a hint that no
            ' longer applies.
            ToolTip1.SetToolTip(hamlibEndpointTextBox, Nothing)
        Else
            Label77.Text = "Endpoint"
            Label80.Text = "Baud (n/a)"
            ToolTip1.SetToolTip(hamlibEndpointTextBox, "Enter the Hamlib endpoint manually, e.g. host:port or device path")
            ToolTip1.SetToolTip(cbHamlibPort, Nothing)

            ' The example is only filled in when nothing is entered, so a user-typed endpoint is
            ' never overwritten; in serial mode an empty value stays empty.
            If String.IsNullOrWhiteSpace(currentEndpoint) Then
                currentEndpoint = GetHamlibEndpointExample(info)
            End If
        End If

        SetHamlibEndpointText(currentEndpoint)
    End Sub

    ''' <summary>
    ''' Order matters here: data sources and grids are filled while isLoading is set, the old*
    ''' snapshots follow, and the custom tab drawing is wired last once all tabs exist.
    ''' </summary>
    Private Sub settings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bgForm As Form
        DarkModeHelper.UseImmersiveDarkMode(Me.Handle, True)

        ' While this flag is True, handlers such as cbSpotToN1MM_CheckedChanged return early, so
        ' filling controls from settings does not trigger their side effects.
        isLoading = True
        Me.Text = "Setup for " & Form1.appname & " V " & Application.ProductVersion

        Dim cursorPos As Point = Cursor.Position
        ' Manual start position is needed, otherwise the Location assigned below would be replaced
        ' by the default placement.
        Me.StartPosition = FormStartPosition.Manual

        ' Get the working area of the screen the cursor is currently on
        Dim screenBounds As Rectangle = Screen.FromPoint(cursorPos).WorkingArea

        ' Place the form at the cursor position, kept inside the working area
        Dim x As Integer = Math.Max(screenBounds.Left, Math.Min(cursorPos.X, screenBounds.Right - Me.Width))
        ' Min keeps the right/bottom edge inside the working area and Max keeps the left/top edge
        ' inside; e.g. area 0–1920 wide, form 600 wide, cursor X 1700 gives Min(1700, 1320) =
        ' 1320, Max(0, 1320) = 1320. If the form is wider than the area, Max wins and the left
        ' edge stays visible.
        Dim y As Integer = Math.Max(screenBounds.Top, Math.Min(cursorPos.Y, screenBounds.Bottom - Me.Height))

        Me.Location = New Point(x, y)


        LoadMapResources()
        InitializeDataGridViewFreqColor()
        InitializeDataGridViewIgnoreSpots()
        DataGridViewTelnet.BackgroundColor = Color.FromArgb(25, 35, 45)
        FillCbLogImportType()
        LoadTextToSpeechSettings()

        ' The flag is cleared here, so the defaults assigned further down run with change handlers
        ' active.
        isLoading = False

        oldTCIIP = tbTCIIP.Text
        oldTCIPort = CStr(numTCIPort.Value)


        ' If none of the three radio buttons is checked, oldRadioType keeps whatever value it
        ' already had.
        If rbRadioTCI.Checked Then
            oldRadioType = "TCI"
        ElseIf rbRadioHamlib.Checked Then
            oldRadioType = "Hamlib"
        ElseIf rbRadioNone.Checked Then
            oldRadioType = "None"
        End If
        ' Filling Baud as combobox items and setting the default
        cbHamlibBaud.Items.Clear()
        ' Clearing the list also clears the selection, after which the check below selects 19200;
        ' SelectedItem matches because the items are strings.
        cbHamlibBaud.Items.AddRange(New Object() {"4800", "9600", "19200", "38400", "57600", "115200"})

        If cbHamlibBaud.SelectedIndex = -1 Then
            cbHamlibBaud.SelectedItem = "19200"
        End If

        ' Default IP when empty
        If tbTCIIP.Text = "" Then
            tbTCIIP.Text = "127.0.0.1"
        End If

        ' Telnet output address, port and enabled state are captured the same way as the TCI
        ' values.
        oldTelnetOutputIP = tbTelnetOutputIP.Text
        oldTelnetOutputPort = CStr(nupTelnetOutputPort.Value)
        oldTelnetOutputEnabled = cbEnableTelnetOutput.Checked

        ' A doubled ampersand shows one literal "&", since a single one would mark a keyboard
        ' mnemonic.
        btnSave.Text = "save && close"
        ' All log-specific group boxes are stacked on the ADIF box's position so they share one
        ' spot; the alarm box is only aligned horizontally.
        gbLog4OMSettings.Location = gbAdifSettings.Location
        gbLogHXSettings.Location = gbAdifSettings.Location
        gbN1MMSettings.Location = gbAdifSettings.Location
        gbSwisslogSettings.Location = gbAdifSettings.Location
        gbRUMLogNGSettings.Location = gbAdifSettings.Location
        gbDXLogSettings.Location = gbAdifSettings.Location
        gbTwiggerSettings.Location = gbAdifSettings.Location
        gbQLogSettings.Location = gbAdifSettings.Location
        gbDXLabSettings.Location = gbAdifSettings.Location
        gbAlarmSettings.Left = gbAdifSettings.Left


        ' The Hamlib group is placed over the TCI settings group so the two share the same area.
        gbHamlib.Location = gbTCISettings.Location

        ToolTip1.SetToolTip(tbTelnetUser, "If you fill in your callsign here, you can leave 'user' in the telnet-connections blank")
        ToolTip1.SetToolTip(cbNoModeHamlib, "Logic is reversed with shift-doubleclick on spot. If checked => shift will send mode, if not checked => shift will not send mode")
        ToolTip1.SetToolTip(cbNoModeTCI, "Logic is reversed with shift-doubleclick on spot. If checked => shift will send mode, if not checked => shift will not send mode")
        ToolTip1.SetToolTip(cbNoModeTCISpotInfo, "If checked, TCI spot messages will be sent without mode information")
        ' Tag may carry another form; it is closed once the setup form has loaded, through Invoke
        ' when the call comes from a different thread than the one that owns that form.
        bgForm = TryCast(Me.Tag, Form)
        If bgForm IsNot Nothing AndAlso Not bgForm.IsDisposed Then
            If bgForm.InvokeRequired Then
                bgForm.Invoke(Sub() bgForm.Close())
            Else
                bgForm.Close()
            End If
        End If

        ' With OwnerDrawFixed, TabControl1_DrawItem paints every tab, and Fixed sizing makes the
        ' ItemSize set by AdjustSetupTabWidths apply to all tabs.
        TabControl1.DrawMode = TabDrawMode.OwnerDrawFixed
        TabControl1.SizeMode = TabSizeMode.Fixed

        ' Ensure Setup tabs can fit some captions, so it doesn't always require scrolling
        EnsureTextToSpeechTab()
        ' EnsureTextToSpeechTab runs first so its caption is included when the widest tab caption
        ' is measured.
        AdjustSetupTabWidths()

        ' The handlers are attached in code on each Load of this form instance rather than through
        ' Handles clauses.
        AddHandler TabControl1.DrawItem, AddressOf TabControl1_DrawItem
        AddHandler TabControl1.Paint, AddressOf TabControl1_Paint
        AddHandler TabControl1.Resize, AddressOf TabControl1_Resize

        InitMapStyleGrid()
        CalcARGBColor()

        ' Called directly because cbSpotToN1MM_CheckedChanged was suppressed while isLoading was
        ' set, so the N1MM target controls would otherwise not reflect the loaded checkbox state.
        UpdateN1MMTargetUi()
    End Sub

    ''' <summary>
    ''' Shows three states: forwarding disabled, enabled without a selected window signature, or
    ''' enabled with its signature shown after "Target: ".
    ''' </summary>
    Private Sub UpdateN1MMTargetUi()
        Dim enabled As Boolean = cbSpotToN1MM.Checked
        btnPickN1MMWindow.Visible = enabled
        lblN1MMWindowTarget.Visible = enabled
        btnPickN1MMWindow.Enabled = enabled
        If Not enabled Then
            lblN1MMWindowTarget.Text = "N1MM forwarding disabled"
        ElseIf String.IsNullOrWhiteSpace(selectedN1MMWindowSignature) Then
            lblN1MMWindowTarget.Text = "No N1MM target window selected"
        Else
            lblN1MMWindowTarget.Text = "Target: " & selectedN1MMWindowSignature
        End If
    End Sub

    Private Sub cbSpotToN1MM_CheckedChanged(sender As Object, e As EventArgs) Handles cbSpotToN1MM.CheckedChanged
        ' Ignores changes made while settings are being loaded; settings_Load calls
        ' UpdateN1MMTargetUi itself afterwards.
        If isLoading Then Return
        UpdateN1MMTargetUi()
    End Sub

    ''' <summary>
    ''' With AutoGenerateColumns off, only these columns appear, and each binds by DataPropertyName
    ''' to a column of the DataTable built in LoadMapStyles. The Name values let
    ''' UpdatePreviewFromRow read cells by name, so renaming one breaks that lookup.
    ''' </summary>
    Private Sub InitMapStyleGrid()
        With DataGridViewMapStyles
            .AutoGenerateColumns = False
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .ReadOnly = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .MultiSelect = False
            .Columns.Clear()
            .ForeColor = Color.Black

            ' Map name
            Dim nameCol As New DataGridViewTextBoxColumn()
            nameCol.DataPropertyName = "DisplayName"
            nameCol.HeaderText = "Map"
            nameCol.ReadOnly = True
            .Columns.Add(nameCol)

            ' Hidden key column (used to find the map in the INI when saving)
            Dim keyCol As New DataGridViewTextBoxColumn()
            keyCol.DataPropertyName = "MapKey"
            keyCol.Name = "MapKey"
            keyCol.Visible = False
            ' Same collection as .Columns inside the With block; MapKey is hidden but still bound,
            ' so SaveMapStyles and the preview can find the INI section.
            DataGridViewMapStyles.Columns.Add(keyCol)

            ' Brightness (0–200)
            Dim brightnessCol As New DataGridViewNumericUpDownColumn()
            ' Brightness and contrast are both limited to 0–200 in steps of 5 by the numeric
            ' up-down column settings.
            brightnessCol.DataPropertyName = "Brightness"
            brightnessCol.Name = "Brightness"
            brightnessCol.HeaderText = "Brightness"
            brightnessCol.Minimum = 0
            brightnessCol.Maximum = 200
            brightnessCol.Increment = 5
            brightnessCol.Width = 60
            .Columns.Add(brightnessCol)

            ' Contrast (0–200)
            Dim contrastCol As New DataGridViewNumericUpDownColumn()
            contrastCol.DataPropertyName = "Contrast"
            contrastCol.Name = "Contrast"
            contrastCol.HeaderText = "Contrast"
            contrastCol.Minimum = 0
            contrastCol.Maximum = 200
            contrastCol.Increment = 5
            contrastCol.Width = 60
            .Columns.Add(contrastCol)

            ' Beam color (side lines) as text (ARGB int)
            Dim beamCol As New DataGridViewTextBoxColumn()
            ' Colour columns are bound to Integer values; CellFormatting replaces the number with
            ' a coloured swatch and CellBeginEdit blocks typing into them.
            beamCol.DataPropertyName = "BeamColor"
            beamCol.Name = "BeamColor"
            beamCol.HeaderText = "Beam Color (side lines)"
            beamCol.Width = 100
            .Columns.Add(beamCol)

            ' Beam center color
            Dim beamCenterCol As New DataGridViewTextBoxColumn()
            beamCenterCol.DataPropertyName = "BeamCenterColor"
            beamCenterCol.Name = "BeamCenterColor"
            beamCenterCol.HeaderText = "Beam Color (center line)"
            beamCenterCol.Width = 100
            .Columns.Add(beamCenterCol)

            ' Greyline transparency (0–255)
            Dim greylineAlphaCol As New DataGridViewNumericUpDownColumn()
            greylineAlphaCol.DataPropertyName = "GreylineAlpha"
            greylineAlphaCol.Name = "GreylineAlpha"
            greylineAlphaCol.HeaderText = "Greyline transparency"
            greylineAlphaCol.Minimum = 0
            ' The 0–255 range matches the alpha channel of a colour.
            greylineAlphaCol.Maximum = 255
            greylineAlphaCol.Increment = 5
            greylineAlphaCol.Width = 80
            .Columns.Add(greylineAlphaCol)

            ' Greyline color
            Dim greylineCol As New DataGridViewTextBoxColumn()
            greylineCol.DataPropertyName = "GreylineColor"
            greylineCol.Name = "GreylineColor"
            greylineCol.HeaderText = "Greyline Color"
            greylineCol.Width = 60
            .Columns.Add(greylineCol)
        End With
    End Sub

    Private Sub LoadMapStyles()
        ' 1) Build a DataTable with one row per map style
        Dim t As New DataTable()
        t.Columns.Add("DisplayName", GetType(String))
        t.Columns.Add("MapKey", GetType(String))
        t.Columns.Add("Brightness", GetType(Integer))
        t.Columns.Add("Contrast", GetType(Integer))
        t.Columns.Add("BeamColor", GetType(Integer))
        t.Columns.Add("BeamCenterColor", GetType(Integer))
        t.Columns.Add("GreylineAlpha", GetType(Integer))
        t.Columns.Add("GreylineColor", GetType(Integer))

        ' For each map style, read the corresponding section from the INI
        For Each style As MapStyleDef In Globals.MapStyles
            ' The same Map_<key> section name is rebuilt in SaveMapStyles, so both sides address
            ' the same INI section.
            Dim sectionName As String = "Map_" & style.Key

            ' Reading with an empty default means a missing key fails IsNumeric below and falls
            ' back to the style's default value.
            Dim bColorsTok As String = helper.INI_ReadValueFromFile(sectionName, "ColorBeam", "", Form1.inifile)
            Dim bColorsCenterTok As String = helper.INI_ReadValueFromFile(sectionName, "ColorBeamCenter", "", Form1.inifile)

            Dim bright As String = helper.INI_ReadValueFromFile(sectionName, "Brightness", "", Form1.inifile)
            Dim cont As String = helper.INI_ReadValueFromFile(sectionName, "Contrast", "", Form1.inifile)
            Dim gAlpha As String = helper.INI_ReadValueFromFile(sectionName, "GreylineAlpha", "", Form1.inifile)
            Dim gColor As String = helper.INI_ReadValueFromFile(sectionName, "GreylineColor", "", Form1.inifile)

            Dim beamColor As Color =
    If(IsNumeric(bColorsTok), Color.FromArgb(CInt(bColorsTok)), style.DefaultBeamColor)

            Dim beamCenterColor As Color =
    If(IsNumeric(bColorsCenterTok), Color.FromArgb(CInt(bColorsCenterTok)), style.DefaultBeamCenterColor)

            Dim brVal As Integer =
                If(IsNumeric(bright), CInt(bright), style.DefaultBrightness)

            Dim ctVal As Integer =
                If(IsNumeric(cont), CInt(cont), style.DefaultContrast)

            Dim gaVal As Integer =
    If(IsNumeric(gAlpha), CInt(gAlpha), style.DefaultGreylineAlpha)

            Dim glColor As Color =
    If(IsNumeric(gColor), Color.FromArgb(CInt(gColor)), style.DefaultGreylineColor)

            ' The greyline colour is rebuilt from R, G and B only, so any stored alpha is dropped
            ' and the colour becomes opaque; e.g. a stored half-transparent red is shown as opaque
            ' red, and transparency comes from the GreylineAlpha column instead.
            t.Rows.Add(style.DisplayName, style.Key, brVal, ctVal, beamColor.ToArgb, beamCenterColor.ToArgb, gaVal, Color.FromArgb(glColor.R, glColor.G, glColor.B).ToArgb)
        Next

        ' 2) Set the DataTable as the DataSource of the grid
        DataGridViewMapStyles.DataSource = t

        ' The formatting handler is attached here in code instead of with a Handles clause.
        AddHandler DataGridViewMapStyles.CellFormatting, AddressOf DataGridViewMapStyles_CellFormatting
    End Sub

    Private Sub SaveMapStyles()
        ' Exits without writing anything when the grid is not bound to a DataTable, for example
        ' before LoadMapStyles has run.
        Dim t As DataTable = TryCast(DataGridViewMapStyles.DataSource, DataTable)
        If t Is Nothing Then Exit Sub

        For Each r As DataRow In t.Rows
            Dim key As String = r("MapKey").ToString()
            Dim section As String = "Map_" & key

            ' These three cells are converted without a DBNull check; rows built by LoadMapStyles
            ' always hold values in them.
            Dim bright As Integer = Convert.ToInt32(r("Brightness"))
            Dim contrast As Integer = Convert.ToInt32(r("Contrast"))
            Dim greylineAlpha As Integer = Convert.ToInt32(r("GreylineAlpha"))

            ' Write brightness and contrast
            helper.INI_WriteValueToFile(section, "Brightness", bright.ToString(), Form1.inifile)
            helper.INI_WriteValueToFile(section, "Contrast", contrast.ToString(), Form1.inifile)

            ' Beam color (ARGB integer)
            If Not IsDBNull(r("BeamColor")) Then
                Dim beamColor As Integer = Convert.ToInt32(r("BeamColor"))
                helper.INI_WriteValueToFile(section, "ColorBeam", beamColor.ToString(), Form1.inifile)
            End If

            ' Beam center color (ARGB integer)
            If Not IsDBNull(r("BeamCenterColor")) Then
                Dim beamCenterColor As Integer = Convert.ToInt32(r("BeamCenterColor"))
                helper.INI_WriteValueToFile(section, "ColorBeamCenter", beamCenterColor.ToString(), Form1.inifile)
            End If

            ' Greyline transparency
            helper.INI_WriteValueToFile(section, "GreylineAlpha", greylineAlpha.ToString(), Form1.inifile)
            ' Greyline color (ARGB integer)
            If Not IsDBNull(r("GreylineColor")) Then
                Dim greylineColorValue As Integer = Convert.ToInt32(r("GreylineColor"))
                helper.INI_WriteValueToFile(section, "GreylineColor", greylineColorValue.ToString(), Form1.inifile)
            End If
        Next

        Logger.WriteDebug("SaveMapStyles(): Map styles saved to INI", LogLevel.Info)

    End Sub

    Private Sub DataGridViewMapStyles_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)

        ' RowIndex -1 is the header row, which is left untouched.
        If e.RowIndex >= 0 Then
            Dim propName As String = DataGridViewMapStyles.Columns(e.ColumnIndex).DataPropertyName
            If propName = "BeamColor" OrElse propName = "BeamCenterColor" OrElse propName = "GreylineColor" Then
                ' A numeric colour value is shown as the cell's background with the text blanked;
                ' the selection colours are set to the same colour so the swatch stays visible and
                ' the number hidden when the row is selected.
                If e.Value IsNot Nothing AndAlso IsNumeric(e.Value) Then
                    Dim c As Color = Color.FromArgb(CInt(e.Value))
                    e.CellStyle.BackColor = c
                    e.CellStyle.SelectionBackColor = c
                    e.CellStyle.SelectionForeColor = c
                    e.Value = ""

                    ' Tells the grid the displayed value is final so it does not apply its own
                    ' formatting to the blank text.
                    e.FormattingApplied = True

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Colour cells are edited through this dialog because CellBeginEdit cancels in-place editing
    ''' for them.
    ''' </summary>
    Private Sub DataGridViewMapStyles_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewMapStyles.CellClick
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim propName As String = DataGridViewMapStyles.Columns(e.ColumnIndex).DataPropertyName
            If propName = "BeamColor" OrElse propName = "BeamCenterColor" OrElse propName = "GreylineColor" Then
                Using colorDlg As New ColorDialog()
                    Dim initialColor As Color = Color.Gray
                    Dim cellValue As Object = DataGridViewMapStyles.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
                    If cellValue IsNot Nothing AndAlso Not IsDBNull(cellValue) Then
                        Dim argb As Integer
                        ' The cell may hold an Integer from the DataTable, a Color, or text;
                        ' anything unparseable leaves the dialog starting at gray.
                        If TypeOf cellValue Is Integer Then
                            initialColor = Color.FromArgb(CInt(cellValue))
                        ElseIf TypeOf cellValue Is Color Then
                            initialColor = DirectCast(cellValue, Color)
                        ElseIf Integer.TryParse(cellValue.ToString(), argb) Then
                            initialColor = Color.FromArgb(argb)
                        End If
                    End If
                    colorDlg.Color = initialColor
                    ' Seeds the dialog's custom colour palette with the current colour so it can
                    ' be picked again.
                    colorDlg.CustomColors = New Integer() {initialColor.ToArgb()}
                    If colorDlg.ShowDialog = DialogResult.OK Then
                        ' Writing an ARGB integer updates the bound Integer column and raises
                        ' CellValueChanged, which refreshes the preview.
                        DataGridViewMapStyles.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = colorDlg.Color.ToArgb()
                        DataGridViewMapStyles.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.BackColor = colorDlg.Color
                        DataGridViewMapStyles.Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor = colorDlg.Color
                    End If
                End Using
                ' Commits the cell so the new value reaches the DataTable before saving.
                DataGridViewMapStyles.EndEdit()
            End If

        End If
    End Sub

    Private Sub DataGridViewMapStyles_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) Handles DataGridViewMapStyles.CellBeginEdit
        Dim propName As String = DataGridViewMapStyles.Columns(e.ColumnIndex).DataPropertyName
        If propName = "BeamColor" OrElse propName = "BeamCenterColor" OrElse propName = "GreylineColor" Then
            ' Cancelling edit mode stops users from typing raw numbers into colour cells;
            ' CellClick provides the colour picker instead.
            e.Cancel = True

        End If

    End Sub

    Private Sub DataGridViewMapStyles_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewMapStyles.CellValueChanged
        If e.RowIndex >= 0 Then
            Dim propName As String = DataGridViewMapStyles.Columns(e.ColumnIndex).DataPropertyName
            ' Only the style columns refresh the preview; the name and key columns do not.
            If propName = "Brightness" OrElse propName = "Contrast" _
           OrElse propName = "BeamColor" OrElse propName = "BeamCenterColor" OrElse propName = "GreylineAlpha" OrElse propName = "GreylineColor" Then
                UpdatePreviewFromRow(DataGridViewMapStyles.Rows(e.RowIndex))
            End If
        End If
    End Sub

    Private Sub DataGridViewMapStyles_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridViewMapStyles.SelectionChanged
        If DataGridViewMapStyles.CurrentRow IsNot Nothing Then
            ' Selecting another map row previews its current values even when nothing has changed.
            UpdatePreviewFromRow(DataGridViewMapStyles.CurrentRow)
        End If
    End Sub

    Private Sub UpdatePreviewFromRow(row As DataGridViewRow)
        ' The new-row placeholder is skipped because it has no bound values.
        If row Is Nothing OrElse row.IsNewRow Then Exit Sub

        ' 1) Map's INI key
        Dim key As String = TryCast(row.Cells("MapKey").Value, String)
        ' Without a map key the method exits before any last* field is changed, so the previous
        ' preview values remain.
        If String.IsNullOrEmpty(key) Then Exit Sub

        lastMapKey = key

        Dim brObj As Object = row.Cells("Brightness").Value
        ' Each value falls back to a fixed default when its cell is empty or not numeric: 100
        ' brightness, 100 contrast, gray beam, green beam centre, alpha 200 and white greyline;
        ' these differ from the per-style defaults used in LoadMapStyles.
        Dim br As Integer = 100
        If brObj IsNot Nothing AndAlso IsNumeric(brObj) Then
            br = Convert.ToInt32(brObj)
        End If
        lastBrightness = br

        Dim ctObj As Object = row.Cells("Contrast").Value
        Dim ct As Integer = 100
        If ctObj IsNot Nothing AndAlso IsNumeric(ctObj) Then
            ct = Convert.ToInt32(ctObj)
        End If
        lastContrast = ct

        Dim bcObj As Object = row.Cells("BeamColor").Value
        Dim beamColor As Color = Color.Gray
        If bcObj IsNot Nothing AndAlso IsNumeric(bcObj) Then
            beamColor = Color.FromArgb(Convert.ToInt32(bcObj))
        End If
        lastBeamColor = beamColor

        Dim bccObj As Object = row.Cells("BeamCenterColor").Value
        Dim beamCenterColor As Color = Color.Green
        If bccObj IsNot Nothing AndAlso IsNumeric(bccObj) Then
            beamCenterColor = Color.FromArgb(Convert.ToInt32(bccObj))
        End If
        lastBeamCenterColor = beamCenterColor

        Dim gAObj As Object = row.Cells("GreylineAlpha").Value
        Dim gA As Integer = 200
        If gAObj IsNot Nothing AndAlso IsNumeric(gAObj) Then
            gA = Convert.ToInt32(gAObj)
        End If
        lastGreylineAlpha = gA

        Dim glColorObj As Object = row.Cells("GreylineColor").Value
        Dim glColor As Color = Color.White
        If glColorObj IsNot Nothing AndAlso IsNumeric(glColorObj) Then
            glColor = Color.FromArgb(Convert.ToInt32(glColorObj))
        End If
        lastGreylineColor = glColor

        ' 2) (Re)start previewTimer
        RestartPreviewTimer()
    End Sub

    Private Sub LoadMapResources()
        ' DisplayMember and ValueMember are set before DataSource, so the combo shows style names
        ' while SelectedValue yields the style key, in Globals.MapStyles order.
        comboWebMap.DisplayMember = "Name"
        comboWebMap.ValueMember = "Key"

        ' 1) Build a List(Of MapComboItem) from Globals.MapStyles
        Dim items As New List(Of MapComboItem)()
        For Each st As MapStyleDef In Globals.MapStyles
            items.Add(New MapComboItem() With {
            .Name = st.DisplayName,
            .Key = st.Key
        })
        Next

        ' 2) Assign that List(Of MapComboItem) to ComboBox
        comboWebMap.DataSource = items
    End Sub

    Public Sub ReadDisabledModes()
        ' Read INI value for DisabledModes
        Dim disabledModes As String = helper.INI_ReadValueFromFile("TCI", "DisabledModes", "", Form1.inifile)
        ' An empty INI value splits into one empty string, so no mode checkbox is checked; entries
        ' are not trimmed, so " CW" after a comma would not match "CW".
        Dim modeList() As String = disabledModes.Split(","c)

        ' Iterate all (displayed) modes and check if they are disabled
        For Each ctrl As Control In CheckBoxPanelModes.Controls
            If TypeOf ctrl Is CheckBox Then
                Dim checkbox As CheckBox = DirectCast(ctrl, CheckBox)
                Dim mode As String = checkbox.Text
                checkbox.Checked = modeList.Contains(mode)
            End If
        Next
    End Sub

    Public Sub ReadDisabledBands()
        ' Read INI value for DisabledBands
        Dim disabledBands As String = helper.INI_ReadValueFromFile("TCI", "DisabledBands", "", Form1.inifile)
        ' Parsed the same way as DisabledModes: comma separated, untrimmed, exact match on the
        ' checkbox text.
        Dim bandList() As String = disabledBands.Split(","c)

        ' Iterate all bands and check if they are disabled
        For Each ctrl As Control In CheckBoxPanelBands.Controls
            If TypeOf ctrl Is CheckBox Then
                Dim checkbox As CheckBox = DirectCast(ctrl, CheckBox)
                Dim band As String = checkbox.Text
                checkbox.Checked = bandList.Contains(band)
            End If
        Next
    End Sub

    Private Sub InitializeDataGridViewIgnoreSpots()
        ' Set background color of the cells
        DataGridViewIgnoreSpots.BackgroundColor = Color.FromArgb(25, 35, 45)
        DataGridViewIgnoreSpots.DefaultCellStyle.BackColor = Color.FromArgb(25, 35, 45)
        DataGridViewIgnoreSpots.DefaultCellStyle.ForeColor = Color.White
        DataGridViewIgnoreSpots.DefaultCellStyle.SelectionBackColor = Color.DodgerBlue
        DataGridViewIgnoreSpots.DefaultCellStyle.SelectionForeColor = Color.White

        ' The grid Band column is of type DataGridViewComboBoxColumn, 
        ' so we must fill it with the bands
        Dim comboColumn As DataGridViewComboBoxColumn = TryCast(DataGridViewIgnoreSpots.Columns("Band"), DataGridViewComboBoxColumn)
        If comboColumn IsNot Nothing Then
            comboColumn.Items.Clear()
            comboColumn.Items.AddRange(helper.GetBands().ToArray())
            comboColumn.DefaultCellStyle.ForeColor = Color.White

        End If

        ' The grid Mode column is of type DataGridViewComboBoxColumn, 
        ' so we must fill it with the modes.
        ' "All" is added to ignore all modes.
        Dim comboColumnMode As DataGridViewComboBoxColumn = TryCast(DataGridViewIgnoreSpots.Columns("Mode"), DataGridViewComboBoxColumn)
        If comboColumnMode IsNot Nothing Then
            comboColumnMode.Items.Clear()
            ' "All" is inserted before the modes so it is the first choice in the list.
            comboColumnMode.Items.Add("All")
            comboColumnMode.Items.AddRange(FreqMan.GetAllModes().ToArray())
            comboColumnMode.DefaultCellStyle.ForeColor = Color.White

        End If
    End Sub

    Private Sub DataGridViewIgnoreSpots_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles DataGridViewIgnoreSpots.EditingControlShowing
        ' The grid can reuse its editing control, so the DrawItem handler is removed before being
        ' added to keep it from being attached more than once.
        Dim combo As ComboBox = TryCast(e.Control, ComboBox)
        If combo IsNot Nothing Then
            combo.DrawMode = DrawMode.OwnerDrawFixed
            ' DropDownList limits entries to the band and mode items filled in above.
            combo.DropDownStyle = ComboBoxStyle.DropDownList
            RemoveHandler combo.DrawItem, AddressOf ComboBox_DrawItem
            AddHandler combo.DrawItem, AddressOf ComboBox_DrawItem
        End If
    End Sub

    ''' <summary>
    ''' Fixed-size tabs: each as wide as the longest caption, wider when the row has room, so the
    ''' tabs share the strip and only scroll when the captions cannot fit.
    ''' </summary>
    Private Sub AdjustSetupTabWidths()
        If TabControl1.TabCount = 0 Then Return
        ' Example: widest caption 88 px gives 100; an 804 px wide strip with 8 tabs gives a share
        ' of 100, so each tab is 100 wide. At 404 px the share is only 50, the 100 px width wins,
        ' and the strip scrolls. The zero-tab guard avoids dividing by zero and calling Max on an
        ' empty sequence.
        Dim widest As Integer = TabControl1.TabPages.Cast(Of TabPage)().Max(Function(p) TextRenderer.MeasureText(p.Text, TabControl1.Font).Width) + 12
        Dim share As Integer = (TabControl1.ClientSize.Width - 4) \ TabControl1.TabCount
        ' The height is kept at least the font height plus 6 so captions are not clipped
        ' vertically.
        TabControl1.ItemSize = New Size(Math.Max(widest, share), Math.Max(TabControl1.ItemSize.Height, TabControl1.Font.Height + 6))
    End Sub

    Private Sub TabControl1_DrawItem(sender As Object, e As DrawItemEventArgs)
        Dim selected As Boolean = (e.Index = TabControl1.SelectedIndex)
        ' The selected tab gets a CadetBlue background with white text, the others a dark
        ' background with Gainsboro text.
        Using back As New SolidBrush(If(selected, Color.CadetBlue, Color.FromArgb(50, 65, 75)))
            e.Graphics.FillRectangle(back, e.Bounds)
        End Using
        TextRenderer.DrawText(e.Graphics, TabControl1.TabPages(e.Index).Text, TabControl1.Font, e.Bounds, If(selected, Color.White, Color.Gainsboro),
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub

    ''' <summary>
    ''' Fills the strip right of the last tab with the form's dark colour.
    ''' </summary>
    Private Sub TabControl1_Paint(sender As Object, e As PaintEventArgs)
        If TabControl1.TabCount = 0 Then Return
        ' The fill runs from the right edge of the last tab to the control's right edge, down to
        ' just below the tab row, covering the system-painted strip.
        Dim last As Rectangle = TabControl1.GetTabRect(TabControl1.TabCount - 1)
        Using back As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(back, last.Right, 0, TabControl1.Width - last.Right, last.Bottom + 2)
        End Using
    End Sub

    Private Sub TabControl1_Resize(sender As Object, e As EventArgs)
        ' Tab widths depend on the client width, so they are recomputed and the control repainted
        ' on each resize.
        AdjustSetupTabWidths()
        TabControl1.Invalidate()
    End Sub

    ''' <summary>
    ''' ARGB calculator: the picked colour (lblRGBColor) with the chosen transparency, as the signed
    ''' ARGB integer in tbARGBValue and as a sample in lblARGBColor.
    ''' </summary>
    Private Sub CalcARGBColor()
        ' Example: alpha 128 with pure red (255, 0, 0) gives 0x80FF0000, which ToArgb returns as
        ' -2130771968 because the high bit makes the Integer negative.
        Dim c As Color = Color.FromArgb(CInt(numARGBAlpha.Value), lblRGBColor.BackColor)
        tbARGBValue.Text = c.ToArgb().ToString()
        lblARGBColor.BackColor = c
    End Sub

    ''' <summary>
    ''' Import types as shown, with the keys that the INI (QSOImport/Type) and Form1 use.
    ''' </summary>
    Private Sub FillCbLogImportType()
        ' The array holds pairs: an even index is the key and the next index its display text, so
        ' the length must stay even for the Step 2 loop.
        Dim types = {"none", "no import", "adif", "ADIF file", "log4om", "Log4OM", "loghx", "LogHX3", "n1mm", "N1MM", "swisslog", "Swisslog",
                     "rumlogng", "RUMLogNG", "dxlog", "DXLog", "twigger", "Twigger", "qlog", "QLog", "dxlab", "DXLab"}
        Dim items As New List(Of KeyValuePair(Of String, String))
        For i As Integer = 0 To types.Length - 1 Step 2
            items.Add(New KeyValuePair(Of String, String)(types(i), types(i + 1)))
        Next
        cbLogImportType.Items.Clear()
        ' SelectedValue returns the key, such as "adif", while the combo shows the display text,
        ' such as "ADIF file".
        cbLogImportType.DisplayMember = "Value"
        cbLogImportType.ValueMember = "Key"
        cbLogImportType.DataSource = items
    End Sub

    ''' <summary>
    ''' Starts the preview delay (previewTimer) again after a map style change.
    ''' </summary>
    Private Sub RestartPreviewTimer()
        ' Stopping before starting resets the countdown, so repeated calls postpone the preview
        ' until changes pause.
        previewTimer.Stop()
        previewTimer.Start()
    End Sub

End Class
