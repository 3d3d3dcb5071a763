' Loads two XML settings files that sit beside the executable: a list of frequency ranges with
' background and text colors, and a list of band/mode pairs. GetColorForFreq and
' GetTextColorForFreq look up colors in the loaded ranges, and the spot grid's CellFormatting
' paints the dx cell from a color stored in each row. The code keeps auto-scroll state for the
' cluster text box (userScrollingRTB) and for the spot grid (SpotGridAutoScroll); mouse clicks,
' scrolling, resizing and a 3-second timer switch this state. Cluster status changes can arrive
' from any thread, are stored as snapshots under pendingClusterStatusLock, and are flushed in
' batches by a UI timer.
Imports System.Data
Imports System.Data.SQLite
Imports System.IO
Imports System.Security.Cryptography
Imports One_Sgp4
Imports System.Threading
Imports System.Xml
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports System.ComponentModel
Imports System.Runtime.CompilerServices


Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Clears the mapping list before anything is read, so a missing or unreadable file leaves no
    ''' mappings and every lookup falls back to TCISpotColor. Only the first table inferred by
    ''' DataSet.ReadXml is used. A row missing one of the four columns throws into the general
    ''' catch, and rows added before that row stay in the list.
    ''' </summary>
    Public Sub readFrequencyColorXML()
        Try
            Logger.WriteDebug("Form1: readColorXML() start", LogLevel.DebugLevel)
            frequencyColorMappings.Clear()

            Dim XMLfilename = IO.Path.Combine(Application.StartupPath, "colorconfig.xml")
            Logger.WriteDebug("Form1: readColorXML() reading file: " & XMLfilename, LogLevel.DebugLevel)

            If File.Exists(XMLfilename) Then
                Dim dSet As New DataSet
                Dim xmlFile As XmlTextReader = Nothing

                Try
                    xmlFile = New XmlTextReader(XMLfilename)
                    ' With no resolver, the reader does not load external resources the file may
                    ' reference, such as DTDs.
                    xmlFile.XmlResolver = Nothing
                    dSet.ReadXml(xmlFile)

                    If dSet.Tables.Count > 0 AndAlso dSet.Tables(0).Rows.Count > 0 Then
                        frequencyColorMappings.Clear()

                        ' Lesen Sie die Daten aus dem DataSet und fügen Sie sie der FrequencyColorMappings-Liste hinzu
                        For Each row As DataRow In dSet.Tables(0).Rows
                            ' The XML values arrive as strings and Convert.ToInt32 parses them. A
                            ' cell that is empty for this row (DBNull) throws
                            ' InvalidCastException, which lands in the generic catch.
                            Dim mapping As New FrequencyColorMapping() With {
                            .FrequencyFrom = Convert.ToInt32(row("FreqFrom")),
                            .FrequencyTo = Convert.ToInt32(row("FreqTo")),
                            .ColorValue = Convert.ToInt32(row("ColorValue")),
                            .TextColorValue = Convert.ToInt32(row("TextColorValue"))
                        }
                            frequencyColorMappings.Add(mapping)
                        Next

                        Logger.WriteDebug("Form1: readColorXML() Loaded " & frequencyColorMappings.Count & " color mappings", LogLevel.DebugLevel)
                    Else
                        Logger.WriteDebug("Form1: readColorXML() The XML-file is empty or does not contain a valid table", LogLevel.DebugLevel)
                    End If

                Catch ex As XmlException
                    ' Fehler beim Laden der XML-Datei: Beendigung der Subroutine und Umbenennung der Datei
                    Logger.WriteDebug("Form1: readColorXML() Error on loading XML-File. File will be renamed to colorconfig_broken.xml. Error: " & ex.Message, LogLevel.Warn)
                    ' The reader still holds the file open here, so it is closed before the
                    ' rename. The Finally closes it again; Close on an already closed reader has
                    ' no further effect.
                    If xmlFile IsNot Nothing Then
                        xmlFile.Close()
                    End If
                    ' Only malformed XML moves the file aside. On the next load the file is gone
                    ' and "not found" is logged, so the defaults apply until a new file is
                    ' provided.
                    RenameBrokenXMLFile(XMLfilename, "colorconfig_broken.xml")
                Catch ex2 As Exception
                    ' Unerwarteter Fehler: Beendigung der Subroutine
                    Logger.WriteDebug("Form1: readColorXML() Unexepected error: " & ex2.Message, LogLevel.Warn)
                Finally
                    If xmlFile IsNot Nothing Then
                        xmlFile.Close()
                    End If
                End Try
            Else
                Logger.WriteDebug("Form1: readColorXML() colorconfig.xml not found.", LogLevel.Warn)
            End If

            Logger.WriteDebug("Form1: readColorXML() end", LogLevel.DebugLevel)
        Catch ex As Exception
            Logger.WriteDebug("Form1: readColorXML() Unexpteced error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' The target is always placed in the startup folder. An existing file with the broken name is
    ''' deleted first, because File.Move with two arguments throws when the destination exists. On
    ''' failure the original file stays in place and is read again next time.
    ''' </summary>
    Private Sub RenameBrokenXMLFile(filenameXML As String, brokenFilename As String)

        Try
            Dim brokenFilePath As String = System.IO.Path.Combine(Application.StartupPath, brokenFilename)
            If File.Exists(brokenFilePath) Then
                File.Delete(brokenFilePath)
            End If
            File.Move(filenameXML, brokenFilePath)
        Catch ex As IOException
            Logger.WriteDebug("Error on renaming the corrupt xml-file: " & ex.Message, LogLevel.Warn)
        Catch ex2 As Exception
            Logger.WriteDebug("Unexpected error on renaming the corrupt xml-file: " & ex2.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the list in file order, and the first range containing freq wins; both bounds are
    ''' inclusive. Example: with 14000–14350 → A listed before 14000–14070 → B, the value 14025
    ''' returns A. A value equal to FrequencyTo still matches.
    ''' </summary>
    Public Function GetColorForFreq(freq As Integer) As Integer
        For Each mapping As FrequencyColorMapping In frequencyColorMappings
            If freq >= mapping.FrequencyFrom AndAlso freq <= mapping.FrequencyTo Then
                Return mapping.ColorValue
            End If
        Next
        ' No range matched, or the list is empty. CellFormatting treats this exact value as "keep
        ' the grid's normal style".
        Return TCISpotColor
    End Function

    ''' <summary>
    ''' Same first-match, inclusive scan as GetColorForFreq, so for any freq both functions pick the
    ''' same entry. The text color comes from that entry, with TCISpotTextColor as the fallback.
    ''' </summary>
    Public Function GetTextColorForFreq(freq As Integer) As Integer
        For Each mapping As FrequencyColorMapping In frequencyColorMappings
            If freq >= mapping.FrequencyFrom AndAlso freq <= mapping.FrequencyTo Then
                Return mapping.TextColorValue
            End If
        Next
        Return TCISpotTextColor
    End Function

    Private Sub Button4_Click_1(sender As Object, e As EventArgs)

        ' TopMost keeps the window above the main form after it is shown.
        sendtelnet.Show()
        sendtelnet.TopMost = True
    End Sub

    Private Sub ToolStripMenuItemAbout_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItemAbout.Click
        About.Show()
        About.TopMost = True
    End Sub

    Private Sub rtCluster_KeyDown(sender As Object, e As KeyEventArgs) Handles rtCluster.KeyDown
        ' SuppressKeyPress stops Enter from inserting a line break into the text box.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Dim lastLine As String = GetLastLine(rtCluster.Text)
            If String.IsNullOrEmpty(lastLine) Then
                Return
            End If
        End If
    End Sub

    ''' <summary>
    ''' With StringSplitOptions.None, a trailing line break produces an empty last element. For
    ''' example, "abc" &amp; CRLF splits into {"abc", ""}, so the result is an empty string.
    ''' </summary>
    Private Function GetLastLine(text As String) As String
        Dim lines As String() = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
        If lines.Length > 0 Then
            Return lines.Last().Trim()
        Else
            Return String.Empty
        End If
    End Function


    Private Sub Label9_Click(sender As Object, e As EventArgs) Handles Label9.Click
        rtCluster.Clear()

    End Sub

    ''' <summary>
    ''' The bound table and the global store are emptied first, and UpdateSpotCache and the count
    ''' label update are called after that. The map is invalidated only while it is visible.
    ''' </summary>
    Private Sub Label10_Click(sender As Object, e As EventArgs) Handles LblClearSpotsTable.Click

        spotTable.Clear()
        GlobalSpotStore.ClearAllSpots()
        UpdateSpotCache()

        UpdateSpotTableCountLabel()

        If Map.Visible = True Then
            Map.Invalidate()
        End If

    End Sub


    ''' <summary>
    ''' A right click shows and activates trayform, then shrinks it to 1×1 pixels. Any other button
    ''' restores the main window from the tray.
    ''' </summary>
    Private Sub tray_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tray.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            Logger.WriteDebug("trayicon - right mouse clicked", LogLevel.DebugLevel)
            trayform.Show()
            trayform.Activate()
            trayform.Width = 1
            trayform.Height = 1
        Else
            Logger.WriteDebug("trayicon - left mouse clicked", LogLevel.DebugLevel)
            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
            Me.BringToFront()
            Me.Activate()
        End If
    End Sub

    Private Sub tray_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tray.DoubleClick
        Logger.WriteDebug("trayicon - mouse double clicked", LogLevel.DebugLevel)
        Me.Visible = True
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
        Me.Activate()
    End Sub
    ''' <summary>
    ''' Only data rows (RowIndex &gt;= 0) of the dx column are recolored. The color comes from the
    ''' same row's rgbBGColor cell, and the value TCISpotColor means no frequency range matched, so
    ''' the default style is kept.
    ''' </summary>
    Private Sub DataGridView1_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridViewSpots.CellFormatting
        If e.RowIndex >= 0 AndAlso DataGridViewSpots.Columns(e.ColumnIndex).Name = "dx" Then
            ' Hole den RGB-Wert aus der Spalte "rgbBGColor"
            Dim rgbValue As Integer = CInt(DataGridViewSpots.Rows(e.RowIndex).Cells("rgbBGColor").Value)

            ' Wenn der RGB-Wert != TCISpotColor ist, setze den Hintergrund der "dx"-Zelle entsprechend, ansonsten verwende die standard-Tabellenfarbe
            If rgbValue <> TCISpotColor Then
                ' Text color uses the weighted sum 0.299·R + 0.587·G + 0.114·B against 128. Yellow
                ' (255,255,0) gives about 226, so the text is black. Blue (0,0,255) gives about
                ' 29, so the text is white.
                Dim bgColor As Color = Color.FromArgb(rgbValue)
                ' Berechne den Helligkeitswert für die Textfarbe
                Dim brightness As Double = bgColor.R * 0.299 + bgColor.G * 0.587 + bgColor.B * 0.114

                ' Setze den Hintergrundfarbwert der "dx"-Zelle
                e.CellStyle.BackColor = bgColor
                ' Setze die Textfarbe der "dx-Zelle" basierend auf der Helligkeit, also dunkler oder heller
                e.CellStyle.ForeColor = If(brightness > 128, Color.Black, Color.White)
            End If
        End If

        ' Applies to both frequency columns in every row. Values that do not parse as Double keep
        ' the grid's own formatting.
        If DataGridViewSpots.Columns(e.ColumnIndex).Name = "freq" OrElse DataGridViewSpots.Columns(e.ColumnIndex).Name = "FreqTo" Then
            Dim value As Double
            If e.Value IsNot Nothing AndAlso Double.TryParse(e.Value.ToString(), value) Then
                ' Entferne führende Nullen und formatiere die Zahl mit Tausendertrennzeichen und 2 Dezimalstellen
                e.Value = value.ToString("#,###.00")
                ' Tells the grid the display value is final, so it does not convert e.Value again.
                e.FormattingApplied = True
            End If
        End If
    End Sub


    Private Sub Button6_Click(sender As Object, e As EventArgs)
        ' Writes every embedded resource name of the running assembly to the debug log.
        Dim resources As String() = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
        For Each resource In resources
            Logger.WriteDebug("ResourceName=" & resource, LogLevel.DebugLevel)
        Next
    End Sub

#Region "Leds"

    ''' <summary>
    ''' The LED panels show their counters only while the mouse is over them. Each Leave handler
    ''' hides the same two labels its Enter handler showed.
    ''' </summary>
    Private Sub PanelLEDTelnet_MouseEnter(sender As Object, e As EventArgs) Handles PanelLEDTelnet.MouseEnter
        lblSpotsReceived.Visible = True
        LblSpotsReceivedTelnet.Visible = True
    End Sub

    Private Sub PanelLEDTelnet_MouseLeave(sender As Object, e As EventArgs) Handles PanelLEDTelnet.MouseLeave
        lblSpotsReceived.Visible = False
        LblSpotsReceivedTelnet.Visible = False
    End Sub

    Private Sub PanelLEDTCI_MouseEnter(sender As Object, e As EventArgs) Handles PanelLEDTCI.MouseEnter
        lblSpotsSent.Visible = True
        LblSpotsSentTCI.Visible = True
    End Sub

    Private Sub PanelLEDTCI_MouseLeave(sender As Object, e As EventArgs) Handles PanelLEDTCI.MouseLeave
        lblSpotsSent.Visible = False
        LblSpotsSentTCI.Visible = False
    End Sub

#End Region


    ''' <summary>
    ''' 3000 ms is the pause before grid auto-scroll turns back on after a user row click. The timer
    ''' starts disabled and only CellMouseDown starts it.
    ''' </summary>
    Private Sub InitializeAutoScrollTimer()
        UserSelectAutoScrollTimer.Interval = 3000 ' 3 seconds
        UserSelectAutoScrollTimer.Enabled = False
    End Sub
    ''' <summary>
    ''' A right click on a data row opens a callsign lookup page for that row's dx value.
    ''' UseShellExecute = True lets the URL open through the system's registered handler rather than
    ''' being run as an executable.
    ''' </summary>
    Private Sub DataGridViewSpots_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewSpots.CellMouseClick
        If e.Button = MouseButtons.Right Then
            If e.RowIndex >= 0 Then

                Dim dxCallsign As String = DataGridViewSpots.Rows(e.RowIndex).Cells("dx").Value.ToString()

                ' Öffnen Sie die Standard-Webseite mit dem Suchergebnis für den DX-Callsign in QRZ.com
                Dim url As String = "https://www.qrz.com/db/" & dxCallsign

                Dim psi As New ProcessStartInfo(url) With {
                        .UseShellExecute = True
                    }
                Process.Start(psi)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The pause starts only while auto-scroll is on. Example: a click at t=0 turns auto-scroll off
    ''' and starts the timer. A second click at t=1 s finds the flag already False and does not
    ''' restart the countdown, so auto-scroll returns at t=3 s.
    ''' </summary>
    Private Sub DataGridViewSpots_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewSpots.CellMouseDown
        If e.Button = MouseButtons.Left AndAlso e.RowIndex >= 0 Then
            ' Disable auto-scrolling when user selects a row

            If SpotGridAutoScroll = True Then

                SpotGridAutoScroll = False
                cbAutoscroll.Checked = SpotGridAutoScroll
                ' Stop before Start resets the countdown to a full interval.
                UserSelectAutoScrollTimer.Stop()
                UserSelectAutoScrollTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Re-enables grid auto-scroll and keeps the checkbox in step with the flag. Stopping the timer
    ''' makes it fire once per pause.
    ''' </summary>
    Private Sub UserSelectAutoScrollTimer_Tick(sender As Object, e As EventArgs) Handles UserSelectAutoScrollTimer.Tick
        SpotGridAutoScroll = True
        cbAutoscroll.Checked = SpotGridAutoScroll
        UserSelectAutoScrollTimer.Stop()
    End Sub

    ''' <summary>
    ''' Stores the grid's current sort as "column~ASC" or "column~DESC" under section Misc, key
    ''' SortedColumn. Nothing is written when the grid reports no sorted column.
    ''' </summary>
    Private Sub DataGridViewSpots_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridViewSpots.ColumnHeaderMouseClick
        If e.Button = MouseButtons.Left Then

            Dim columnIndex As Integer = e.ColumnIndex
            Dim columnName As String = DataGridViewSpots.Columns(columnIndex).Name
            Dim sortedColumn As DataGridViewColumn = DataGridViewSpots.Columns(columnIndex)


            If DataGridViewSpots.SortedColumn IsNot Nothing Then
                Dim sortedColumnName As String = DataGridViewSpots.SortedColumn.Name
                Dim sortDirection As String = If(DataGridViewSpots.SortOrder = SortOrder.Ascending, "ASC", "DESC")

                helper.INI_WriteValueToFile("Misc", "SortedColumn", sortedColumnName & "~" & sortDirection, inifile)
            End If
        End If
    End Sub

    Private Sub DataGridView1_Scroll(sender As Object, e As ScrollEventArgs) Handles DataGridViewSpots.Scroll
    End Sub

    ''' <summary>
    ''' Moves the caret to the end so ScrollToCaret shows the newest text, then shows the green
    ''' "enabled" label. Clearing userScrollingRTB marks the box as following new text again.
    ''' </summary>
    Private Sub AutoScrollRTOn()
        rtCluster.SelectionStart = rtCluster.TextLength
        rtCluster.ScrollToCaret()
        lblScrollStateRT.Text = "auto scroll enabled"
        lblScrollStateRT.BackColor = Color.DarkGreen
        lblScrollStateRT.ForeColor = Color.Silver
        lblScrollStateRT.Cursor = Cursors.Arrow
        userScrollingRTB = False
    End Sub

    Private Sub lblScrollStateRT_Click(sender As Object, e As EventArgs) Handles lblScrollStateRT.Click
        AutoScrollRTOn()
    End Sub


    ''' <summary>
    ''' Reaching the bottom while the user had scrolled away turns auto-scroll back on. Any position
    ''' above the bottom marks the user as scrolling and shows a yellow, clickable label that calls
    ''' AutoScrollRTOn.
    ''' </summary>
    Private Sub rtCluster_VScroll(ByVal sender As Object, ByVal e As System.EventArgs)
        If IsScrolledToBottom(rtCluster) Then
            If userScrollingRTB Then
                userScrollingRTB = False
                AutoScrollRTOn()
            End If
        Else
            userScrollingRTB = True
            lblScrollStateRT.Text = "auto scroll disabled - click to enable"
            lblScrollStateRT.Visible = True
            lblScrollStateRT.ForeColor = Color.Navy
            lblScrollStateRT.BackColor = Color.Yellow
            lblScrollStateRT.Cursor = Cursors.Hand
        End If

    End Sub

    ''' <summary>
    ''' Takes the character nearest the bottom-right client pixel. The box is at the bottom when
    ''' that index reaches the last character. Example: with 500 characters, index 499 gives True
    ''' and 300 gives False. With empty text, 0 &gt;= -1 gives True.
    ''' </summary>
    Private Function IsScrolledToBottom(rtb As TextBoxBase) As Boolean
        Return rtb.GetCharIndexFromPosition(New Point(rtb.ClientSize.Width - 1, rtb.ClientSize.Height - 1)) >= rtb.TextLength - 1
    End Function
    ''' <summary>
    ''' Runs only for Normal or Maximized, not Minimized. AutoScrollRTOn resets userScrollingRTB to
    ''' False and jumps to the end, so restoring the window resumes following both views. The clear
    ''' label is then placed 1 px below the grid, aligned to its right edge.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If (Me.WindowState = FormWindowState.Normal) Or (Me.WindowState = FormWindowState.Maximized) Then
            Me.userScrollingRTB = True
            AutoScrollRTOn()
            Me.SpotGridAutoScroll = True
            Dim yOffsetLblClearSpotsTable As Integer = 1 ' Höhe des Offsets in Pixeln

            LblClearSpotsTable.Top = Me.DataGridViewSpots.Bottom + yOffsetLblClearSpotsTable
            LblClearSpotsTable.Left = Me.DataGridViewSpots.Right - LblClearSpotsTable.Width
        End If
    End Sub

    ''' <summary>
    ''' Follows the same load pattern as readFrequencyColorXML, but reads ignorespots.xml into
    ''' ignoreSpotBandMode. Values are taken with ToString, so an empty cell (DBNull) gives an empty
    ''' string instead of an error. A column missing from the table throws into the generic catch,
    ''' and earlier rows are kept.
    ''' </summary>
    Public Sub readIgnoreSpotBandModeXML()
        Try
            Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() start", LogLevel.DebugLevel)
            ignoreSpotBandMode.Clear()

            Dim XMLfilename As String = IO.Path.Combine(Application.StartupPath, "ignorespots.xml")
            Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() reading file: " & XMLfilename, LogLevel.DebugLevel)

            If File.Exists(XMLfilename) Then
                Dim dSet As New DataSet
                Dim xmlFile As XmlTextReader = Nothing

                Try
                    xmlFile = New XmlTextReader(XMLfilename)
                    xmlFile.XmlResolver = Nothing
                    dSet.ReadXml(xmlFile)

                    If dSet.Tables.Count > 0 AndAlso dSet.Tables(0).Rows.Count > 0 Then

                        ' Lesen Sie die Daten aus dem DataSet und fügen Sie sie der IgnoreSpotBandMode-Liste hinzu
                        For Each row As DataRow In dSet.Tables(0).Rows
                            Dim band As String = row("band").ToString()
                            Dim mode As String = row("mode").ToString()
                            ignoreSpotBandMode.Add(New IgnoreSpotBandMode With
                {
                    .Band = band,
                    .Mode = mode
                })
                        Next
                        Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() Loaded " & ignoreSpotBandMode.Count & " entries for spot ignore", LogLevel.DebugLevel)
                    Else
                        Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() The XML-file is empty or does not contain a valid table", LogLevel.DebugLevel)
                    End If

                Catch ex As XmlException
                    ' Fehler beim Laden der XML-Datei: Beendigung der Subroutine und Umbenennung der Datei
                    Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() Error on loading XML-File. File will be renamed to ignorespots_broken.xml. Error: " & ex.Message, LogLevel.Warn)
                    If xmlFile IsNot Nothing Then
                        xmlFile.Close()
                    End If
                    ' Malformed XML is handed to helper.RenameBrokenXMLFile after the reader is
                    ' closed, so the file is not held open.
                    helper.RenameBrokenXMLFile(XMLfilename)
                Catch ex2 As Exception
                    ' Unerwarteter Fehler: Beendigung der Subroutine
                    Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() Unexpected error: " & ex2.Message, LogLevel.Warn)
                Finally
                    If xmlFile IsNot Nothing Then
                        xmlFile.Close()
                    End If
                End Try
            Else
                Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() ignorespots.xml not found.", LogLevel.Warn)
            End If

            Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() end", LogLevel.DebugLevel)
        Catch ex As Exception
            Logger.WriteDebug("Form1: readIgnoreSpotBandModeXML() Unexpected error: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Draws a triangle pointing right, from the left edge to the midpoint of the right edge,
    ''' filled with LEDTCIColor. Height / 2 is a Double converted to Integer with banker's rounding:
    ''' a height of 21 gives 10.5, which becomes 10, and a height of 23 gives 11.5, which becomes
    ''' 12.
    ''' </summary>
    Private Sub PanelLEDTCI_Paint(sender As Object, e As PaintEventArgs) Handles PanelLEDTCI.Paint
        ' Graphics-Objekt für das Zeichnen abrufen
        Dim graphics As Graphics = e.Graphics

        ' Dreieck zeichnen
        Dim points() As Point = {
            New Point(0, 0),
            New Point(PanelLEDTCI.Width, PanelLEDTCI.Height / 2),
            New Point(0, PanelLEDTCI.Height)
        }
        ' Füllfarbe festlegen
        Using brushFill As New SolidBrush(LEDTCIColor)
            graphics.FillPolygon(brushFill, points)
        End Using

        Dim text As String = "out"
        ' Schriftart und Farbe festlegen
        Dim font As New Font("Arial", 8)
        Dim textColor As Color = Color.LightGray

        ' Textposition berechnen
        Using brushText As New SolidBrush(textColor)
            Dim textSize As SizeF = graphics.MeasureString(text, font)
            ' Centers the text, then moves it 6 px left toward the wider part of the triangle.
            ' Example: panel width 40 and text width 20 give (40 − 20) / 2 − 6 = 4.
            Dim textX As Single = (PanelLEDTCI.Width - textSize.Width) / 2 - 6
            Dim textY As Single = (PanelLEDTCI.Height - textSize.Height) / 2 - 1

            ' Text auf dem Dreieck zeichnen
            graphics.DrawString(text, font, brushText, textX, textY)
            font.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors PanelLEDTCI_Paint with a triangle pointing left, filled with LEDTelnetColor. The
    ''' label shows the last active cluster id and is moved 4 px right, toward the triangle's wide
    ''' side.
    ''' </summary>
    Private Sub PanelLEDTelnet_Paint(sender As Object, e As PaintEventArgs) Handles PanelLEDTelnet.Paint
        ' Graphics-Objekt für das Zeichnen abrufen
        Dim graphics As Graphics = e.Graphics

        ' Dreieck zeichnen
        Dim points() As Point = {
            New Point(PanelLEDTelnet.Width, 0),       ' Spitze oben
            New Point(0, PanelLEDTelnet.Height / 2),  ' Mitte links
            New Point(PanelLEDTelnet.Width, PanelLEDTelnet.Height) ' Spitze unten
        }
        ' Füllfarbe festlegen
        Using brushFill As New SolidBrush(LEDTelnetColor)
            graphics.FillPolygon(brushFill, points)
        End Using

        Dim text As String = "ID " & lastActiveClusterID
        ' Schriftart und Farbe festlegen
        Dim font As New Font("Arial", 8)
        Dim textColor As Color = Color.LightGray

        ' Textposition berechnen
        Using brushText As New SolidBrush(textColor)
            Dim textSize As SizeF = graphics.MeasureString(text, font)
            Dim textX As Single = (PanelLEDTelnet.Width - textSize.Width) / 2 + 4
            Dim textY As Single = (PanelLEDTelnet.Height - textSize.Height) / 2 - 1

            ' Text auf dem Dreieck zeichnen
            graphics.DrawString(text, font, brushText, textX, textY)
            font.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' DoubleBuffered is protected, so it is set through reflection with the NonPublic flag.
    ''' DataGridViewSpots itself is skipped, but the recursion still visits its child controls,
    ''' because the loop runs for every control.
    ''' </summary>
    Public Sub EnableDoubleBufferingForAllControls(ByVal control As Control)
        If Not control.Name = "DataGridViewSpots" Then
            Dim aProp As Reflection.PropertyInfo = control.GetType.GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
            If Not aProp Is Nothing Then
                aProp.SetValue(control, True, Nothing)
            End If
        End If
        For Each c As Control In control.Controls()
            EnableDoubleBufferingForAllControls(c)
        Next
    End Sub

    Private Sub Button1_Click_2(sender As Object, e As EventArgs)
        sendspot.Show()
        sendspot.BringToFront()
    End Sub

    ''' <summary>
    ''' Sizes every column to its content first, then fixes dxfflag at 30 px. AutoSizeMode None is
    ''' set so the column's own auto-size mode does not override that width.
    ''' </summary>
    Private Sub DataGridView1_Resize(sender As Object, e As EventArgs) Handles DataGridViewSpots.Resize
        DataGridViewSpots.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        If DataGridViewSpots.Columns.Contains("dxfflag") Then
            DataGridViewSpots.Columns("dxfflag").AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            DataGridViewSpots.Columns("dxfflag").Width = 30
        End If
    End Sub

    ''' <summary>
    ''' The column name is read only when the index is in range, because errors not tied to a column
    ''' report an index outside it. ThrowException = False stops the grid from raising or showing
    ''' the error; the problem is only logged.
    ''' </summary>
    Private Sub DataGridViewSpots_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles DataGridViewSpots.DataError
        Dim columnName As String = ""
        If e.ColumnIndex >= 0 AndAlso e.ColumnIndex < DataGridViewSpots.Columns.Count Then
            columnName = DataGridViewSpots.Columns(e.ColumnIndex).Name
        End If
        Logger.WriteDebug($"DataGridViewSpots_DataError: column={columnName} row={e.RowIndex} ex={e.Exception?.Message}", LogLevel.Warn)
        e.ThrowException = False
        e.Cancel = False
        ' Keine UI-Hänger hier, keine Neuzuweisung der DataSource
    End Sub


    ''' <summary>
    ''' May be called from any thread. The cluster's fields are copied into a snapshot under the
    ''' lock, keyed by TelnetNumber. A later change for the same id replaces an unflushed snapshot:
    ''' three changes for cluster 2 within one timer interval leave only the third to be flushed.
    ''' The Finally logs the duration even for the early return on Nothing.
    ''' </summary>
    Public Sub OnClusterStatusChanged(clu As TelnetCluster)

        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            If clu Is Nothing Then Return
            SetUiPhase($"OnClusterStatusChanged:enter:id={clu.TelnetNumber}")

            Logger.WriteDebug($"Form1 - OnClusterStatusChanged ENTER id={clu.TelnetNumber} status={clu.TelnetStatus} spots={clu.SpotCount}", LogLevel.DebugLevel)

            SyncLock pendingClusterStatusLock
                pendingClusterStatusUpdates(clu.TelnetNumber) = New ClusterStatusSnapshot With {
                .Id = clu.TelnetNumber,
                .SpotCount = clu.SpotCount,
                .StatusTxt = clu.TelnetStatusTxt,
                .Status = clu.TelnetStatus,
                .Host = clu.TelnetHost,
                .Port = clu.TelnetPort
            }
            End SyncLock

            ' The UI timer must be started on the UI thread, so calls from other threads post
            ' EnsureClusterStatusTimerRunning instead of calling it directly.
            If IsUiThread Then
                SetUiPhase($"OnClusterStatusChanged:ensuretimer:id={clu.TelnetNumber}")
                EnsureClusterStatusTimerRunning()
            Else
                SetUiPhase($"OnClusterStatusChanged:post-ui:id={clu.TelnetNumber}")
                PostToUi(AddressOf EnsureClusterStatusTimerRunning)
            End If
        Catch ex As Exception
            Logger.WriteDebug("Form1 - OnClusterStatusChanged - ERROR: " & ex.Message, LogLevel.Info)
        Finally
            sw.Stop()
            Logger.WriteDebug($"Form1 - OnClusterStatusChanged EXIT durationMs={sw.ElapsedMilliseconds}", LogLevel.DebugLevel)
        End Try
    End Sub

    ''' <summary>
    ''' A posted call can run after the form is disposed or before its handle exists; in those cases
    ''' nothing is started. If the timer is already running, the new snapshot is picked up by its
    ''' coming tick.
    ''' </summary>
    Private Sub EnsureClusterStatusTimerRunning()
        If IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        If Not clusterStatusUpdateTimer.Enabled Then
            SetUiPhase("EnsureClusterStatusTimerRunning:before-start")
            Logger.WriteDebug("Form1 - EnsureClusterStatusTimerRunning BEFORE Start()", LogLevel.DebugLevel)
            clusterStatusUpdateTimer.Start()
            SetUiPhase("EnsureClusterStatusTimerRunning:after-start")
            Logger.WriteDebug("Form1 - EnsureClusterStatusTimerRunning AFTER Start()", LogLevel.DebugLevel)
        Else
            SetUiPhase("EnsureClusterStatusTimerRunning:already-enabled")
        End If
    End Sub

    ''' <summary>
    ''' Stopping first makes each started timer fire once. Every change that arrives before the tick
    ''' is flushed together, and the next status change starts the timer again.
    ''' </summary>
    Private Sub clusterStatusUpdateTimer_Tick(sender As Object, e As EventArgs) Handles clusterStatusUpdateTimer.Tick
        clusterStatusUpdateTimer.Stop()
        FlushPendingClusterStatusUpdates()
    End Sub

End Class
