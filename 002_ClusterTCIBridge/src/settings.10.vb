' Manages part of the settings form. It builds the callsign-color grid in code and fills it from
' Form1.CallsignColors each time the form is shown. Color cells in that grid are edited through
' color dialogs and painted as plain swatches, then validated and written to
' colorconfigcallsign.xml. Hit counts for grid entries can be bumped from any thread by
' marshalling onto the UI thread. The file also loads band/mode ignore rules from ignorespots.xml,
' builds and copies the web-map URL, shows help popups and color pickers, and hides the form on a
' user close unless Form1 is restarting. InitializeDataGridViewCallsignColor must run before the
' load, save, validate and hit-count methods, because they all look up its columns by name.
Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Data.SQLite
Imports System.Threading
Imports System.Xml

Partial Public Class settings
    Inherits Form

    ''' <summary>
    ''' Creates thirteen columns in a fixed order that LoadCallsignColorDataIntoGrid relies on,
    ''' since it adds rows with positional values. Every call appends another full set of columns
    ''' and attaches the two handlers again, so it is meant to run once per grid.
    ''' </summary>
    Public Sub InitializeDataGridViewCallsignColor()

        ' ===== General UI setup =====
        DataGridViewCallsignColor.BackgroundColor = Color.FromArgb(25, 35, 45)

        ' ===== Column: ID =====
        Dim colID As New DataGridViewTextBoxColumn()
        ' The hidden ID column is the key that IncrementHitCountInSettings matches on, and it is
        ' written to the XML as the entry identifier.
        colID.Name = "ID"
        colID.HeaderText = "ID"
        colID.DefaultCellStyle.ForeColor = Color.Black
        colID.Visible = False
        DataGridViewCallsignColor.Columns.Add(colID)

        ' ===== Column: CallsignOrComment =====
        Dim comboCallsignOrComment As New DataGridViewComboBoxColumn()
        comboCallsignOrComment.Name = "CallsignOrComment"
        comboCallsignOrComment.HeaderText = "Type"
        comboCallsignOrComment.Items.AddRange("DX-Call", "Comment", "Country")
        ' NullValue shows "DX-Call" on a row whose cell was never set.
        ' SaveDataGridViewCallsignColorToXml falls back to the same string when the value is
        ' Nothing, so what is displayed and what is saved agree.
        comboCallsignOrComment.DefaultCellStyle.NullValue = "DX-Call"
        comboCallsignOrComment.DefaultCellStyle.ForeColor = Color.Black
        comboCallsignOrComment.DefaultCellStyle.Font = New Font("Arial", 9)
        DataGridViewCallsignColor.Columns.Add(comboCallsignOrComment)

        ' ===== Column: Search =====
        Dim colSearch As New DataGridViewTextBoxColumn()
        colSearch.Name = "Search"
        colSearch.HeaderText = "Search/Pattern"
        colSearch.DefaultCellStyle.ForeColor = Color.Black
        colSearch.DefaultCellStyle.Font = New Font("Arial", 9)
        DataGridViewCallsignColor.Columns.Add(colSearch)

        ' ===== Column: Exact =====
        Dim colExact As New DataGridViewCheckBoxColumn()
        colExact.Name = "Exact"
        colExact.HeaderText = "Exact match"
        DataGridViewCallsignColor.Columns.Add(colExact)

        ' ===== Column: ColorDisplay =====
        Dim colColorDisplay As New DataGridViewButtonColumn()
        colColorDisplay.Name = "ColorDisplay"
        colColorDisplay.HeaderText = "Color"
        colColorDisplay.Text = "Select Color"
        ' With column text forced on every button, the per-row "Select Color" value passed in
        ' Rows.Add is never used for display. DataGridViewCallsignColor_CellPainting also
        ' suppresses the button drawing, so the text does not appear either.
        colColorDisplay.UseColumnTextForButtonValue = True
        DataGridViewCallsignColor.Columns.Add(colColorDisplay)

        ' ===== Column: ColorValue =====
        Dim colColorValue As New DataGridViewTextBoxColumn()
        colColorValue.Name = "ColorValue"
        ' Holds the background color as a signed ARGB integer. The visible ColorDisplay cell only
        ' reflects it through its style BackColor.
        colColorValue.Visible = False
        DataGridViewCallsignColor.Columns.Add(colColorValue)

        ' ===== Column: TextColorDisplay =====
        Dim colTextColorDisplay As New DataGridViewButtonColumn()
        colTextColorDisplay.Name = "TextColorDisplay"
        colTextColorDisplay.HeaderText = "Text Color"
        colTextColorDisplay.Text = "Select Text Color"
        colTextColorDisplay.UseColumnTextForButtonValue = True
        DataGridViewCallsignColor.Columns.Add(colTextColorDisplay)

        ' ===== Column: TextColorValue =====
        Dim colTextColorValue As New DataGridViewTextBoxColumn()
        colTextColorValue.Name = "TextColorValue"
        ' Holds the text color as an ARGB integer, or an empty string when none is set. Validation
        ' rejects the empty string.
        colTextColorValue.Visible = False
        DataGridViewCallsignColor.Columns.Add(colTextColorValue)

        ' ===== Column: UDPOut =====
        Dim colUDPOut As New DataGridViewCheckBoxColumn()
        colUDPOut.Name = "UDPOut"
        colUDPOut.HeaderText = "send to UDP"
        DataGridViewCallsignColor.Columns.Add(colUDPOut)
        ' ===== Column: tts =====
        Dim colTTS As New DataGridViewCheckBoxColumn()
        colTTS.Name = "TTS"
        colTTS.HeaderText = "TTS"
        DataGridViewCallsignColor.Columns.Add(colTTS)

        ' ===== Column: Hide =====
        Dim colHideSpots As New DataGridViewCheckBoxColumn()
        colHideSpots.Name = "Hide"
        colHideSpots.HeaderText = "Hide this Spots"
        DataGridViewCallsignColor.Columns.Add(colHideSpots)
        ' ===== Column: HitCount =====
        Dim colHitCount As New DataGridViewTextBoxColumn()
        colHitCount.Name = "HitCount"
        colHitCount.HeaderText = "Hit count"
        colHitCount.DefaultCellStyle.ForeColor = Color.Black
        colHitCount.DefaultCellStyle.Font = New Font("Arial", 9)
        DataGridViewCallsignColor.Columns.Add(colHitCount)
        ' ===== Column: LastSeen =====
        Dim colLastSeen As New DataGridViewTextBoxColumn()
        colLastSeen.Name = "LastSeen"
        colLastSeen.HeaderText = "Last Seen"
        ' This format only takes effect when the cell holds a DateTime, as
        ' IncrementHitCountInSettings stores. Rows loaded from entry.LastSeen receive a String,
        ' which is shown as it stands.
        colLastSeen.DefaultCellStyle.Format = "dd.MM.yyyy HH:mm:ss"
        colLastSeen.DefaultCellStyle.ForeColor = Color.Black
        colLastSeen.MinimumWidth = 120
        colLastSeen.DefaultCellStyle.Font = New Font("Arial", 9)
        DataGridViewCallsignColor.Columns.Add(colLastSeen)
        ' ===== Event bindings =====
        AddHandler DataGridViewCallsignColor.CellClick, AddressOf DataGridViewCallsignColor_CellClick
        AddHandler DataGridViewCallsignColor.CellPainting, AddressOf DataGridViewCallsignColor_CellPainting

    End Sub

    Private Sub DataGridViewCallsignColor_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewCallsignColor.CellValueChanged

    End Sub

    ''' <summary>
    ''' A checkbox edit normally stays pending until the cell loses focus. Committing on the dirty
    ''' notification makes the new checked state the cell's value at once.
    ''' </summary>
    Private Sub DataGridViewTelnet_CurrentCellDirtyStateChanged(sender As Object, e As EventArgs) Handles DataGridViewTelnet.CurrentCellDirtyStateChanged
        ' Commit the edit immediately when a CheckBox cell is clicked
        If TypeOf DataGridViewTelnet.CurrentCell Is DataGridViewCheckBoxCell Then
            DataGridViewTelnet.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    Private Sub DataGridViewCallsignColor_CellClick(sender As Object, e As DataGridViewCellEventArgs)

        ' Header clicks arrive with RowIndex -1 and are ignored, so only data cells open a dialog.
        If e.RowIndex >= 0 Then
            ' ===== Handle Color Cell Click =====
            If e.ColumnIndex = DataGridViewCallsignColor.Columns("ColorDisplay").Index Then
                Using colorDialogForGrid As New ColorDialog()
                    ' Cancelling the dialog leaves both the swatch and the stored value untouched.
                    If colorDialogForGrid.ShowDialog() = DialogResult.OK Then
                        ' The style BackColor is what CellPainting fills the cell with. The stored
                        ' integer is what gets saved; for example, opaque red gives 0xFFFF0000,
                        ' stored as -65536.
                        DataGridViewCallsignColor.Rows(e.RowIndex).Cells("ColorDisplay").Style.BackColor = colorDialogForGrid.Color
                        DataGridViewCallsignColor.Rows(e.RowIndex).Cells("ColorValue").Value = colorDialogForGrid.Color.ToArgb()
                        DataGridViewCallsignColor.ClearSelection()
                    End If
                End Using
            End If

            ' ===== Handle Text Color Cell Click =====
            If e.ColumnIndex = DataGridViewCallsignColor.Columns("TextColorDisplay").Index Then
                Using colorDialogForGrid As New ColorDialog()
                    If colorDialogForGrid.ShowDialog() = DialogResult.OK Then
                        DataGridViewCallsignColor.Rows(e.RowIndex).Cells("TextColorDisplay").Style.BackColor = colorDialogForGrid.Color
                        DataGridViewCallsignColor.Rows(e.RowIndex).Cells("TextColorValue").Value = colorDialogForGrid.Color.ToArgb()
                        DataGridViewCallsignColor.ClearSelection() ' Umrandung vermeiden
                    End If
                End Using
            End If

        End If

    End Sub

    Private Sub DataGridViewCallsignColor_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Header cells, with RowIndex -1, fall through to the grid's normal painting.
        If e.RowIndex >= 0 Then
            ' Buttons werden selbst gezeichnet wenn Color oder TextColor
            If e.ColumnIndex = DataGridViewCallsignColor.Columns("ColorDisplay").Index OrElse
           e.ColumnIndex = DataGridViewCallsignColor.Columns("TextColorDisplay").Index Then
                ' The background is painted as unselected and then the whole cell is filled with
                ' its style BackColor. The result is a flat color swatch, and selection
                ' highlighting is not shown on these two columns.
                e.PaintBackground(e.ClipBounds, False)

                ' Setze den Hintergrund der Zelle auf die gewählte Farbe
                Using cellBrush As New SolidBrush(e.CellStyle.BackColor)
                    e.Graphics.FillRectangle(cellBrush, e.CellBounds)
                End Using

                ' Marking the event handled stops the grid from drawing its default button and
                ' caption over the fill.
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overwrites colorconfigcallsign.xml in the application folder with one Entry per data row. It
    ''' does not call ValidateDataGridViewCallsignColor itself, and HitCount and LastSeen are not
    ''' written.
    ''' </summary>
    Private Sub SaveDataGridViewCallsignColorToXml()

        DataGridViewCallsignColor.SuspendLayout()

        Dim configPath As String = Path.Combine(Application.StartupPath, "colorconfigcallsign.xml")
        Dim writerSettings As New XmlWriterSettings()
        writerSettings.Indent = True
        writerSettings.IndentChars = "  "
        writerSettings.NewLineOnAttributes = False

        Using writer As XmlWriter = XmlWriter.Create(configPath, writerSettings)
            writer.WriteStartDocument()
            writer.WriteStartElement("CallsignColors")

            For Each row As DataGridViewRow In DataGridViewCallsignColor.Rows
                ' The trailing placeholder row for new input is never saved.
                If row.IsNewRow Then Continue For

                ' A row with no ID gets a fresh GUID on every save. That GUID goes only into the
                ' file and is not written back into the cell.
                Dim id As String = If(row.Cells("ID").Value?.ToString(), Guid.NewGuid().ToString())

                Dim callsignOrComment As String = If(row.Cells("CallsignOrComment").Value?.ToString(), "DX-Call")

                Dim search As String = If(row.Cells("Search").Value?.ToString(), "")

                Dim exact As Boolean = False
                ' An untouched checkbox cell has a Nothing value. TryParse then fails and the flag
                ' stays False; a ticked cell's "True" text parses to True.
                Boolean.TryParse(row.Cells("Exact").Value?.ToString(), exact)

                Dim udpOut As Boolean = False
                Boolean.TryParse(row.Cells("UDPOut").Value?.ToString(), udpOut)

                Dim tts As Boolean = False
                Boolean.TryParse(row.Cells("TTS").Value?.ToString(), tts)

                Dim hideSpots As Boolean = False
                Boolean.TryParse(row.Cells("Hide").Value?.ToString(), hideSpots)

                ' A row with no color chosen is saved as White's ARGB value, which is -1.
                Dim colorValue As Integer = If(row.Cells("ColorValue").Value IsNot Nothing, CInt(row.Cells("ColorValue").Value), Color.White.ToArgb())

                ' An unset text color is saved as an empty element, which
                ' LoadCallsignColorDataIntoGrid treats as "no text color".
                Dim textcolorValue As String = ""
                If row.Cells("TextColorValue").Value IsNot Nothing Then
                    textcolorValue = CInt(row.Cells("TextColorValue").Value).ToString()
                End If

                writer.WriteStartElement("Entry")
                writer.WriteElementString("ID", id)
                writer.WriteElementString("CallsignOrComment", callsignOrComment)
                writer.WriteElementString("Search", search)
                ' Lowercasing turns "True" into "true", matching the XML boolean spelling.
                writer.WriteElementString("Exact", exact.ToString().ToLower())
                writer.WriteElementString("ColorValue", colorValue.ToString())
                writer.WriteElementString("TextColorValue", textcolorValue)
                writer.WriteElementString("UDPOut", udpOut.ToString().ToLower())
                writer.WriteElementString("TTS", tts.ToString().ToLower())
                writer.WriteElementString("Hide", hideSpots.ToString().ToLower())

                writer.WriteEndElement()
            Next

            ' This closes the root CallsignColors element. Disposing the writer at End Using
            ' flushes and closes the file.
            writer.WriteEndElement()
            writer.WriteEndDocument()
        End Using

        DataGridViewCallsignColor.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the in-memory Form1.CallsignColors list, not from the XML file.
    ''' Because settings_VisibleChanged calls it on every show, edits that were never saved are
    ''' discarded when the form is hidden and shown again.
    ''' </summary>
    Public Sub LoadCallsignColorDataIntoGrid()
        Me.DataGridViewCallsignColor.SuspendLayout()

        ' Clearing first prevents rows from piling up across repeated shows.
        Me.DataGridViewCallsignColor.Rows.Clear()

        For Each entry In Form1.CallsignColors
            Dim id As String = entry.ID
            Dim callsignOrComment As String = entry.CallsignOrComment
            Dim search As String = entry.Search
            Dim exact As Boolean = entry.Exact
            Dim colorValue As Integer = entry.ColorValue
            Dim udpOut As Boolean = entry.UDPOut
            Dim tts As Boolean = entry.TTS
            Dim hideSpots As Boolean = entry.Hide
            Dim lastSeen As String = entry.LastSeen
            Dim hitCount As String = entry.HitCount

            ' The thirteen values follow the column order set in
            ' InitializeDataGridViewCallsignColor. The empty string is the TextColorValue
            ' placeholder, replaced below only when the entry holds a valid integer.
            Dim rowIndex As Integer = Me.DataGridViewCallsignColor.Rows.Add(
            id, callsignOrComment, search, exact, "Select Color", colorValue, "Select Text Color", "", udpOut, tts, hideSpots, hitCount, lastSeen)

            'ColorValue an ColorDisplay anzeigen
            Me.DataGridViewCallsignColor.Rows(rowIndex).Cells("ColorDisplay").Style.BackColor = Color.FromArgb(colorValue)
            Me.DataGridViewCallsignColor.Rows(rowIndex).Cells("ColorValue").Value = colorValue

            Dim textcolorValue As Integer
            'TextcolorValue anzeigen
            If Not String.IsNullOrEmpty(entry.TextColorValue) AndAlso Integer.TryParse(entry.TextColorValue, textcolorValue) Then
                Me.DataGridViewCallsignColor.Rows(rowIndex).Cells("TextColorDisplay").Style.BackColor = Color.FromArgb(textcolorValue)
                Me.DataGridViewCallsignColor.Rows(rowIndex).Cells("TextColorValue").Value = textcolorValue
            End If


        Next

        ' Column widths are fitted to the loaded content only after all rows are added.
        Me.DataGridViewCallsignColor.AutoResizeColumns()
        Me.DataGridViewCallsignColor.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Stops at the first offending row and shows one message. The row must have non-blank Search
    ''' text and integer values in both ColorValue and TextColorValue. For the color errors, focus
    ''' moves to the matching swatch so the user can click it.
    ''' </summary>
    Private Function ValidateDataGridViewCallsignColor() As Boolean
        For Each row As DataGridViewRow In DataGridViewCallsignColor.Rows
            If row.IsNewRow Then Continue For

            Dim searchValue = row.Cells("Search").Value?.ToString()

            If String.IsNullOrWhiteSpace(searchValue) Then
                MessageBox.Show("Search is mandatory!", "Spotcolors by search string", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return False
            End If

            Dim colorValue As Integer
            ' The Nothing test comes first so that ToString is never called on an empty cell. An
            ' empty string, as written by the loader, fails TryParse.
            If row.Cells("ColorValue").Value Is Nothing OrElse Not Integer.TryParse(row.Cells("ColorValue").Value.ToString(), colorValue) Then
                MessageBox.Show("Color is mandatory!", "Spotcolors by search string", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                DataGridViewCallsignColor.CurrentCell = row.Cells("ColorDisplay")
                Return False
            End If

            Dim textColorValue As Integer
            If row.Cells("TextColorValue").Value Is Nothing OrElse Not Integer.TryParse(row.Cells("TextColorValue").Value.ToString(), textColorValue) Then
                MessageBox.Show("Text color is mandatory!", "Spotcolors by search string", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                DataGridViewCallsignColor.CurrentCell = row.Cells("TextColorDisplay")
                Return False
            End If

        Next
        Return True
    End Function


    ''' <summary>
    ''' Reads ignorespots.xml through a DataSet and copies the band and mode fields of the first
    ''' table into DataGridViewIgnoreSpots. A missing or empty file leaves the grid's existing rows
    ''' in place.
    ''' </summary>
    Public Sub LoadIgnoreSpotsBandModeFromXml()
        Try
            Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() start", LogLevel.DebugLevel)
            Dim spotsIgnoreFilePath As String = IO.Path.Combine(Application.StartupPath(), "ignorespots.xml")
            Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() reading file: " & spotsIgnoreFilePath, LogLevel.DebugLevel)

            If System.IO.File.Exists(spotsIgnoreFilePath) Then
                Dim dataSet = New DataSet
                Dim xmlReader As XmlTextReader = Nothing
                Try
                    xmlReader = New XmlTextReader(spotsIgnoreFilePath)
                    ' With no resolver set, external entities and DTD references in the file are
                    ' not fetched.
                    xmlReader.XmlResolver = Nothing
                    dataSet.ReadXml(xmlReader)
                    If dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                        ' The grid is cleared only once the file is known to contain rows, so a
                        ' readable but empty file does not wipe the current entries.
                        DataGridViewIgnoreSpots.Rows.Clear()

                        For Each row As DataRow In dataSet.Tables(0).Rows
                            ' If the table lacks a band or mode column, this lookup throws and the
                            ' generic Catch below logs it. Any rows added before that point stay
                            ' in the grid.
                            Dim band As String = row("band").ToString()
                            Dim mode As String = row("mode").ToString()

                            DataGridViewIgnoreSpots.Rows.Add(band, mode)
                        Next

                        Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() Loaded entries for spot ignore", LogLevel.DebugLevel)
                    Else
                        Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() The XML-file is empty or does not contain a valid table", LogLevel.DebugLevel)
                    End If

                Catch ex As Xml.XmlException
                    Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() Error on loading XML-File. File will be renamed to ignorespots_broken.xml. Error: " & ex.Message, LogLevel.Warn)
                    ' The reader is closed before the file is passed to
                    ' helper.RenameBrokenXMLFile, so the file is not held open at that moment. The
                    ' Finally block closes it again.
                    If xmlReader IsNot Nothing Then
                        xmlReader.Close()
                    End If
                    helper.RenameBrokenXMLFile(spotsIgnoreFilePath)
                Catch ex As Exception
                    Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() Unexpected error: " & ex.Message, LogLevel.Warn)
                Finally
                    If xmlReader IsNot Nothing Then
                        xmlReader.Close()
                    End If
                End Try
            Else
                Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() ignorespots.xml not found.", LogLevel.Warn)
            End If
            Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() end", LogLevel.DebugLevel)
        Catch ex As Exception
            Logger.WriteDebug("Settings: LoadIgnoreSpotsBandModeFromXml() Unexpected error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' The UDP address and port fields are editable only while UDP output is enabled.
    ''' </summary>
    Private Sub cbEnableUDP_CheckedChanged(sender As Object, e As EventArgs) Handles cbEnableUDP.CheckedChanged
        If cbEnableUDP.Checked Then
            tbUDPIP.Enabled = True
            numUDPPort.Enabled = True
        Else
            tbUDPIP.Enabled = False
            numUDPPort.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Callable from any thread. Only the first row whose ID equals filterEntryID is updated, and
    ''' an unknown ID changes nothing.
    ''' </summary>
    Public Sub IncrementHitCountInSettings(ByVal filterEntryID As String)
        Dim rowCount As Integer = DataGridViewCallsignColor.Rows.Count

        If Me.InvokeRequired Then
            ' If called from another thread, invoke the update method on the UI thread
            Me.Invoke(New Action(Of String)(AddressOf IncrementHitCountInSettings), filterEntryID)
            Exit Sub
        End If

        For Each row As DataGridViewRow In DataGridViewCallsignColor.Rows
            If row.Cells("ID").Value?.ToString() = filterEntryID Then
                ' A HitCount loaded as text is converted by CInt; for example, "4" becomes 4 and
                ' is stored back as 5. An empty cell counts from 0.
                Dim currentHit As Integer = If(row.Cells("HitCount").Value IsNot Nothing, CInt(row.Cells("HitCount").Value), 0)
                row.Cells("HitCount").Value = currentHit + 1
                ' Storing a DateTime, not text, lets the dd.MM.yyyy HH:mm:ss column format apply.
                row.Cells("LastSeen").Value = DateTime.Now
                Exit For
            End If
        Next

    End Sub

    Private Sub settings_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Logger.WriteDebug("Settings - FormClosing: Reason = " & e.CloseReason.ToString(), LogLevel.Info)

        ' During a restart the close proceeds normally, so the form is really closed instead of
        ' hidden.
        If Form1.IsRestarting Then
            Logger.WriteDebug("Settings - FormClosing: Restart in progress – allowing close", LogLevel.Info)
            Exit Sub
        End If

        ' A user close is cancelled and the form only hidden, which keeps the instance and its
        ' grid state alive. Any other close reason starts the application shutdown once, guarded
        ' by shutdownAlreadyCalled.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
            Logger.WriteDebug("Settings - FormClosing: Hidden instead of closed (UserClosing)", LogLevel.Info)
        Else
            If Not Form1.shutdownAlreadyCalled Then
                Logger.WriteDebug("Settings - FormClosing: External close → initiating shutdown.", LogLevel.Info)
                Form1.ApplicationShutdown("Settings_FormClosing")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hides without saving or validating anything.
    ''' </summary>
    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Wenn der Benutzer auf den Schließen-Button klickt
        Me.Hide() ' Verstecke das Formular
    End Sub

    ''' <summary>
    ''' On every show, saved values and the callsign grid are reloaded and the current connection
    ''' settings are recorded in the old* fields. On hide, the grid scroll is reset, the window
    ''' position is saved and Form1's TopMost setting is restored.
    ''' </summary>
    Private Sub settings_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            restoreSavedValues()
            LoadCallsignColorDataIntoGrid()

            oldTCIIP = tbTCIIP.Text
            oldTCIPort = numTCIPort.Value.ToString()


            ' If no radio button is checked, oldRadioType keeps whatever value it held before.
            If rbRadioTCI.Checked Then
                oldRadioType = "TCI"
            ElseIf rbRadioHamlib.Checked Then
                oldRadioType = "Hamlib"
            ElseIf rbRadioNone.Checked Then
                oldRadioType = "None"
            End If

            ' The null-conditional call gives Nothing when no Hamlib radio is selected, instead of
            ' throwing.
            oldHamlibRadio = cbHamlibRadio.SelectedValue?.ToString()
            oldHamlibPort = GetHamlibEndpointText()
            oldHamlibBaud = cbHamlibBaud.Text

            oldTelnetOutputIP = tbTelnetOutputIP.Text
            oldTelnetOutputPort = nupTelnetOutputPort.Value
            oldTelnetOutputEnabled = cbEnableTelnetOutput.Checked

            ShowHideImportGroups()
            InitMapPicker()
        Else
            ' Column 0 is the hidden ID column, so index 1 is the first visible one. This scrolls
            ' the grid back to its left edge for the next show.
            DataGridViewCallsignColor.FirstDisplayedScrollingColumnIndex = 1
            Form1.SavePosition(Me, Application.ProductName)
            Form1.TopMost = Form1.ontopState
        End If
    End Sub

    ''' <summary>
    ''' Shows the help text as a single item of a ContextMenuStrip placed directly under the label.
    ''' </summary>
    Private Sub Label17_Click(sender As Object, e As EventArgs) Handles Label17.Click
        Dim helpText As String = "To open the webimage in a browser use: http://youripaddress:yourport" & vbCrLf
        helpText &= "i.e http://127.0.0.1:8123" & vbCrLf
        helpText &= "Additional parameters: ?map=<mapname> ?spots=0|1  ?greyline=0|1  ?hires=0|1  ?blobs=0|1  ?aurora=0|1" & vbCrLf
        helpText &= "?lat=   ?lon=   ?zoom=  ?iss=0|1" & vbCrLf
        helpText &= "i.e. http://127.0.0.1:8123/?map=map_topo&&spots=1&&greyline=1&&hires=1&&blobs=1&lat=48&lon=16&zoom=2&iss=1" & vbCrLf
        helpText &= "(this will override the parameters from Settings)"

        Dim helpMenu As New ContextMenuStrip
        helpMenu.Items.Add(helpText)
        helpMenu.Show(Label17, New System.Drawing.Point(0, Label17.Height))
    End Sub

    ''' <summary>
    ''' Builds the web-map URL from the current controls, writes it to tbWeburl and copies it to the
    ''' clipboard. It stops with a message box if the host or port check fails.
    ''' </summary>
    Private Sub Button1_Click_2(sender As Object, e As EventArgs) Handles Button1.Click

        Dim currentLatitude As Double = nupWebLat.Value
        Dim currentLongitude As Double = nupWebLon.Value
        Dim currentZoom As Double = nupWebZoom.Value

        Dim ipaddress As String = tbWebIP.Text
        If Not helper.IsValidIpAddressOrHostname(ipaddress) Then
            MsgBox("Hostname not valid, pls check settings!")
            Exit Sub
        End If
        Dim port As String = numWebPort.Value.ToString()
        If Not helper.isValidPort(port) Then
            MsgBox("Port not valid, pls check settings!")
            Exit Sub
        End If

        Dim greyline As String = If(cbWebGreyline.Checked, "1", "0")
        ' Twilight lines require greyline, and the legend requires both. For example, with
        ' greyline off and twilight ticked, both twilightlines and greylinelegend are "0".
        Dim twilightlines As String = If(cbWebGreyline.Checked AndAlso cbWebTwilightLines.Checked, "1", "0")
        Dim greylinelegend As String = If(cbWebGreyline.Checked AndAlso cbWebTwilightLines.Checked AndAlso cbWebGreylineLegend.Checked, "1", "0")
        Dim spots As String = If(cbWebSpots.Checked, "1", "0")
        Dim hires As String = If(cbWebHires.Checked, "1", "0")
        Dim blobs As String = If(cbWebBlobs.Checked, "1", "0")
        Dim iss As String = If(cbWebISS.Checked, "1", "0")
        Dim beam As String = If(cbWebBeam.Checked, "1", "0")
        Dim aurora As String = If(cbRenderAurora.Checked, "1", "0")
        Dim map As String = comboWebMap.SelectedValue?.ToString()
        Dim contrast As String = numContrast.Value.ToString()
        Dim brightness As String = numBrightness.Value.ToString()

        Dim grayline_color As String = tbGreylineColor.Text.Trim()
        Dim beam_color As String = tbBeamColor.Text.Trim()
        Dim beam_color_center As String = tbBeamColorCenter.Text.Trim()

        Dim sb As New Text.StringBuilder()
        ' The latitude, longitude and zoom numbers are formatted with the current culture. Under a
        ' culture that uses a decimal comma, 48.5 is written as 48,5.
        sb.Append(String.Format("http://{0}:{1}/?hires={2}&greyline={3}&twilightlines={4}&greylinelegend={5}&spots={6}&blobs={7}&lat={8}&lon={9}&zoom={10}&map={11}&beam={12}&aurora={13}&contrast={14}&brightness={15}",
                            ipaddress, port, hires, greyline, twilightlines, greylinelegend, spots, blobs, currentLatitude, currentLongitude, currentZoom, map, beam, aurora, contrast, brightness))

        ' The iss flag is added only when ISS is enabled globally in Form1 and also ticked for the
        ' web view.
        If Form1.ISSEnabled And iss = "1" Then
            sb.Append("&iss=1")
        End If

        ' fügt greyline_color nur an, wenn ein gültiger Wert vorhanden ist
        If Not String.IsNullOrEmpty(grayline_color) Then
            sb.Append(String.Format("&greylinecolor={0}", grayline_color))
        End If

        If Not String.IsNullOrEmpty(beam_color) Then
            sb.Append(String.Format("&beamcolor={0}", beam_color))
        End If

        If Not String.IsNullOrEmpty(beam_color_center) Then
            sb.Append(String.Format("&beamcolorcenter={0}", beam_color_center))
        End If

        ' The propagation overlay is appended with fixed band, mode, minutes and width values.
        If cbRenderProp.Checked Then
            sb.Append("&prop=1&propband=auto&propmode=auto&propminutes=30&propwidth=60")
        End If

        tbWeburl.Text = sb.ToString()

        Try
            ' The clipboard can be held by another process. A failure here is only logged, and the
            ' URL stays visible in tbWeburl.
            Clipboard.SetText(tbWeburl.Text)
        Catch ex As Exception
            Logger.WriteDebug("Settings - CopyToClipboard: Ex=" & ex.Message, LogLevel.Warn)
        End Try

    End Sub

    ''' <summary>
    ''' Latitude, longitude and zoom are editable only with hires on. cbWebISS needs both hires and
    ''' cbEnableISS, the same rule enforced in cbEnableISS_CheckedChanged, so the two handlers must
    ''' be changed together.
    ''' </summary>
    Private Sub cbWebHires_CheckedChanged(sender As Object, e As EventArgs) Handles cbWebHires.CheckedChanged
        If cbWebHires.Checked Then
            nupWebLat.Enabled = True
            nupWebLon.Enabled = True
            nupWebZoom.Enabled = True
            If cbEnableISS.Checked Then
                cbWebISS.Enabled = True
                cbWebISS.BackColor = Color.Black
            Else
                cbWebISS.Enabled = False
                cbWebISS.BackColor = Color.Gray
            End If
        Else
            nupWebLat.Enabled = False
            nupWebLon.Enabled = False
            nupWebZoom.Enabled = False
            cbWebISS.Enabled = False
            cbWebISS.BackColor = Color.Gray
        End If
    End Sub

    Private Sub cbEnableISS_CheckedChanged(sender As Object, e As EventArgs) Handles cbEnableISS.CheckedChanged
        If cbEnableISS.Checked And cbWebHires.Checked Then
            cbWebISS.Enabled = True
            cbWebISS.BackColor = Color.Black
        Else
            cbWebISS.Enabled = False
            cbWebISS.BackColor = Color.Gray
        End If
    End Sub

    Private Sub Label9_Click(sender As Object, e As EventArgs) Handles Label9.Click
        Dim helpText As String = "Send spots for currently on-air SWL stations to Thetis via TCI." & vbCrLf
        helpText &= "Automatic sending runs every 30 minutes; the first run is one minute after initialization." & vbCrLf
        helpText &= "The SWL menu and station-list window remain available when this option is off." & vbCrLf
        helpText &= "The station list is loaded when needed. Missing data can be downloaded from eibispace.de." & vbCrLf
        helpText &= "Online content is checked for updates; your local file is kept unless you accept an update."
        Dim helpMenu As New ContextMenuStrip
        ' Disposal is queued with BeginInvoke so that it runs after the Closed event has finished,
        ' not while the menu is still raising it.
        AddHandler helpMenu.Closed, Sub(s, ev) Me.BeginInvoke(New MethodInvoker(AddressOf helpMenu.Dispose))
        helpMenu.Items.Add(helpText)
        helpMenu.Show(Label9, New System.Drawing.Point(0, Label9.Height))
    End Sub

    Private Sub lblBGColorSWL_Click(sender As Object, e As EventArgs) Handles lblBGColorSWL.Click
        Dim swlColor As Color = lblBGColorSWL.BackColor
        Dim colorDialog As New ColorDialog() With {.Color = swlColor}

        ' On Cancel, swlColor keeps the label's current color. The text is still rewritten, but an
        ' unchanged value does not raise TextChanged.
        If colorDialog.ShowDialog() = DialogResult.OK Then swlColor = colorDialog.Color
        tbSWLSpotcolor.Text = swlColor.ToArgb()

    End Sub

    Private Sub tbSWLSpotcolor_TextChanged(sender As Object, e As EventArgs) Handles tbSWLSpotcolor.TextChanged
        ' Expects the text to be an integer ARGB value, as lblBGColorSWL_Click writes it. Setting
        ' both colors to the same value makes the label a solid swatch.
        Dim selectedColor As Color = Color.FromArgb(CInt(tbSWLSpotcolor.Text))
        lblBGColorSWL.BackColor = selectedColor
        lblBGColorSWL.ForeColor = selectedColor
    End Sub


    Private Sub Label24_Click(sender As Object, e As EventArgs) Handles Label24.Click
        Dim helpText As String = "This will enable receiving azimuth-data via UDP (ie. PSTRotator). Default port is 12001" + vbCrLf

        Dim helpMenu As New ContextMenuStrip
        helpMenu.Items.Add(helpText)
        helpMenu.Show(Label24, New System.Drawing.Point(0, Label24.Height))
    End Sub

    Private Sub Label27_Click(sender As Object, e As EventArgs) Handles Label27.Click
        Dim helpText As String = "This will enable pass through for receiving data via UDP from PSTRotator." + vbCrLf

        Dim helpMenu As New ContextMenuStrip
        helpMenu.Items.Add(helpText)
        helpMenu.Show(Label27, New System.Drawing.Point(0, Label27.Height))
    End Sub

    Private Sub Label31_Click(sender As Object, e As EventArgs) Handles Label31.Click
        Dim helpText As String = "Select the desired telnet-server to which a create spot command (i.e. from a logger) will be forwarded to" + vbCrLf
        Dim helpMenu As New ContextMenuStrip
        helpMenu.Items.Add(helpText)
        helpMenu.Show(Label31, New System.Drawing.Point(0, Label31.Height))
    End Sub

    Private Sub lblColorWorked_Click(sender As Object, e As EventArgs) Handles lblColorWorked.Click
        Dim workedColor As Color = lblColorWorked.BackColor
        Dim colorDialog As New ColorDialog() With {.Color = workedColor}
        If colorDialog.ShowDialog() = DialogResult.OK Then workedColor = colorDialog.Color
        ' After Cancel, colorDialog.Color is still the preset from With, so the label keeps its
        ' color.
        lblColorWorked.BackColor = colorDialog.Color
    End Sub

    Private Sub lblColorNewOne_Click(sender As Object, e As EventArgs) Handles lblColorNewOne.Click
        Dim newOneColor As Color = lblColorNewOne.BackColor
        Dim colorDialog As New ColorDialog() With {.Color = newOneColor}
        If colorDialog.ShowDialog() = DialogResult.OK Then newOneColor = colorDialog.Color
        ' As with lblColorWorked, a cancelled dialog leaves the preset color in colorDialog.Color,
        ' so the label keeps its current color.
        lblColorNewOne.BackColor = colorDialog.Color
    End Sub

End Class
