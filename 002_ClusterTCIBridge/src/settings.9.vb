' Loads and saves the settings form's options. Disabled-continent checkboxes come from the INI
' "TCI" section. The band colour grid comes from colorconfig.xml. The ignore-spots grid is written
' to ignorespots.xml. Telnet cluster entries are read from the numbered INI sections "Telnet",
' "Telnet1", "Telnet2"… into dtTelnet, which is bound to DataGridViewTelnet; CellFormatting masks
' passwords and colours the connection state. Saving validates every row first, then deletes all
' Telnet sections and rewrites them in row order, so a failed check leaves the INI untouched.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Partial Public Class settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The key holds a comma-separated list, and each box is ticked only when its code is a whole
    ''' element of that list. For example, "EU,AS" ticks EU and AS and clears the other four.
    ''' Matching is exact and case-sensitive, so "EU, AS" leaves AS unticked because that element is
    ''' " AS".
    ''' </summary>
    Public Sub LoadDisabledSpotterContinents()
        Dim disabledSpotCont = INI_ReadValueFromFile("TCI", "DisabledSpotterContinents", "", Form1.inifile)

        ' An empty or missing key clears all six boxes, so a reload never keeps ticks left from
        ' before.
        If Not String.IsNullOrEmpty(disabledSpotCont) Then
            Dim disabledContinents As String() = disabledSpotCont.Split(","c)

            cbDisSpotterEU.Checked = disabledContinents.Contains("EU")
            cbDisSpotterNA.Checked = disabledContinents.Contains("NA")
            cbDisSpotterSA.Checked = disabledContinents.Contains("SA")
            cbDisSpotterAS.Checked = disabledContinents.Contains("AS")
            cbDisSpotterOC.Checked = disabledContinents.Contains("OC")
            cbDisSpotterAF.Checked = disabledContinents.Contains("AF")
        Else
            cbDisSpotterEU.Checked = False
            cbDisSpotterNA.Checked = False
            cbDisSpotterSA.Checked = False
            cbDisSpotterAS.Checked = False
            cbDisSpotterOC.Checked = False
            cbDisSpotterAF.Checked = False
        End If

    End Sub

    ''' <summary>
    ''' Uses the same list format and matching as the spotter continents, but reads its own key and
    ''' drives the DX boxes.
    ''' </summary>
    Public Sub LoadDisabledDXContinents()
        Dim disabledDXCont = INI_ReadValueFromFile("TCI", "DisabledDXContinents", "", Form1.inifile)

        If Not String.IsNullOrEmpty(disabledDXCont) Then
            Dim disabledContinents As String() = disabledDXCont.Split(","c)

            cbDisDXEU.Checked = disabledContinents.Contains("EU")
            cbDisDXNA.Checked = disabledContinents.Contains("NA")
            cbDisDXSA.Checked = disabledContinents.Contains("SA")
            cbDisDXAS.Checked = disabledContinents.Contains("AS")
            cbDisDXOC.Checked = disabledContinents.Contains("OC")
            cbDisDXAF.Checked = disabledContinents.Contains("AF")
        Else
            cbDisDXEU.Checked = False
            cbDisDXNA.Checked = False
            cbDisDXSA.Checked = False
            cbDisDXAS.Checked = False
            cbDisDXOC.Checked = False
            cbDisDXAF.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' If the file is absent, the grid keeps whatever rows it already has. Otherwise the inferred
    ''' first table replaces the grid's rows. A row lacking FreqFrom, FreqTo or ColorValue, or
    ''' holding a non-integer there, throws out of the method.
    ''' </summary>
    Private Sub LoadDataGridViewBandModeColorFromXml()
        Dim xmlFilePath As String = IO.Path.Combine(Application.StartupPath, "colorconfig.xml")

        If File.Exists(xmlFilePath) Then
            Dim reader As New XmlTextReader(xmlFilePath)
            Dim ds As New DataSet()
            Try
                ds.ReadXml(reader)
            Finally
                reader.Close()
            End Try

            ' The grid is cleared only after a successful read, so an unreadable file leaves the
            ' existing rows in place.
            DataGridViewFreqColor.Rows.Clear()

            If ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    Dim freqFrom As Integer = Convert.ToInt32(row("FreqFrom"))
                    Dim freqTo As Integer = Convert.ToInt32(row("FreqTo"))
                    Dim colorValue As Integer = Convert.ToInt32(row("ColorValue"))
                    ' The text colour is optional. A file without the column, or a cell that is
                    ' empty or not an integer, gives no text colour and leaves its cells blank.
                    Dim textColorValue As Integer? = Nothing

                    If ds.Tables(0).Columns.Contains("TextColorValue") AndAlso
                       row("TextColorValue") IsNot DBNull.Value Then
                        Dim parsedInt As Integer
                        If Integer.TryParse(row("TextColorValue").ToString(), parsedInt) Then
                            textColorValue = parsedInt
                        End If
                    End If

                    ' Values go in by column position, so the grid's column order must match. The
                    ' colour values are then set again by name as Integers.
                    Dim rowIndex As Integer = DataGridViewFreqColor.Rows.Add(
                    freqFrom,
                    freqTo,
                    colorValue.ToString(),
                    "",
                    If(textColorValue.HasValue, textColorValue.Value.ToString(), ""),
                    ""
                )

                    ' FromArgb takes the signed ARGB value, so -12156236 paints SteelBlue.
                    ' ValidateAllCells checks these display BackColors, so a row without a text
                    ' colour fails validation until one is picked.
                    DataGridViewFreqColor.Rows(rowIndex).Cells("ColorDisplay").Style.BackColor = Color.FromArgb(colorValue)
                    DataGridViewFreqColor.Rows(rowIndex).Cells("ColorValue").Value = colorValue
                    If textColorValue.HasValue Then
                        DataGridViewFreqColor.Rows(rowIndex).Cells("TextColorDisplay").Style.BackColor = Color.FromArgb(textColorValue.Value)
                        DataGridViewFreqColor.Rows(rowIndex).Cells("TextColorValue").Value = textColorValue.Value
                    End If
                Next


                ' FreqFrom holds Integers, so the sort is numeric: 7000000 comes before 14000000.
                DataGridViewFreqColor.Sort(DataGridViewFreqColor.Columns("FreqFrom"), System.ComponentModel.ListSortDirection.Ascending)
            End If
        End If
    End Sub

    ''' <summary>
    ''' On close, the window position is stored and the main form's TopMost is put back from
    ''' Form1.ontopState.
    ''' </summary>
    Private Sub settings_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Form1.SavePosition(Me, Application.ProductName)
        Form1.TopMost = Form1.ontopState
    End Sub

    ''' <summary>
    ''' The dialog always opens on SteelBlue, not on the colour currently shown.
    ''' </summary>
    Private Sub lblBGColor_Click(sender As Object, e As EventArgs) Handles lblDefautlSpotColor.Click
        Dim selectedColor As System.Drawing.Color = Color.SteelBlue
        Dim colorDialog1 As New ColorDialog()

        colorDialog1.Color = selectedColor

        If colorDialog1.ShowDialog() = DialogResult.OK Then
            selectedColor = colorDialog1.Color
            ' Cancelling the dialog keeps the current colour. ToArgb gives a signed integer, e.g.
            ' SteelBlue 0xFF4682B4 becomes -12156236.
            tbDefaultSpotColor.Text = selectedColor.ToArgb()
        End If
    End Sub

    Private Sub tbBGColor_TextChanged(sender As Object, e As EventArgs) Handles tbDefaultSpotColor.TextChanged

        ' The text must be the signed ARGB integer written by the colour click; other text, such
        ' as empty, is no colour and the swatch stays.
        Dim argb As Integer
        If Not Integer.TryParse(tbDefaultSpotColor.Text, argb) Then Return
        Dim selectedColor As Color = Color.FromArgb(argb)

        ' Back and fore colours are set the same, so the label's text vanishes and it shows only a
        ' colour swatch.
        lblDefautlSpotColor.BackColor = selectedColor
        lblDefautlSpotColor.ForeColor = selectedColor
    End Sub

    ''' <summary>
    ''' Walks the rows in order and skips the new-row placeholder. It stops at the first bad cell,
    ''' shows a message, moves the current cell there and returns False. It returns True only when
    ''' every frequency and colour cell passes.
    ''' </summary>
    Private Function ValidateAllCells() As Boolean
        For Each row As DataGridViewRow In DataGridViewFreqColor.Rows
            If Not row.IsNewRow Then
                For Each cell As DataGridViewCell In row.Cells

                    If DataGridViewFreqColor.Columns(cell.ColumnIndex).Name = "FreqFrom" OrElse DataGridViewFreqColor.Columns(cell.ColumnIndex).Name = "FreqTo" Then
                        ' An empty cell and a missing value are treated alike as no frequency.
                        If cell.Value Is Nothing OrElse cell.Value.ToString() = "" Then
                            MessageBox.Show("Please enter a value for the frequency in Hz.", "Frequency Required", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            DataGridViewFreqColor.CurrentCell = cell
                            Return False
                        Else
                            Dim intValue As Integer
                            ' The value must parse as Int32, so 3000000000 is rejected while a
                            ' negative number passes.
                            If Not Integer.TryParse(cell.Value.ToString(), intValue) Then
                                MessageBox.Show("Please enter a valid integer value for the frequency in Hz.", "Invalid Frequency", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                DataGridViewFreqColor.CurrentCell = cell
                                Return False
                            End If
                        End If
                    End If

                    If DataGridViewFreqColor.Columns(cell.ColumnIndex).Name = "ColorDisplay" Then
                        Dim cellStyle = cell.Style
                        ' Only a style whose colour was never set equals Color.Empty; any picked
                        ' colour, even black, passes.
                        If cellStyle.BackColor = Color.Empty Then
                            Dim msg As String = "Please select a color before proceeding."
                            Dim caption As String = "No Color Selected"
                            Dim buttons As MessageBoxButtons = MessageBoxButtons.OK

                            MessageBox.Show(msg, caption, buttons, MessageBoxIcon.Error)
                            DataGridViewFreqColor.CurrentCell = cell
                            Return False
                        End If
                    End If
                    If DataGridViewFreqColor.Columns(cell.ColumnIndex).Name = "TextColorDisplay" Then
                        Dim cellStyle = cell.Style
                        If cellStyle.BackColor = Color.Empty Then
                            Dim msg As String = "Please select a text color before proceeding."
                            Dim caption As String = "No text color Selected"
                            Dim buttons As MessageBoxButtons = MessageBoxButtons.OK

                            MessageBox.Show(msg, caption, buttons, MessageBoxIcon.Error)
                            DataGridViewFreqColor.CurrentCell = cell
                            Return False
                        End If

                    End If
                Next

            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' TCI and Hamlib each show their own group and keep the colour grid usable. None hides both
    ''' groups and disables the grid. If no button is checked, nothing changes.
    ''' </summary>
    Private Sub ShowHideRadioSettings()
        If rbRadioTCI.Checked Then
            gbTCISettings.Visible = True
            gbHamlib.Visible = False
            DataGridViewFreqColor.Enabled = True
        ElseIf rbRadioHamlib.Checked Then
            gbTCISettings.Visible = False
            gbHamlib.Visible = True
            DataGridViewFreqColor.Enabled = True
        ElseIf rbRadioNone.Checked Then
            gbTCISettings.Visible = False
            gbHamlib.Visible = False
            DataGridViewFreqColor.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Builds an IgnoredSpots table with one untyped (string) column per grid column name. It
    ''' copies the cell values of every real row, then overwrites ignorespots.xml beside the
    ''' executable.
    ''' </summary>
    Private Sub SaveDataGridViewIgnoreSpotsToXML()
        Dim dataTable As New DataTable("IgnoredSpots")

        For Each column As DataGridViewColumn In DataGridViewIgnoreSpots.Columns
            dataTable.Columns.Add(column.Name)
        Next

        For Each row As DataGridViewRow In DataGridViewIgnoreSpots.Rows
            If Not row.IsNewRow Then
                Dim dataRow As DataRow = dataTable.NewRow()

                For Each column As DataGridViewColumn In DataGridViewIgnoreSpots.Columns
                    ' Cells are matched by column name, so the table and the grid line up even if
                    ' the grid's columns are reordered.
                    dataRow(column.Name) = row.Cells(column.Name).Value
                Next

                dataTable.Rows.Add(dataRow)
            End If
        Next

        Dim dataSet As New DataSet()
        dataSet.Tables.Add(dataTable)
        Dim xmlFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ignorespots.xml")
        dataSet.WriteXml(xmlFilePath)
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ValidateDataGridViewIgnoreSpots()
    End Sub

    ''' <summary>
    ''' The unnumbered "Telnet" section becomes TelnetNumber 0, and then Telnet1, Telnet2… follow. A
    ''' section counts as present only when its Auto key is non-empty. Save always writes Auto as
    ''' "1" or "0", so every saved section is found.
    ''' </summary>
    Private Sub LoadTelnetSettingsDynamically()
        Dim inifile As String = Form1.inifile
        dsTelnet = New DataSet()

        dtTelnet = New DataTable("TelnetSettings")

        dtTelnet.Columns.Add("TelnetNumber", GetType(Integer))
        dtTelnet.Columns.Add("Host", GetType(String))
        dtTelnet.Columns.Add("Port", GetType(String))
        dtTelnet.Columns.Add("User", GetType(String))
        dtTelnet.Columns.Add("Password", GetType(String))
        dtTelnet.Columns.Add("SendSHDX", GetType(Boolean))
        dtTelnet.Columns.Add("AutoStart", GetType(Boolean))
        dtTelnet.Columns.Add("LastConnectionState", GetType(String))
        dtTelnet.Columns.Add("LastConnectionStateTime", GetType(String))
        dsTelnet.Tables.Add(dtTelnet)

        Dim sectionName = "Telnet"
        Dim autoConnect = INI_ReadValueFromFile(sectionName, "Auto", "", inifile)
        ' The base section is loaded only when its Auto key exists. The numbered sections are
        ' scanned either way.
        If autoConnect <> String.Empty Then
            Dim telnetPort As String
            Dim telnetUsername As String
            Dim telnetHostname As String
            Dim telnetPassword As String
            Dim telnetShowDx As String
            Dim sendShDx As Boolean
            Dim LastConnectionState As String
            Dim LastConnectionStateTime As String

            telnetPort = INI_ReadValueFromFile(sectionName, "Port", "", inifile)
            telnetUsername = INI_ReadValueFromFile(sectionName, "User", "", inifile)
            telnetHostname = INI_ReadValueFromFile(sectionName, "Host", "", inifile)
            telnetPassword = INI_ReadValueFromFile(sectionName, "Password", "", inifile)
            ' Passwords are kept encrypted in the INI and decrypted here for editing; the grid
            ' shows them masked.
            telnetPassword = Encryptor.Decrypt(telnetPassword, "YOUR_ENCRYPTION_KEY")
            telnetShowDx = INI_ReadValueFromFile(sectionName, "SendSHDX", "", inifile)
            ' SendSHDX is off for empty or "0"; any other text, such as "1", turns it on.
            sendShDx = If(telnetShowDx = "" Or telnetShowDx = "0" Or String.IsNullOrEmpty(sendShDx), False, True)

            LastConnectionState = INI_ReadValueFromFile(sectionName, "LastConnectionState", "", inifile)
            LastConnectionStateTime = INI_ReadValueFromFile(sectionName, "LastConnectionStateTime", "", inifile)

            ' Auto "1" gives auto-start, while "0" or any other text gives none. Empty cannot
            ' reach here because of the check above.
            Dim autoStart As Boolean = If(autoConnect = "" Or autoConnect = "1", True, False)
            ' Row order follows section order, and save writes rows back in table order, so the
            ' first row always returns to "Telnet".
            dtTelnet.Rows.Add(0, telnetHostname, telnetPort, telnetUsername, telnetPassword, sendShDx, autoStart, LastConnectionState, LastConnectionStateTime)
        End If

        Dim count As Integer = 1
        sectionName = $"Telnet{count}"
        ' The scan ends at the first missing number. If Telnet2 is absent, Telnet3 and later
        ' sections are never loaded.
        While INI_ReadValueFromFile(sectionName, "Auto", "", inifile) <> String.Empty

            Dim hostname = INI_ReadValueFromFile(sectionName, "Host", "", inifile)
            Dim port = INI_ReadValueFromFile(sectionName, "Port", "", inifile)
            Dim user = INI_ReadValueFromFile(sectionName, "User", "", inifile)
            Dim showDx = INI_ReadValueFromFile(sectionName, "SendSHDX", "", inifile)
            Dim sendShowDx As Boolean = If(showDx = "" Or showDx = "0" Or String.IsNullOrEmpty(sendShowDx), False, True)

            Dim password = INI_ReadValueFromFile(sectionName, "Password", "", inifile)
            password = Encryptor.Decrypt(password, "YOUR_ENCRYPTION_KEY")
            Dim lastState = INI_ReadValueFromFile(sectionName, "LastConnectionState", "", inifile)
            Dim lastStateTime = INI_ReadValueFromFile(sectionName, "LastConnectionStateTime", "", inifile)
            autoConnect = INI_ReadValueFromFile(sectionName, "Auto", "", inifile)
            Dim autoStart As Boolean = If(autoConnect = "" Or autoConnect = "1", True, False)

            dtTelnet.Rows.Add(count, hostname, port, user, password, sendShowDx, autoStart, lastState, lastStateTime)
            count += 1
            sectionName = $"Telnet{count}"
        End While

        ' Sized after the columns are bound and added: Mono's grid sizes a new-row column before its cell exists.
        DataGridViewTelnet.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Mono binds again when the handle is created (first show of the tab), re-adding columns under AllCells: create it now.
        If Not DataGridViewTelnet.IsHandleCreated Then DataGridViewTelnet.Handle.ToString()
        ' On a reload Mono keeps the Delete column ahead of the rebound columns and its rows short of cells: start from no columns.
        ' A new row left half-made (cancel) keeps Mono's grid in its add-row state, which drops the rebound rows: end that state.
        GetType(DataGridView).GetField("new_row_editing", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.SetValue(DataGridViewTelnet, False)
        DataGridViewTelnet.DataSource = Nothing
        DataGridViewTelnet.Columns.Clear()
        ' Mono paints no cell text that is taller than its row (Consolas falls back to a taller font here).
        DataGridViewTelnet.RowTemplate.Height = Math.Max(DataGridViewTelnet.RowTemplate.Height, DataGridViewTelnet.RowsDefaultCellStyle.Font.Height + 6)
        ' Columns are generated from the table's columns, so they carry its names, such as
        ' "Password" and "LastConnectionState".
        DataGridViewTelnet.DataSource = dsTelnet.Tables("TelnetSettings")
        ' TelnetNumber only records the load position. It is hidden, and save does not read it.
        DataGridViewTelnet.Columns("TelnetNumber").Visible = False

        ' The state columns are shown for information and cannot be edited here, but save writes
        ' them back unchanged.
        DataGridViewTelnet.Columns("LastConnectionState").ReadOnly = True
        DataGridViewTelnet.Columns("LastConnectionStateTime").ReadOnly = True
        DataGridViewTelnet.Columns("LastConnectionState").HeaderText = "Last state"
        DataGridViewTelnet.Columns("LastConnectionStateTime").HeaderText = "Last state time"


        ' The columns were just cleared, so the button column is added once per load and sits
        ' after the data columns.
        If Not DataGridViewTelnet.Columns.Contains("DeleteButton") Then
            Dim btnColumn As New DataGridViewButtonColumn()
            btnColumn.Name = "DeleteButton"
            btnColumn.HeaderText = "Action"
            btnColumn.Text = "Delete"
            btnColumn.UseColumnTextForButtonValue = True
            btnColumn.Width = 70
            DataGridViewTelnet.Columns.Add(btnColumn)
        End If
        DataGridViewTelnet.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

        ' The forward-to list shows the host of each row with auto-start on, in table order, and
        ' the first one is selected. Duplicate hosts appear twice. With none, the list stays empty
        ' and has no selection.
        cbTelnetSpotForwardTo.Items.Clear()
        For Each row As DataRow In dtTelnet.Rows
            If CBool(row("AutoStart")) = True Then
                cbTelnetSpotForwardTo.Items.Add(row("Host").ToString())
            End If
        Next
        If cbTelnetSpotForwardTo.Items.Count > 0 Then
            cbTelnetSpotForwardTo.SelectedIndex = 0
        End If


        ' DataTable.Copy makes an independent snapshot of the rows as loaded, so later edits in
        ' the grid don't change it.
        oldTelnetData = CType(DataGridViewTelnet.DataSource, DataTable).Copy()
    End Sub

    ''' <summary>
    ''' A row index of -1 is a header click. The new-row placeholder has no bound DataRowView, so
    ''' only real rows are deleted.
    ''' </summary>
    Private Sub DataGridViewTelnet_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewTelnet.CellContentClick
        If e.RowIndex >= 0 AndAlso DataGridViewTelnet.Columns(e.ColumnIndex).Name = "DeleteButton" Then

            Dim currentRow As DataGridViewRow = DataGridViewTelnet.Rows(e.RowIndex)
            If Not currentRow.IsNewRow AndAlso currentRow.DataBoundItem IsNot Nothing Then

                Dim drv As DataRowView = CType(currentRow.DataBoundItem, DataRowView)
                drv.Row.Delete()

                ' AcceptChanges removes the deleted row from the table straight away. Otherwise it
                ' would stay in dt.Rows as Deleted, and reading its fields during save would
                ' throw. It also commits every other pending change in dsTelnet.
                dsTelnet.AcceptChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the flag changes. Invalidating the column repaints it, so CellFormatting runs again and
    ''' masks or reveals the passwords.
    ''' </summary>
    Private Sub btnTogglePasswordVisibility_Click(sender As Object, e As EventArgs) Handles btnTogglePasswordVisibility.Click
        passwordVisible = Not passwordVisible
        DataGridViewTelnet.InvalidateColumn(DataGridViewTelnet.Columns("Password").Index)
        btnTogglePasswordVisibility.Text = If(passwordVisible, "Hide Passwords", "Show Passwords")
    End Sub

    ''' <summary>
    ''' Changes only how cells look; the bound values stay as they are. A password is shown as one
    ''' asterisk per character, so "abc123" appears as "******". Both state columns take their
    ''' colour from the row's LastConnectionState, trimmed and lower-cased: "success" is LimeGreen,
    ''' other text is OrangeRed, and empty keeps the default colour.
    ''' </summary>
    Private Sub DataGridViewTelnet_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridViewTelnet.CellFormatting
        ' Any exception is swallowed, so a failed formatting step leaves that cell with its
        ' default display.
        Try
            If DataGridViewTelnet.Columns.Contains("Password") AndAlso
           e.ColumnIndex = DataGridViewTelnet.Columns("Password").Index AndAlso
           Not passwordVisible AndAlso
           e.Value IsNot Nothing AndAlso
           e.Value.ToString() <> "" Then

                e.Value = New String("*"c, e.Value.ToString().Length)
            End If


            If DataGridViewTelnet.Columns.Contains("LastConnectionState") Then
                If e.ColumnIndex = DataGridViewTelnet.Columns("LastConnectionState").Index OrElse
               e.ColumnIndex = DataGridViewTelnet.Columns("LastConnectionStateTime").Index Then

                    Dim stateValue As String = ""
                    Dim cellValue = DataGridViewTelnet.Rows(e.RowIndex).Cells("LastConnectionState").Value
                    If cellValue IsNot Nothing Then
                        stateValue = cellValue.ToString().Trim().ToLowerInvariant()
                    End If

                    If stateValue = "success" Then
                        e.CellStyle.ForeColor = Color.LimeGreen
                    ElseIf stateValue <> "" Then
                        e.CellStyle.ForeColor = Color.OrangeRed
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns False, without touching the INI, when the table is empty or any auto-start row fails
    ''' its checks. The first pass keeps going after a failure, so several messages can appear in
    ''' one save. The second pass rewrites sections one after another, which closes up gaps left by
    ''' deleted rows.
    ''' </summary>
    Private Function SaveTelnetSettingsDynamically()
        Dim inifile = Form1.inifile

        Dim counter As Integer = 0
        Dim check As Boolean = True

        Dim dt As DataTable = CType(DataGridViewTelnet.DataSource, DataTable)

        If dt.Rows.Count = 0 Then
            MsgBox("Please add at least one telnet-cluster!")
            Return False
        End If

        For Each row As DataRow In dt.Rows

            Dim host As String = Convert.ToString(row("Host"))
            Dim port As String = Convert.ToString(row("Port"))
            Dim user As String = Convert.ToString(row("User"))
            Dim password As String = Convert.ToString(row("Password"))
            ' A new row whose checkbox was never set holds DBNull here, and that counts as
            ' auto-start off.
            Dim autoStart As Boolean = Not IsDBNull(row("AutoStart")) AndAlso CBool(row("AutoStart"))

            password = Encryptor.Encrypt(password, "YOUR_ENCRYPTION_KEY")

            If autoStart = True Then
                ' And binds tighter than OrElse, so a blank user is accepted when TelnetUser is
                ' set; the second pass fills it in.
                If String.IsNullOrWhiteSpace(host) OrElse String.IsNullOrWhiteSpace(port) OrElse String.IsNullOrWhiteSpace(user) And TelnetUser = "" Then
                    MessageBox.Show("Host, Port, User are mandatory for Telnet-connection", "Error - " & host, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    check = False
                End If

                ' Only auto-start rows are checked; rows with auto-start off are saved whatever
                ' they hold.
                If isValidPort(port) = False Then
                    MessageBox.Show("Port '" & port & "' is not valid", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    check = False
                End If
            End If
        Next

        If check = False Then
            Return False
        End If

        ' Removal runs only after every row has passed, so the old sections survive a failed
        ' validation.
        RemoveExistingTelnetSections()
        For Each row As DataRow In dt.Rows

            Dim host As String = Convert.ToString(row("Host"))
            Dim port As String = Convert.ToString(row("Port"))

            Dim user As String = ""
            user = Convert.ToString(row("User"))
            ' An empty user is written as TelnetUser, and stays empty if that is empty too.
            If user = "" Then user = TelnetUser

            Dim password As String = Convert.ToString(row("Password"))
            password = Encryptor.Encrypt(password, "YOUR_ENCRYPTION_KEY")
            Dim lastState As String = Convert.ToString(row("LastConnectionState"))
            Dim lastStateTime As String = Convert.ToString(row("LastConnectionStateTime"))
            Dim sendSHDX As Boolean

            Dim autoStart As Boolean
            ' Convert.ToBoolean throws on DBNull, so an unset checkbox is stored as "0".
            Try
                sendSHDX = Convert.ToBoolean(row("SendSHDX"))
            Catch ex As Exception
                sendSHDX = False
            End Try

            Try
                autoStart = Convert.ToBoolean(row("AutoStart"))
            Catch ex As Exception
                autoStart = False
            End Try

            Dim sectionName As String
            ' The naming matches the loader: counter 0 writes "Telnet", and 1 writes "Telnet1".
            If counter = 0 Then
                sectionName = "Telnet"
            Else
                sectionName = $"Telnet{counter}"
            End If

            INI_WriteValueToFile(sectionName, "Host", host, inifile)
            INI_WriteValueToFile(sectionName, "Port", port, inifile)
            INI_WriteValueToFile(sectionName, "User", user, inifile)
            INI_WriteValueToFile(sectionName, "Password", password, inifile)
            ' Auto is always written as non-empty, which is what the loader uses to detect a
            ' section.
            INI_WriteValueToFile(sectionName, "Auto", If(autoStart, "1", "0"), inifile)
            INI_WriteValueToFile(sectionName, "SendSHDX", If(sendSHDX, "1", "0"), inifile)
            INI_WriteValueToFile(sectionName, "LastConnectionState", lastState, inifile)
            INI_WriteValueToFile(sectionName, "LastConnectionStateTime", lastStateTime, inifile)

            counter += 1
        Next
        Return True

    End Function

    ''' <summary>
    ''' Deletes "Telnet", then Telnet1, Telnet2… and stops at the first section that has no keys. A
    ''' numbered section after a gap survives. If "Telnet" itself is missing, nothing is deleted at
    ''' all.
    ''' </summary>
    Private Sub RemoveExistingTelnetSections()
        Dim inifile = Form1.inifile
        Dim counter As Integer = 0

        While True
            Dim sectionName As String
            If counter = 0 Then
                sectionName = "Telnet"
            Else
                sectionName = $"Telnet{counter}"
            End If


            ' With a null key name, the call copies the section's key names into the buffer and
            ' returns their length. Zero means the section is absent or empty. The buffer's
            ' contents are discarded; only the count matters.
            If GetPrivateProfileString(sectionName, vbNullString, vbNullString,
                           Space(1024), 1024, inifile) = 0 Then
                Exit While
            End If

            INI_DeleteSection(sectionName, inifile)
            counter += 1
        End While
    End Sub
End Class
