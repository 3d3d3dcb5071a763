' Draws, enables and dispatches the per-row action buttons of the cluster grid, and opens or
' closes the TCI connection. InitializeDataGridViewCluster styles the grid and appends the button
' columns. DataGridViewClusterMapping binds the data columns to source properties. Painting,
' cursor, tooltip and click handlers all ask IsClusterActionEnabled, which reads the row's numeric
' Status cell, so the start and stop buttons look, hover and act alike. Clicks look up the
' matching TelnetCluster in clusters by the row's Id. Icons are loaded lazily from embedded
' resources into shared fields.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Custom-paints only the start and stop button cells so they show an icon, or a text glyph as
    ''' fallback, dimmed when the action is unavailable. Header cells (index -1) and other columns
    ''' keep default painting.
    ''' </summary>
    Private Sub DataGridViewCluster_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles DataGridViewCluster.CellPainting
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        Dim columnName As String = DataGridViewCluster.Columns(e.ColumnIndex).Name
        If columnName <> "btnStop" AndAlso columnName <> "btnStart" Then Return

        ' Painting can run before InitializeDataGridViewCluster has loaded the icons, so the cache
        ' is filled here on demand.
        EnsureClusterActionImagesLoaded()

        Dim icon As Image = If(columnName = "btnStop", clusterStopButtonImage, clusterStartButtonImage)
        Dim enabled As Boolean = IsClusterActionEnabled(e.RowIndex, columnName)
        ' Paints the cell background without its content, so the stock button face of
        ' DataGridViewButtonColumn is never drawn.
        e.PaintBackground(e.CellBounds, True)

        Dim buttonRect As Rectangle = e.CellBounds
        ' Shrinks the area by 2 pixels on every side. With the 24-pixel column width and 20-pixel
        ' row height this gives a 20x16 button area.
        buttonRect.Inflate(-2, -2)

        Using backgroundBrush As New SolidBrush(e.CellStyle.BackColor)
            e.Graphics.FillRectangle(backgroundBrush, buttonRect)
        End Using

        If icon IsNot Nothing Then
            Dim imageSize As Integer = 14
            ' Centres a fixed 14x14 icon in the button area. For a 20x16 area the offsets are
            ' (20-14)\2 = 3 and (16-14)\2 = 1.
            Dim imageRect As New Rectangle(
                buttonRect.Left + (buttonRect.Width - imageSize) \ 2,
                buttonRect.Top + (buttonRect.Height - imageSize) \ 2,
                imageSize,
                imageSize
            )
            e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            If enabled Then
                e.Graphics.DrawImage(icon, imageRect)
            Else
                DrawDisabledClusterActionIcon(e.Graphics, icon, imageRect, e.CellStyle.BackColor)
            End If
        Else
            ' Text fallback used when the embedded image was not found: "[]" for stop and ">" for
            ' start, drawn in gray when disabled.
            Dim buttonText As String = If(columnName = "btnStop", "[]", ">")
            Dim textColor As Color = If(enabled, Color.White, Color.Gray)
            TextRenderer.DrawText(
                e.Graphics,
                buttonText,
                e.CellStyle.Font,
                buttonRect,
                textColor,
                TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter
            )
        End If

        ' Marks the cell as fully painted so the grid does not draw its default content over the
        ' custom rendering.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Draws a grayed-out version of the icon at the target rectangle.
    ''' </summary>
    Private Sub DrawDisabledClusterActionIcon(graphics As Graphics, icon As Image, imageRect As Rectangle, backColor As Color)
        If graphics Is Nothing OrElse icon Is Nothing OrElse imageRect.Width <= 0 OrElse imageRect.Height <= 0 Then Return

        ' ControlPaint.DrawImageDisabled draws an image at its own pixel size. The icon is first
        ' scaled into a buffer of exactly the target size so the disabled image matches the 14x14
        ' enabled one.
        Using buffer As New Bitmap(imageRect.Width, imageRect.Height)
            Using bufferGraphics As Graphics = Graphics.FromImage(buffer)
                ' A transparent clear keeps the icon's transparent areas, so the cell background
                ' shows through after the disabled rendering.
                bufferGraphics.Clear(Color.Transparent)
                bufferGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                bufferGraphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                bufferGraphics.DrawImage(icon, New Rectangle(0, 0, imageRect.Width, imageRect.Height))
            End Using

            ControlPaint.DrawImageDisabled(graphics, buffer, imageRect.X, imageRect.Y, backColor)
        End Using
    End Sub

    ''' <summary>
    ''' Shows a hand cursor only over start or stop cells whose action is currently allowed. Every
    ''' other cell, and the headers, get the default cursor.
    ''' </summary>
    Private Sub DataGridViewCluster_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewCluster.CellMouseMove
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim columnName As String = DataGridViewCluster.Columns(e.ColumnIndex).Name
            If (columnName = "btnStop" OrElse columnName = "btnStart") AndAlso IsClusterActionEnabled(e.RowIndex, columnName) Then
                DataGridViewCluster.Cursor = Cursors.Hand
            Else
                DataGridViewCluster.Cursor = Cursors.Default
            End If
        Else
            DataGridViewCluster.Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Resets the cursor when the mouse leaves the grid, because CellMouseMove does not fire
    ''' outside the cells.
    ''' </summary>
    Private Sub DataGridViewCluster_MouseLeave(sender As Object, e As EventArgs) Handles DataGridViewCluster.MouseLeave
        DataGridViewCluster.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Sets tooltips only for the start and stop columns. The wording depends on the same enabled
    ''' check used for painting.
    ''' </summary>
    Private Sub DataGridViewCluster_CellToolTipTextNeeded(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs) Handles DataGridViewCluster.CellToolTipTextNeeded
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        Dim columnName As String = DataGridViewCluster.Columns(e.ColumnIndex).Name
        ' Computed for every column, but only used by the two Select cases below. Other columns
        ' get no tooltip text from this handler.
        Dim enabled As Boolean = IsClusterActionEnabled(e.RowIndex, columnName)

        Select Case columnName
            Case "btnStop"
                e.ToolTipText = If(enabled, "stop this telnet-connection", "telnet cluster already stopped")
            Case "btnStart"
                e.ToolTipText = If(enabled, "start this telnet-connection", "telnet cluster already running")
        End Select
    End Sub

    ''' <summary>
    ''' Decides whether a start or stop action is allowed, from the row's Status value only. A row
    ''' index outside the grid gives False.
    ''' </summary>
    Private Function IsClusterActionEnabled(rowIndex As Integer, columnName As String) As Boolean
        If rowIndex < 0 OrElse rowIndex >= DataGridViewCluster.RowCount Then Return False

        Dim row As DataGridViewRow = DataGridViewCluster.Rows(rowIndex)
        Dim statusValue As Integer = GetClusterStatusValue(row)
        Dim statusText As String = GetClusterStatusText(row)

        Select Case columnName
            Case "btnStart"
                ' Start is allowed for any status other than 0 or 1. This includes -1, which is
                ' returned when Status is missing or not numeric. Example: Status "2" enables
                ' start, Status "1" disables it.
                Return statusValue <> 1 AndAlso statusValue <> 0
            Case "btnStop"
                ' Stop is the exact opposite of start, so in every row exactly one of the two
                ' buttons is enabled.
                Return statusValue = 1 OrElse statusValue = 0
            Case Else
                ' Any other column, such as the send buttons, is always reported as enabled.
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns the Status cell as an integer, or -1 when the row is Nothing, the grid has no Status
    ''' column, or the value is empty or not numeric. Example: "1" gives 1, "abc" gives -1.
    ''' </summary>
    Private Function GetClusterStatusValue(row As DataGridViewRow) As Integer
        If row Is Nothing OrElse Not DataGridViewCluster.Columns.Contains("Status") Then Return -1

        ' Stored values are converted through ToString, so both integer and numeric string values
        ' in the cell parse the same way.
        Dim statusValue = row.Cells("Status").Value
        Dim parsedStatus As Integer
        If statusValue IsNot Nothing AndAlso Integer.TryParse(statusValue.ToString(), parsedStatus) Then
            Return parsedStatus
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Returns the trimmed StatusTxt value, or an empty string when the row or value is Nothing.
    ''' </summary>
    Private Function GetClusterStatusText(row As DataGridViewRow) As String
        If row Is Nothing Then Return String.Empty

        Dim statusTextValue = row.Cells("StatusTxt").Value
        If statusTextValue Is Nothing Then Return String.Empty

        Return statusTextValue.ToString().Trim()
    End Function

    ''' <summary>
    ''' Links the grid columns to the property names of the bound data. With AutoGenerateColumns
    ''' False, binding fills only these columns and adds none for other properties.
    ''' </summary>
    Sub DataGridViewClusterMapping()
        DataGridViewCluster.AutoGenerateColumns = False

        DataGridViewCluster.Columns("ID").DataPropertyName = "Id"
        DataGridViewCluster.Columns("Host").DataPropertyName = "Host"
        DataGridViewCluster.Columns("Port").DataPropertyName = "Port"
        DataGridViewCluster.Columns("User").DataPropertyName = "User"
        DataGridViewCluster.Columns("SpotCount").DataPropertyName = "SpotCount"
        DataGridViewCluster.Columns("StatusTxt").DataPropertyName = "StatusTxt"
        DataGridViewCluster.Columns("Status").DataPropertyName = "Status"
    End Sub


    ''' <summary>
    ''' Styles the grid once and appends the five action button columns after the existing data
    ''' columns. The time this takes is logged at debug level.
    ''' </summary>
    Sub InitializeDataGridViewCluster()
        Dim sw As New Stopwatch()
        sw.Start()

        ' Loads the icons up front so the first paint does not have to read the resources.
        EnsureClusterActionImagesLoaded()

        With DataGridViewCluster
            .AutoGenerateColumns = False
            .ReadOnly = True
            .SelectionMode = DataGridViewSelectionMode.CellSelect
            .MultiSelect = False
            .ClearSelection()
            ' The colour is the same as the cell background, so selected cells look unselected.
            .DefaultCellStyle.SelectionBackColor = Color.FromArgb(25, 35, 45)
            ' Selection foreground equals the normal foreground, so together with the matching
            ' back colour selection leaves no visible trace.
            .DefaultCellStyle.SelectionForeColor = .DefaultCellStyle.ForeColor

            .RowHeadersVisible = False
            ' Set a smaller font for the DataGridView
            .DefaultCellStyle.Font = New Font(DataGridViewCluster.Font.FontFamily, 8)

            ' Set the DataGridView's properties
            .AllowUserToAddRows = False
            ' Row height 20 and the 24-pixel button columns give the button area that the icon
            ' centring in CellPainting works with.
            .RowTemplate.Height = 20
            .GridColor = Color.SlateGray

            .DefaultCellStyle.BackColor = Color.FromArgb(25, 35, 45)
            .AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(37, 44, 54)

            ' Berechtigung ändern, dass eine Spalte vergrößert werden kann.
            .AllowUserToResizeColumns = False
            ' Berechtigung ändern, dass eine Zeile vergrößert werden kann.
            .AllowUserToResizeRows = False

            ' Spaltenbreiten festlegen
            .Columns("ID").Width = 35
            .Columns("Host").Width = 100
            .Columns("Port").Width = 38
            .Columns("User").Width = 56
            .Columns("SpotCount").Width = 20
            .Columns("StatusTxt").Width = 98
            .Columns("StatusTxt").ReadOnly = True
            ' Overrides the selection colours on StatusTxt at column level too, so that column
            ' also shows no selection highlight.
            .Columns("StatusTxt").DefaultCellStyle.SelectionBackColor = .DefaultCellStyle.BackColor
            .Columns("StatusTxt").DefaultCellStyle.SelectionForeColor = .DefaultCellStyle.ForeColor

            .BackgroundColor = Color.FromArgb(25, 35, 45)

            ' Set column header colors
            .ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(50, 55, 74)
            .ColumnHeadersDefaultCellStyle.ForeColor = Color.Silver  ' Ändern Sie die Textfarbe der Spaltenüberschriften
            .ColumnHeadersDefaultCellStyle.Font = New Font("Microsoft Sans Serif", 8, FontStyle.Regular)
            .EnableHeadersVisualStyles = False
        End With
        ' Sets an explicit cell style only on rows that exist at this moment. Rows added later
        ' fall back to the default and alternating row styles.
        For Each row As DataGridViewRow In DataGridViewCluster.Rows
            For Each cell As DataGridViewCell In row.Cells
                cell.Style.BackColor = Color.FromArgb(25, 35, 45)
            Next
        Next

        ' Stop and start columns have empty text because CellPainting draws their content. Their
        ' names are the keys that every handler here matches on.
        Dim btnStopColumn As New DataGridViewButtonColumn()
        btnStopColumn.HeaderText = ""
        btnStopColumn.Name = "btnStop"
        btnStopColumn.Text = ""
        btnStopColumn.UseColumnTextForButtonValue = True
        btnStopColumn.Width = 24
        btnStopColumn.FlatStyle = FlatStyle.Flat
        btnStopColumn.DefaultCellStyle.BackColor = Color.FromArgb(25, 35, 45)
        btnStopColumn.DefaultCellStyle.ForeColor = Color.White
        btnStopColumn.DefaultCellStyle.SelectionBackColor = Color.FromArgb(25, 35, 45)
        btnStopColumn.DefaultCellStyle.SelectionForeColor = Color.White
        ' Columns are appended in this order, so stop, start, sh/dx, send and send spot appear to
        ' the right of the data columns.
        DataGridViewCluster.Columns.Add(btnStopColumn)

        Dim btnStartColumn As New DataGridViewButtonColumn()
        btnStartColumn.HeaderText = ""
        btnStartColumn.Name = "btnStart"
        btnStartColumn.Text = ""
        btnStartColumn.UseColumnTextForButtonValue = True
        btnStartColumn.Width = 24
        btnStartColumn.FlatStyle = FlatStyle.Flat
        btnStartColumn.DefaultCellStyle.BackColor = Color.FromArgb(25, 35, 45)
        btnStartColumn.DefaultCellStyle.ForeColor = Color.White
        btnStartColumn.DefaultCellStyle.SelectionBackColor = Color.FromArgb(25, 35, 45)
        btnStartColumn.DefaultCellStyle.SelectionForeColor = Color.White
        DataGridViewCluster.Columns.Add(btnStartColumn)

        ' Add button columns for sh/dx/xx, send, and send spot actions
        Dim btnSendSHDXColumn As New DataGridViewButtonColumn()
        btnSendSHDXColumn.HeaderText = ""
        btnSendSHDXColumn.Name = "btnSHDX"
        btnSendSHDXColumn.Text = "sh/dx/30"
        btnSendSHDXColumn.UseColumnTextForButtonValue = True ' Stellt sicher, dass der Text angezeigt wird
        btnSendSHDXColumn.Width = 50
        DataGridViewCluster.Columns.Add(btnSendSHDXColumn)
        Dim btnSendColumn As New DataGridViewButtonColumn()
        btnSendColumn.HeaderText = ""
        btnSendColumn.Name = "btnSend"
        btnSendColumn.Text = "send ..."
        btnSendColumn.UseColumnTextForButtonValue = True ' Stellt sicher, dass der Text angezeigt wird
        btnSendColumn.Width = 50
        DataGridViewCluster.Columns.Add(btnSendColumn)
        Dim btnSendSpotColumn As New DataGridViewButtonColumn()
        btnSendSpotColumn.HeaderText = ""
        btnSendSpotColumn.Name = "btnSendSpot"
        btnSendSpotColumn.Text = "send spot"
        btnSendSpotColumn.UseColumnTextForButtonValue = True ' Stellt sicher, dass der Text angezeigt wird
        btnSendSpotColumn.Width = 50
        DataGridViewCluster.Columns.Add(btnSendSpotColumn)

        sw.Stop()
        Logger.WriteDebug($"Form1 - InitializeDataGridViewCluster() Took {sw.ElapsedMilliseconds}ms", LogLevel.DebugLevel)
    End Sub

    ''' <summary>
    ''' Loads each icon only while its field is still Nothing. A failed load leaves the field
    ''' Nothing, so the next call tries again and painting falls back to text.
    ''' </summary>
    Private Sub EnsureClusterActionImagesLoaded()
        If clusterStartButtonImage Is Nothing Then
            clusterStartButtonImage = LoadEmbeddedImageBySuffix("play.png")
        End If

        If clusterStopButtonImage Is Nothing Then
            clusterStopButtonImage = LoadEmbeddedImageBySuffix("stop.png")
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of the first embedded resource whose name ends with the suffix, ignoring
    ''' case, or Nothing with a warning log if none matches.
    ''' </summary>
    Private Function LoadEmbeddedImageBySuffix(resourceSuffix As String) As Image
        Dim assembly = System.Reflection.Assembly.GetExecutingAssembly()
        For Each resourceName In assembly.GetManifestResourceNames()
            If resourceName.EndsWith(resourceSuffix, StringComparison.OrdinalIgnoreCase) Then
                Using stream = assembly.GetManifestResourceStream(resourceName)
                    If stream IsNot Nothing Then
                        Using image As Image = Image.FromStream(stream)
                            ' Image.FromStream needs its stream for the image's lifetime. Copying
                            ' into a new Bitmap lets both the stream and the decoded image be
                            ' disposed when the Using blocks end.
                            Return New Bitmap(image)
                        End Using
                    End If
                End Using
            End If
        Next

        Logger.WriteDebug("Form1 - LoadEmbeddedImageBySuffix: resource not found for " & resourceSuffix, LogLevel.Warn)
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the action for the clicked button column on the cluster whose TelnetNumber equals the
    ''' row's Id.
    ''' </summary>
    Private Sub DataGridViewCluster_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewCluster.CellClick
        ' Stelle sicher, dass die Zeile gültig ist
        If e.RowIndex >= 0 AndAlso ((DataGridViewCluster.Columns(e.ColumnIndex).Name <> "btnStop") AndAlso (DataGridViewCluster.Columns(e.ColumnIndex).Name <> "btnStart") OrElse IsClusterActionEnabled(e.RowIndex, DataGridViewCluster.Columns(e.ColumnIndex).Name)) Then
            Dim idValue = DataGridViewCluster.Rows(e.RowIndex).Cells("Id").Value
            If idValue IsNot Nothing Then
                Dim rowIDDB As Integer
                ' A non-numeric Id shows "Unknown cluster ID" and no action runs.
                If Integer.TryParse(idValue.ToString(), rowIDDB) Then ' Versucht, den Wert in einen Integer zu konvertieren

                    Dim clstelnet As TelnetCluster

                    ' Überprüfen, ob der btnStop geklickt wurde
                    If e.ColumnIndex = DataGridViewCluster.Columns("btnStop").Index Then
                        clstelnet = clusters.FirstOrDefault(Function(newX) newX.TelnetNumber = rowIDDB)
                        If clstelnet IsNot Nothing Then
                            clstelnet.StopTelnetManual()
                        Else
                            MessageBox.Show("Cluster instance not found.")
                        End If

                        ' Überprüfen, ob der btnStart geklickt wurde
                    ElseIf e.ColumnIndex = DataGridViewCluster.Columns("btnStart").Index Then
                        clstelnet = clusters.FirstOrDefault(Function(newX) newX.TelnetNumber = rowIDDB)
                        If clstelnet IsNot Nothing Then
                            ' Start is skipped when the instance already reports connected, even
                            ' if the Status cell enabled the button.
                            If Not clstelnet.connected Then
                                clstelnet.Start(True)
                            End If
                        Else
                            MessageBox.Show("Cluster instance not found.")
                        End If

                        ' Überprüfen, ob der btnSendSpot geklickt wurde
                    ElseIf e.ColumnIndex = DataGridViewCluster.Columns("btnSendSpot").Index Then
                        clstelnet = clusters.FirstOrDefault(Function(newX) newX.TelnetNumber = rowIDDB)
                        If clstelnet Is Nothing Then
                            MessageBox.Show("Cluster instance not found.")
                            Exit Sub
                        End If
                        ' The sh/dx, send and send spot actions need a live connection and stop
                        ' with a message otherwise.
                        If Not clstelnet.connected Then
                            MsgBox("Cluster not connected")
                            Exit Sub
                        End If

                        ' The chosen cluster is set on the shared dialog before showing it, so the
                        ' dialog works on the row that was clicked.
                        sendspot.cluster = clstelnet
                        sendspot.Show()

                    ElseIf e.ColumnIndex = DataGridViewCluster.Columns("btnSHDX").Index Then
                        clstelnet = clusters.FirstOrDefault(Function(newX) newX.TelnetNumber = rowIDDB)
                        If clstelnet Is Nothing Then
                            MessageBox.Show("Cluster instance not found.")
                            Exit Sub
                        End If
                        If Not clstelnet.connected Then
                            MsgBox("Cluster not connected")
                            Exit Sub
                        End If

                        ' Führe die Aktion für btnSHDX aus
                        clstelnet.SendData("sh/dx/30", True)
                    ElseIf e.ColumnIndex = DataGridViewCluster.Columns("btnSend").Index Then
                        clstelnet = clusters.FirstOrDefault(Function(newX) newX.TelnetNumber = rowIDDB)
                        If clstelnet Is Nothing Then
                            MessageBox.Show("Cluster instance not found.")
                            Exit Sub
                        End If
                        If Not clstelnet.connected Then
                            MsgBox("Cluster not connected")
                            Exit Sub
                        End If
                        sendtelnet.cluster = clstelnet
                        sendtelnet.Show()
                        sendtelnet.BringToFront()
                        ' TopMost keeps the send dialog above the main form after it is brought to
                        ' the front.
                        sendtelnet.TopMost = True
                    End If
                Else
                    MessageBox.Show("Unknown cluster ID")
                    Exit Sub
                End If
            Else
                MessageBox.Show("ID-Wert ist leer.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the TCI address and port and opens the connection, reporting bad settings through
    ''' writeConnStatus instead of connecting.
    ''' </summary>
    Private Sub connectToTCI()
        Dim ip As String = TCIIP
        Dim port As String = TCIPort
        ' The port is validated before the empty check, so what an empty port reports depends on
        ' helper.isValidPort. An empty IP reaches the "Missing ip/port" message.
        If Not (helper.isValidPort(port)) Then
            writeConnStatus("error", "Invalid port '" & port & "'. Please check settings!", "TCI")
            Exit Sub
        End If
        Logger.WriteDebug("Form1: connectToTCI() read data from ini: ip=" & ip & " port=" & port, LogLevel.DebugLevel)

        If ip = "" Or port = "" Then
            writeConnStatus("error", "Missing ip/port. Please check settings!", "TCI")
            Exit Sub
        End If
        Logger.WriteDebug("Form1: connectToTCI() call TCI.openConnection()", LogLevel.DebugLevel)
        ' The port is passed on as the string read from settings.
        TCI.OpenConnection(ip, port)
    End Sub

    ''' <summary>
    ''' Logs the call and closes the TCI connection.
    ''' </summary>
    Private Sub disconnectTCI()
        Logger.WriteDebug("Form1: disconnectTCI()", LogLevel.DebugLevel)
        TCI.CloseConnection()
    End Sub

End Class
