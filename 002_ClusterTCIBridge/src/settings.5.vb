Imports System.Data.SQLite

Partial Public Class settings
    Inherits System.Windows.Forms.Form

#Region "Modes and Bands"
    ''' <summary>
    ''' Index is -1 when there is no item to draw, such as an empty list, so nothing is drawn then.
    ''' </summary>
    Private Sub ComboBox_DrawItem(sender As Object, e As DrawItemEventArgs)
        Dim comboBox As ComboBox = DirectCast(sender, ComboBox)

        ' Check if an item is selected (index >= 0)
        If e.Index >= 0 Then
            ' Draw background
            e.DrawBackground()

            ' Get the text of the item
            Dim text As String = comboBox.Items(e.Index).ToString()

            ' Define colors for normal and hover states
            Dim normalColor As Color = Color.White
            Dim hoverColor As Color = Color.FromArgb(25, 35, 45) ' Your custom hover color

            ' Draw selected or hover background
            Using brush As New SolidBrush(hoverColor)
                Using textBrush As New SolidBrush(normalColor) ' Set text color to normal color
                    e.Graphics.FillRectangle(brush, e.Bounds)
                    e.Graphics.DrawString(text, comboBox.Font, textBrush, e.Bounds)
                End Using
            End Using

            ' Draw focus rectangle if needed (optional)
            e.DrawFocusRectangle()
        End If
    End Sub
    ''' <summary>
    ''' Lays the modes out in two columns of Ceiling(n / 2) each. For example, 7 modes give 4 in the
    ''' first column at x = 10 and 3 in the second at x = 130. With no modes the panel stays empty.
    ''' </summary>
    Private Sub CreateCheckBoxesMode()
        Dim modes As String() = FreqMan.GetAllModes.ToArray()
        Dim y As Integer = 10
        Dim x As Integer = 10
        Dim columnWidth As Integer = 120
        Dim itemsInCurrentColumn As Integer = 0

        For Each modeName As String In modes
            Dim checkBox As New CheckBox()
            checkBox.Text = modeName
            checkBox.Location = New Point(x, y)
            checkBox.AutoSize = True
            CheckBoxPanelModes.Controls.Add(checkBox)
            y += 30 ' Increase the spacing between checkboxes
            itemsInCurrentColumn += 1

            ' Check if the number of items in the current column has reached the calculated value
            If itemsInCurrentColumn >= Math.Ceiling(modes.Length / 2.0) Then
                x += columnWidth ' Move to the next column
                y = 10 ' Reset y position for the new column
                itemsInCurrentColumn = 0
            End If
        Next

        ' Set AutoScroll after adding controls
        CheckBoxPanelModes.AutoScroll = True
    End Sub

    Private Sub CreateCheckBoxesBands()
        Dim bands As String() = helper.GetBands.ToArray()
        Dim y As Integer = 10
        Dim x As Integer = 10
        Dim columnWidth As Integer = 80
        ' Three columns of Ceiling(n / 3). For example, 10 bands give 4, 4 and 2, at x = 10, 90
        ' and 170.
        Dim itemsPerColumn As Integer = CInt(Math.Ceiling(bands.Length / 3.0))
        Dim itemsInCurrentColumn As Integer = 0

        For Each band As String In bands
            Dim checkBox As New CheckBox()
            checkBox.Text = band
            checkBox.Location = New Point(x, y)
            checkBox.AutoSize = True
            CheckBoxPanelBands.Controls.Add(checkBox)
            y += 30 ' Increase the spacing between checkboxes
            itemsInCurrentColumn += 1

            ' Check if the number of items in the current column has reached the calculated value
            If itemsInCurrentColumn >= itemsPerColumn Then
                x += columnWidth ' Move to the next column
                y = 10 ' Reset y position for the new column
                itemsInCurrentColumn = 0
            End If
        Next

        ' Set AutoScroll after adding controls
        CheckBoxPanelBands.AutoScroll = True
    End Sub

#End Region
#Region "Ignore spot DataGridView"
    ''' <summary>
    ''' This compares values by position only, so the same rows in a different order count as
    ''' different. Column names are not compared.
    ''' </summary>
    Private Function CompareDataTables(dt1 As DataTable, dt2 As DataTable) As Boolean
        ' Compare each row in both tables
        If dt1.Rows.Count <> dt2.Rows.Count OrElse dt1.Columns.Count <> dt2.Columns.Count Then
            Return False
        End If

        For i As Integer = 0 To dt1.Rows.Count - 1
            For j As Integer = 0 To dt1.Columns.Count - 1
                ' Object.Equals also compares types, so a boxed Integer 5 and a Long 5 do not
                ' match. Two DBNull cells do match.
                If Not dt1.Rows(i)(j).Equals(dt2.Rows(i)(j)) Then
                    Return False
                End If
            Next
        Next
        Return True
    End Function
    Private Function ValidateDataGridViewIgnoreSpots() As Boolean
        For Each row As DataGridViewRow In DataGridViewIgnoreSpots.Rows
            ' The blank new-row placeholder is skipped so it never fails the check. Only the first
            ' bad row is reported.
            If Not row.IsNewRow Then
                ' Check if a band was selected
                If String.IsNullOrEmpty(row.Cells("Band").Value?.ToString()) Then
                    MessageBox.Show("Please select a band for each row", "Band required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
                ' Check if a mode was selected
                If String.IsNullOrEmpty(row.Cells("Mode").Value?.ToString()) Then
                    MessageBox.Show("Please select a mode for each row", "Mode required", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
            End If
        Next
        ' Return true if all validation checks passed
        Return True
    End Function
#End Region
#Region "DataGridViewFreqColor - Frequency color table"
    Private Sub InitializeDataGridViewFreqColor()
        ' Dark grayish blue background
        DataGridViewFreqColor.BackgroundColor = Color.FromArgb(25, 35, 45)

        ' Set black text color for all cells
        DataGridViewFreqColor.DefaultCellStyle.ForeColor = Color.Black

        ' Clear any existing columns in the DataGridView
        DataGridViewFreqColor.Columns.Clear()
        ' Sized after the columns exist: Mono's grid sizes a new-row column before its cell exists.
        DataGridViewFreqColor.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        ' Each column is later looked up by its Name string, so renaming one here means updating
        ' every handler that uses it.
        DataGridViewFreqColor.AllowUserToAddRows = True

        ' Add columns for user input
        DataGridViewFreqColor.Columns.Add("FreqFrom", "Frequency from (Hz)")
        DataGridViewFreqColor.Columns.Add("FreqTo", "Frequency to (Hz)")

        ' Set custom alignment for the "Frequency from (Hz)" column
        DataGridViewFreqColor.Columns("FreqFrom").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        DataGridViewFreqColor.Columns("FreqFrom").DefaultCellStyle.Font = New Font("Consolas", 11, FontStyle.Bold)
        DataGridViewFreqColor.Columns("FreqFrom").SortMode = DataGridViewColumnSortMode.Automatic  ' Ensure proper sorting

        ' Set custom alignment for the "Frequency to (Hz)" column
        DataGridViewFreqColor.Columns("FreqTo").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        DataGridViewFreqColor.Columns("FreqTo").DefaultCellStyle.Font = New Font("Consolas", 11, FontStyle.Bold)

        ' Add hidden column to store the color value
        Dim colorColumn As New DataGridViewTextBoxColumn()
        ' The display cell only carries the colour as its BackColor. This hidden cell holds the
        ' same colour as a ToArgb integer.
        colorColumn.Name = "ColorValue"
        colorColumn.HeaderText = "ColorValue (ARGB)"
        colorColumn.Visible = False ' Make it hidden
        DataGridViewFreqColor.Columns.Add(colorColumn)

        ' Add column to display the color
        Dim colorDisplayColumn As New DataGridViewTextBoxColumn()
        colorDisplayColumn.Name = "ColorDisplay"
        colorDisplayColumn.HeaderText = "Color" ' Shortened header text for space efficiency
        colorDisplayColumn.ReadOnly = True
        DataGridViewFreqColor.Columns.Add(colorDisplayColumn)

        ' Add hidden column to store the text color value
        Dim textColorColumn As New DataGridViewTextBoxColumn()
        textColorColumn.Name = "TextColorValue"
        textColorColumn.HeaderText = "TextColorValue (ARGB)"
        textColorColumn.Visible = False ' Make it hidden
        DataGridViewFreqColor.Columns.Add(textColorColumn)

        ' Add column to display the text color
        Dim textColorDisplayColumn As New DataGridViewTextBoxColumn()
        textColorDisplayColumn.Name = "TextColorDisplay"
        textColorDisplayColumn.HeaderText = "Text Color" ' Shortened header text for space efficiency
        textColorDisplayColumn.ReadOnly = True
        DataGridViewFreqColor.Columns.Add(textColorDisplayColumn)
        DataGridViewFreqColor.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

    End Sub
    Private Sub DataGridViewFreqColor_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewFreqColor.CellClick
        ' A row index of -1 is the header row, so clicks there are ignored.
        If e.RowIndex >= 0 Then
            ' Handle ColorDisplay column
            If e.ColumnIndex = DataGridViewFreqColor.Columns("ColorDisplay").Index Then
                ' Open color dialog to select a color
                Using colorDialog As New ColorDialog()
                    If colorDialog.ShowDialog() = DialogResult.OK Then
                        ' Update the ColorDisplay cell with the selected color
                        DataGridViewFreqColor.Rows(e.RowIndex).Cells("ColorDisplay").Style.BackColor = colorDialog.Color

                        ' Store the color value in the hidden ColorValue column
                        DataGridViewFreqColor.Rows(e.RowIndex).Cells("ColorValue").Value = colorDialog.Color.ToArgb()

                        ' Clearing the selection lets the new swatch show instead of the selection
                        ' highlight.
                        DataGridViewFreqColor.ClearSelection()
                    End If
                End Using
                ' Handle TextColorDisplay column
            ElseIf e.ColumnIndex = DataGridViewFreqColor.Columns("TextColorDisplay").Index Then
                ' Open color dialog to select a text color
                Using colorDialog As New ColorDialog()
                    If colorDialog.ShowDialog() = DialogResult.OK Then
                        ' Update the TextColorDisplay cell with the selected color
                        DataGridViewFreqColor.Rows(e.RowIndex).Cells("TextColorDisplay").Style.BackColor = colorDialog.Color

                        ' Store the color value in the hidden TextColorValue column
                        DataGridViewFreqColor.Rows(e.RowIndex).Cells("TextColorValue").Value = colorDialog.Color.ToArgb()

                        DataGridViewFreqColor.ClearSelection()
                    End If
                End Using
            End If
        End If
    End Sub
    Private Sub DataGridViewFreqColor_CellMouseEnter(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewFreqColor.CellMouseEnter
        If e.RowIndex >= 0 Then
            If e.ColumnIndex = DataGridViewFreqColor.Columns("ColorDisplay").Index OrElse e.ColumnIndex = DataGridViewFreqColor.Columns("TextColorDisplay").Index Then
                DataGridViewFreqColor.Cursor = Cursors.Hand
            End If
        End If
    End Sub
    Private Sub DataGridView1_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewFreqColor.CellMouseLeave
        DataGridViewFreqColor.Cursor = Cursors.Default
    End Sub
    Private Sub DataGridView1_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs) Handles DataGridViewFreqColor.EditingControlShowing
        If DataGridViewFreqColor.CurrentCell.ColumnIndex = DataGridViewFreqColor.Columns("FreqFrom").Index OrElse
       DataGridViewFreqColor.CurrentCell.ColumnIndex = DataGridViewFreqColor.Columns("FreqTo").Index Then
            Dim txtBox As TextBox = CType(e.Control, TextBox)
            ' The grid reuses its editing TextBox, so the handler is removed before it is added.
            ' Without this, each edit would attach it once more.
            RemoveHandler txtBox.KeyPress, AddressOf TextBox_KeyPress
            AddHandler txtBox.KeyPress, AddressOf TextBox_KeyPress
        End If
    End Sub

    Private Sub TextBox_KeyPress(sender As Object, e As KeyPressEventArgs)
        ' Control characters such as Backspace are let through. Only typed keys pass this filter,
        ' so CellValidating still checks the whole value.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    Private Sub DataGridView1_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) Handles DataGridViewFreqColor.CellValidating
        ' Skipped while isLoading is set, so values filled in by code are not checked. Untouched
        ' cells are not checked either.
        If Not isLoading Then
            ' Check if the current cell has been modified
            If DataGridViewFreqColor.IsCurrentCellDirty Then
                ' Validate numeric entry in "Frequency from (Hz)" and "Frequency to (Hz)" columns
                If DataGridViewFreqColor.Columns(e.ColumnIndex).Name = "FreqFrom" OrElse DataGridViewFreqColor.Columns(e.ColumnIndex).Name = "FreqTo" Then
                    ' An empty value is accepted. Anything else must parse as Integer, which caps
                    ' a frequency at 2,147,483,647 Hz.
                    Dim userInput As String = e.FormattedValue.ToString().Replace(" ", "").Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, "") ' Remove spaces and group separators
                    Dim parsed As Integer
                    If userInput <> "" AndAlso Not Integer.TryParse(userInput, parsed) Then
                        e.Cancel = True
                        MessageBox.Show("Please enter a frequency in Hz", "Invalid frequency", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If

                ' Check if color is selected before moving to the next cell
                If DataGridViewFreqColor.Columns(e.ColumnIndex).Name = "ColorDisplay" Then
                    If DataGridViewFreqColor.Rows(e.RowIndex).Cells("ColorDisplay").Style.BackColor = Color.Empty Then
                        MessageBox.Show("Please select a color before proceeding.", "No Color Selected", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        e.Cancel = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub DataGridView1_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridViewFreqColor.CellFormatting
        ' Apply thousand separators to numeric values in the "Frequency from (Hz)" and "Frequency to (Hz)" columns
        If DataGridViewFreqColor.Columns(e.ColumnIndex).Name = "FreqFrom" OrElse DataGridViewFreqColor.Columns(e.ColumnIndex).Name = "FreqTo" Then
            Dim value As Integer
            If e.Value IsNot Nothing AndAlso Integer.TryParse(e.Value.ToString(), value) Then
                ' Only the display changes. For example, a stored 14074000 shows as "14,074,000"
                ' with the current culture's group separator.
                e.Value = value.ToString("N0")
                e.FormattingApplied = True
            End If
        End If
    End Sub

    Private Sub DataGridView1_CellParsing(sender As Object, e As DataGridViewCellParsingEventArgs) Handles DataGridViewFreqColor.CellParsing
        ' Remove thousand separators before storing the value in the underlying data source
        If DataGridViewFreqColor.Columns(e.ColumnIndex).Name = "FreqFrom" OrElse DataGridViewFreqColor.Columns(e.ColumnIndex).Name = "FreqTo" Then
            Dim value As Integer
            ' Spaces are stripped and the cell then stores an Integer rather than the typed text.
            If e.Value IsNot Nothing AndAlso Integer.TryParse(e.Value.ToString().Replace(" ", "").Replace(System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, ""), value) Then
                e.Value = value
                e.ParsingApplied = True
            End If
        End If
    End Sub

    Private Sub DataGridViewFreqColor_SelectionChanged(sender As Object, e As EventArgs) Handles DataGridViewFreqColor.SelectionChanged
        For Each cell As DataGridViewCell In DataGridViewFreqColor.SelectedCells
            If cell.OwningColumn.Name = "ColorDisplay" OrElse cell.OwningColumn.Name = "TextColorDisplay" Then
                ' Use the original colors for the selection style
                cell.Style.SelectionBackColor = cell.Style.BackColor
                cell.Style.SelectionForeColor = cell.Style.ForeColor
            Else
                ' Use default selection style for other cells
                cell.Style.SelectionBackColor = Color.LightGray
                cell.Style.SelectionForeColor = Color.Black
            End If
        Next
    End Sub
#End Region
End Class
