Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Resolves the png flag for any given country name from the spotter/skimmer

    ''' <summary>
    ''' Loads the styles and config from the INI
    ''' </summary>
    Private Sub LoadMapStyleConfigs()

        ' NEW: styles und configs laden:
        Globals.MapStyleConfigs.Clear()
        ' The map is cleared first so a style removed from MapStyles does not linger. Each style
        ' reads section "Map_" plus its key, and an empty or non-numeric value falls back to the
        ' style default.
        For Each style As MapStyleDef In Globals.MapStyles
            Dim sect As String = "Map_" & style.Key
            Dim sBeam As String = INI_ReadValueFromFile(sect, "ColorBeam", "", inifile)
            Dim sBeamCenter As String = INI_ReadValueFromFile(sect, "ColorBeamCenter", "", inifile)
            Dim sBrightness As String = INI_ReadValueFromFile(sect, "Brightness", "", inifile)
            Dim sContrast As String = INI_ReadValueFromFile(sect, "Contrast", "", inifile)
            Dim sGreylineAlpha As String = INI_ReadValueFromFile(sect, "GreylineAlpha", "", inifile)
            Dim sGreylineColor As String = INI_ReadValueFromFile(sect, "GreylineColor", "", inifile)

            ' Colours are stored as signed ARGB integers, for example -16777216 is opaque black.
            ' IsNumeric also accepts decimals, which CInt rounds. A number outside Int32 range
            ' passes IsNumeric but makes CInt throw.
            Dim cfg As New MapStyleConfig With {
                .Key = style.Key,
                .DisplayName = style.DisplayName,
                .BeamColor = If(IsNumeric(sBeam), Color.FromArgb(CInt(sBeam)), style.DefaultBeamColor),
                .BeamCenterColor = If(IsNumeric(sBeamCenter), Color.FromArgb(CInt(sBeamCenter)), style.DefaultBeamCenterColor),
                .Brightness = If(IsNumeric(sBrightness), CInt(sBrightness), style.DefaultBrightness),
                .Contrast = If(IsNumeric(sContrast), CInt(sContrast), style.DefaultContrast),
                .GreylineAlpha = If(IsNumeric(sGreylineAlpha), CInt(sGreylineAlpha), style.DefaultGreylineAlpha),
                .GreylineColor = If(IsNumeric(sGreylineColor), Color.FromArgb(CInt(sGreylineColor)), style.DefaultGreylineColor)
            }
            ' Assigning by key means a duplicate key keeps the settings of the last style with
            ' that key.
            Globals.MapStyleConfigs(cfg.Key) = cfg
        Next

        Logger.WriteDebug($"readIni() - LoadMapStyleConfigs(): {Globals.MapStyleConfigs.Count} styles loaded", LogLevel.Info)
    End Sub


    ''' <summary>
    ''' inits the central spot table to provide datat to the datagrid and the ticker
    ''' </summary>
    Private Sub InitSpotTable()
        Dim sw As New Stopwatch
        sw.Start()
        ' Each call replaces the shared table, so anything still holding the old table keeps the
        ' old rows. Column names here must match the grid's DataPropertyName values and the names
        ' used in the cell events.
        spotTable = New DataTable("spotTable")
        spotTable.Columns.Add("dx", GetType(String))
        spotTable.Columns.Add("dxfflag", GetType(System.Drawing.Image))
        spotTable.Columns.Add("dxcountry", GetType(String))
        spotTable.Columns.Add("freq", GetType(Double))
        spotTable.Columns.Add("mode", GetType(String))
        spotTable.Columns.Add("band", GetType(String))
        spotTable.Columns.Add("time", GetType(DateTime))
        spotTable.Columns.Add("spotter", GetType(String))
        spotTable.Columns.Add("comment", GetType(String))
        spotTable.Columns.Add("ownspot", GetType(Boolean))
        spotTable.Columns.Add("send2tci", GetType(Boolean))
        spotTable.Columns.Add("rgbBGColor", GetType(Integer))
        spotTable.Columns.Add("rgbFGColor", GetType(Integer))
        spotTable.Columns.Add("country", GetType(String))
        spotTable.Columns.Add("continent", GetType(String))
        spotTable.Columns.Add("timestamp", GetType(DateTime))
        ' sortsequence has no grid column, so it lives only in the table.
        spotTable.Columns.Add("sortsequence", GetType(Long))
        spotTable.Columns.Add("latitude", GetType(Double))
        spotTable.Columns.Add("longitude", GetType(Double))
        spotTable.Columns.Add("dxcontinent", GetType(String))
        spotTable.Columns.Add("adifstate", GetType(String))
        spotTable.Columns.Add("modegroup", GetType(String))
        spotTable.Columns.Add("qsluser", GetType(String))

        ' connect data table to DataGridView
        DataGridViewSpots.DataSource = spotTable
        DataGridViewSpots.Refresh()
        UpdateSpotTableCountLabel()
        sw.Stop()
        Logger.WriteDebug($"Form1 -  {NameOf(InitSpotTable)}(). Took {sw.ElapsedMilliseconds}ms", LogLevel.DebugLevel)
    End Sub

    ''' <summary>
    ''' Inits the spots datagridview in the left panel. Adds additional colums, sets colors and so on (not main grid)
    ''' </summary>
    Private Sub InitializeDataGridViewSpots()
        Dim sw As New Stopwatch
        sw.Start()

        Logger.WriteDebug("Form1: InitializeDataGridView() Start", LogLevel.DebugLevel)

        ' Spots Einstellungen
        ' Spalten definieren und Datenquelle setzen
        DataGridViewSpots.AutoGenerateColumns = False
        ' Clearing first lets this run again without duplicating columns. Every table value read
        ' through Cells needs one of the columns defined below.
        DataGridViewSpots.Columns.Clear()

        ' Spalte "dx"
        Dim callsignColumn As New DataGridViewTextBoxColumn()
        callsignColumn.Name = "dx"
        callsignColumn.HeaderText = "DX"
        callsignColumn.ReadOnly = True
        callsignColumn.DefaultCellStyle.BackColor = Color.Navy
        callsignColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        callsignColumn.DataPropertyName = "dx"
        DataGridViewSpots.Columns.Add(callsignColumn)


        ' Image flag column
        Dim dxFlagColumn As New DataGridViewImageColumn()
        ' The cell event handlers find this column by the name "dxfflag", so renaming it breaks
        ' both.
        dxFlagColumn.Name = "dxfflag"
        dxFlagColumn.HeaderText = "" ' lets save some pixels
        dxFlagColumn.ReadOnly = True
        dxFlagColumn.DataPropertyName = "dxfflag"
        dxFlagColumn.ValueType = GetType(System.Drawing.Image)
        dxFlagColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        dxFlagColumn.DefaultCellStyle.BackColor = Color.Navy
        ' With a null NullValue, a row without a flag shows an empty cell instead of the image
        ' column's default placeholder.
        dxFlagColumn.DefaultCellStyle.NullValue = vbNullString
        dxFlagColumn.ImageLayout = DataGridViewImageCellLayout.Zoom
        dxFlagColumn.SortMode = DataGridViewColumnSortMode.NotSortable
        dxFlagColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
        dxFlagColumn.Resizable = DataGridViewTriState.False
        ' Fixed at 30px and excluded from resizing and fill, so the flag painter always works in a
        ' 28px-wide target.
        dxFlagColumn.Width = 30
        dxFlagColumn.MinimumWidth = 30
        DataGridViewSpots.Columns.Add(dxFlagColumn)

        ' Spalte "dxcountry"
        Dim dxcountryColumn As New DataGridViewTextBoxColumn()
        dxcountryColumn.Name = "dxcountry"
        dxcountryColumn.HeaderText = "Country"
        dxcountryColumn.ReadOnly = True
        dxcountryColumn.DefaultCellStyle.BackColor = Color.Navy
        dxcountryColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        dxcountryColumn.DataPropertyName = "dxcountry"
        DataGridViewSpots.Columns.Add(dxcountryColumn)

        ' Spalte "freq"
        Dim freqColumn As New DataGridViewTextBoxColumn()
        freqColumn.Name = "freq"
        freqColumn.HeaderText = "Frequency"
        freqColumn.ReadOnly = True
        freqColumn.DefaultCellStyle.BackColor = Color.Navy
        freqColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        freqColumn.DataPropertyName = "freq"
        DataGridViewSpots.Columns.Add(freqColumn)

        ' Spalte "mode"
        Dim modeColumn As New DataGridViewTextBoxColumn()
        modeColumn.Name = "mode"
        modeColumn.HeaderText = "Mode"
        modeColumn.ReadOnly = True
        modeColumn.DefaultCellStyle.BackColor = Color.Navy
        modeColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        modeColumn.DataPropertyName = "mode"
        DataGridViewSpots.Columns.Add(modeColumn)

        ' Spalte "band"
        Dim bandColumn As New DataGridViewTextBoxColumn()
        bandColumn.Name = "band"
        bandColumn.HeaderText = "Band"
        bandColumn.ReadOnly = True
        bandColumn.DefaultCellStyle.BackColor = Color.Navy
        bandColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        bandColumn.DataPropertyName = "band"
        DataGridViewSpots.Columns.Add(bandColumn)

        ' Spalte "time"
        Dim timeColumn As New DataGridViewTextBoxColumn()
        timeColumn.Name = "time"
        timeColumn.HeaderText = "Time"
        timeColumn.ReadOnly = True
        timeColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        timeColumn.DefaultCellStyle.BackColor = Color.Navy
        timeColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        timeColumn.DataPropertyName = "time"
        ' Normally replaced by the HH:mm Z text in CellFormatting. This format only shows when
        ' that parse fails.
        timeColumn.DefaultCellStyle.Format = "HH:mm:ss.fff yyyy.MM.dd"
        DataGridViewSpots.Columns.Add(timeColumn)

        ' Spalte "spotter"
        Dim spotterColumn As New DataGridViewTextBoxColumn()
        spotterColumn.Name = "spotter"
        spotterColumn.HeaderText = "Spotter"
        spotterColumn.ReadOnly = True
        spotterColumn.DefaultCellStyle.BackColor = Color.Navy
        spotterColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        spotterColumn.DataPropertyName = "spotter"
        DataGridViewSpots.Columns.Add(spotterColumn)

        ' Spalte "comment"
        Dim commentColumn As New DataGridViewTextBoxColumn()
        commentColumn.Name = "comment"
        commentColumn.HeaderText = "Comment"
        commentColumn.ReadOnly = True
        commentColumn.DefaultCellStyle.BackColor = Color.Navy
        commentColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        commentColumn.DataPropertyName = "comment"
        DataGridViewSpots.Columns.Add(commentColumn)

        ' These hidden columns exist so CellFormatting can read rgbBGColor and rgbFGColor through
        ' Cells by name. Cells(name) throws for a column the grid does not have.
        DataGridViewSpots.Columns.AddRange(New DataGridViewTextBoxColumn() {
            New DataGridViewTextBoxColumn() With {
                .Name = "ownspot",
                .DataPropertyName = "ownspot",
                .Visible = False
            },
            New DataGridViewTextBoxColumn() With {
                .Name = "send2tci",
                .DataPropertyName = "send2tci",
                .Visible = False
            },
            New DataGridViewTextBoxColumn() With {
                .Name = "rgbBGColor",
                .DataPropertyName = "rgbBGColor",
                .Visible = False
            },
            New DataGridViewTextBoxColumn() With {
            .Name = "rgbFGColor",
            .DataPropertyName = "rgbFGColor",
            .Visible = False
            }
        })


        ' Spalte "country"
        Dim countryColumn As New DataGridViewTextBoxColumn()
        countryColumn.Name = "country"
        countryColumn.HeaderText = "Spotter Country"
        countryColumn.ReadOnly = True
        countryColumn.DefaultCellStyle.BackColor = Color.Navy
        countryColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        countryColumn.DataPropertyName = "country"
        countryColumn.Visible = False
        DataGridViewSpots.Columns.Add(countryColumn)

        ' Spalte "continent"
        Dim continentColumn As New DataGridViewTextBoxColumn()
        continentColumn.Name = "continent"
        continentColumn.HeaderText = "Spotter Cont."
        continentColumn.ReadOnly = True
        continentColumn.DefaultCellStyle.BackColor = Color.Navy
        continentColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        continentColumn.DataPropertyName = "continent"
        DataGridViewSpots.Columns.Add(continentColumn)

        ' Spalte "timestamp"
        Dim timestampColumn As New DataGridViewTextBoxColumn()
        timestampColumn.Name = "timestamp"
        timestampColumn.HeaderText = "Timestamp"
        timestampColumn.Visible = False
        timestampColumn.DataPropertyName = "timestamp"
        DataGridViewSpots.Columns.Add(timestampColumn)

        ' Latitude (Visible = False) - aus DB
        Dim latColumn As New DataGridViewTextBoxColumn()
        latColumn.Name = "latitude"
        latColumn.HeaderText = "Lat"
        latColumn.DataPropertyName = "latitude"
        latColumn.Visible = False
        latColumn.DefaultCellStyle.BackColor = Color.Navy
        latColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        DataGridViewSpots.Columns.Add(latColumn)

        ' Longitude (Visible = False)
        Dim lonColumn As New DataGridViewTextBoxColumn()
        lonColumn.Name = "longitude"
        lonColumn.HeaderText = "Lon"
        lonColumn.Visible = False
        lonColumn.DataPropertyName = "longitude"
        lonColumn.DefaultCellStyle.BackColor = Color.Navy
        lonColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        DataGridViewSpots.Columns.Add(lonColumn)

        Dim dxcontinentColumn As New DataGridViewTextBoxColumn()
        dxcontinentColumn.Name = "dxcontinent"
        dxcontinentColumn.HeaderText = "DX Cont."
        dxcontinentColumn.ReadOnly = True
        dxcontinentColumn.Visible = False
        dxcontinentColumn.DefaultCellStyle.BackColor = Color.Navy
        dxcontinentColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        dxcontinentColumn.DataPropertyName = "dxcontinent"
        dxcontinentColumn.Visible = False
        DataGridViewSpots.Columns.Add(dxcontinentColumn)

        ' Spalte "adifstate"
        Dim adifstateColumn As New DataGridViewTextBoxColumn()
        adifstateColumn.Name = "adifstate"
        adifstateColumn.HeaderText = "ADIF Status"
        adifstateColumn.ReadOnly = True
        adifstateColumn.Visible = False
        adifstateColumn.MinimumWidth = 35
        adifstateColumn.FillWeight = 238.1508F
        adifstateColumn.DefaultCellStyle.BackColor = Color.Navy
        adifstateColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        adifstateColumn.DataPropertyName = "adifstate"
        DataGridViewSpots.Columns.Add(adifstateColumn)

        ' Spalte "modegroup"
        Dim modegroupColumn As New DataGridViewTextBoxColumn()
        modegroupColumn.Name = "modegroup"
        modegroupColumn.HeaderText = "mode group"
        modegroupColumn.ReadOnly = True
        modegroupColumn.Visible = False
        modegroupColumn.MinimumWidth = 35
        modegroupColumn.FillWeight = 238.1508F
        modegroupColumn.DefaultCellStyle.BackColor = Color.Navy
        modegroupColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        modegroupColumn.DataPropertyName = "modegroup"
        DataGridViewSpots.Columns.Add(modegroupColumn)

        Dim qsluserColumn As New DataGridViewTextBoxColumn()
        qsluserColumn.Name = "qsluser"
        qsluserColumn.HeaderText = "QSL"
        qsluserColumn.ReadOnly = True
        qsluserColumn.Visible = True
        qsluserColumn.DefaultCellStyle.BackColor = Color.Navy
        qsluserColumn.DefaultCellStyle.ForeColor = Color.Gainsboro
        ' Set the DataPropertyName to the corresponding column name in the DataTable
        qsluserColumn.DataPropertyName = "qsluser"
        DataGridViewSpots.Columns.Add(qsluserColumn)

        ' Dit have higher relevance as the others
        ' https://stackoverflow.com/questions/38966974/setting-column-width-of-datagridviewcolumn
        callsignColumn.MinimumWidth = 90 : callsignColumn.FillWeight = 100
        ' Fill weights are relative shares of spare width and apply only to columns in Fill
        ' auto-size mode. The flag column is set to None, so its weight has no effect.
        dxFlagColumn.FillWeight = 12
        dxcountryColumn.MinimumWidth = 60 : dxcountryColumn.FillWeight = 40
        freqColumn.MinimumWidth = 105 : freqColumn.FillWeight = 40
        modeColumn.MinimumWidth = 20 : modeColumn.FillWeight = 30
        bandColumn.MinimumWidth = 20 : bandColumn.FillWeight = 30
        timeColumn.MinimumWidth = 20 : timeColumn.FillWeight = 30
        spotterColumn.MinimumWidth = 35 : spotterColumn.FillWeight = 100
        commentColumn.MinimumWidth = 35 : commentColumn.FillWeight = 100
        countryColumn.MinimumWidth = 35 : countryColumn.FillWeight = 50
        continentColumn.MinimumWidth = 15 : continentColumn.FillWeight = 30
        dxcontinentColumn.MinimumWidth = 35 : dxcontinentColumn.FillWeight = 30
        qsluserColumn.MinimumWidth = 100 : qsluserColumn.FillWeight = 40

        ' Set the background and foreground color for the column headers
        DataGridViewSpots.ColumnHeadersDefaultCellStyle.BackColor = Color.RoyalBlue
        ' Set the foreground color for the column headers
        DataGridViewSpots.ColumnHeadersDefaultCellStyle.ForeColor = Color.White
        ' Set the font for the column headers
        DataGridViewSpots.ColumnHeadersDefaultCellStyle.Font = New Font("Arial", 8.5F, FontStyle.Bold)
        ' Disable the DataGridView's visual styles
        DataGridViewSpots.EnableHeadersVisualStyles = False

        '// Set Font to DataGrid Spots
        DataGridViewSpots.Columns("comment").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("comment").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("band").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("band").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("mode").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("mode").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("time").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("time").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("spotter").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("spotter").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("country").DefaultCellStyle.Font = New Font("Arial", 8, FontStyle.Regular)
        DataGridViewSpots.Columns("country").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("continent").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("continent").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("dxcountry").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("dxcountry").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        DataGridViewSpots.Columns("qsluser").DefaultCellStyle.Font = New Font("Arial", 9, FontStyle.Regular)
        DataGridViewSpots.Columns("qsluser").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewSpots.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        DataGridViewSpots.ReadOnly = True
        ' A 23px row leaves a 21px-high target for the flag painter.
        DataGridViewSpots.RowTemplate.Height = 23
        ' Clears the current cell so no row starts out highlighted.
        DataGridViewSpots.CurrentCell = Nothing ' Removed the annoying selected line

        sw.Stop()
        Logger.WriteDebug("Form1: InitializeDataGridView() End. Took " & sw.ElapsedMilliseconds & "ms", LogLevel.DebugLevel)
    End Sub

    ' The spots can contain Country information this function decodes the please to give a flag back
    Public Function GetFlagImageForCountry(country As String) As System.Drawing.Image
        ' Created on first use from the startup folder. All three flag lookups share this one
        ' instance.
        If countryFlagResolver Is Nothing Then
            countryFlagResolver = New CountryFlagResolver(Application.StartupPath)
        End If

        Dim img = countryFlagResolver.GetFlagImageForCountry(country)

        ' Only a non-blank country without an image is logged. A blank country returns the
        ' resolver result silently.
        If img Is Nothing AndAlso Not String.IsNullOrWhiteSpace(country) Then
            Dim code = countryFlagResolver.DebugGetFlagCodeForCountry(country)
            Logger.WriteDebug($"Form1.GetFlagImageForCountry(): no image for country='{country}', code='{code}'", LogLevel.Warn)
        End If

        Return img
    End Function

    ' Returns the 50px-high png for the ticker
    Public Function GetTickerFlagImageForCountry(country As String) As System.Drawing.Image
        If countryFlagResolver Is Nothing Then
            countryFlagResolver = New CountryFlagResolver(Application.StartupPath)
        End If

        ' Same lookup, but from the flags-png-50h image set.
        Dim img = countryFlagResolver.GetFlagImageForCountry(country, CountryFlagResolver.TickerFlagResourceFolder)

        If img Is Nothing AndAlso Not String.IsNullOrWhiteSpace(country) Then
            Dim code = countryFlagResolver.DebugGetFlagCodeForCountry(country)
            Logger.WriteDebug($"Form1.GetTickerFlagImageForCountry(): no image for country='{country}', code='{code}'", LogLevel.Warn)
        End If

        Return img
    End Function

    Public Function GetFlagFileNameForCountry(country As String) As String
        If countryFlagResolver Is Nothing Then
            countryFlagResolver = New CountryFlagResolver(Application.StartupPath)
        End If
        Return countryFlagResolver.GetFlagFileNameForCountry(country)
    End Function

    ''' <summary>
    ''' This is triggered with the spotTable is populated with data and control "refresh" is called
    ''' Its main purpose is to add the country flag png behind each country
    ''' and the color code of the spot
    ''' </summary>
    Private Sub DataGridViewSpots_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridViewSpots.CellFormatting

        ' Make sure we are dealing with the spots DGV and not anything else
        ' Check if the formatting is being applied to the "dxfflag" column
        If e.RowIndex >= 0 AndAlso DataGridViewSpots.Columns(e.ColumnIndex).Name = "dxfflag" Then
            ' DBNull and Nothing in dxcountry both become an empty string before the lookup.
            Dim country = DataGridViewSpots.Rows(e.RowIndex).Cells("dxcountry").Value
            Dim sCountry As String = If(country?.ToString(), "")
            ' This runs on every formatting pass of a flag cell, so each repaint asks the resolver
            ' again.
            e.Value = GetFlagImageForCountry(sCountry)
            e.FormattingApplied = True
        End If

        ' Update the color of the aclicked DX
        If e.RowIndex >= 0 AndAlso DataGridViewSpots.Columns(e.ColumnIndex).Name = "dx" Then
            ' Every row must carry an integer here. A DBNull colour cannot be assigned to Integer
            ' and throws.
            Dim rgbBGColor As Integer = DataGridViewSpots.Rows(e.RowIndex).Cells("rgbBGColor").Value
            Dim rgbFGColor As Integer = DataGridViewSpots.Rows(e.RowIndex).Cells("rgbFGColor").Value

            ' Dont change color if it is the spots own color
            If rgbBGColor <> TCISpotColor Then
                ' Rows whose background equals TCISpotColor keep the column defaults of navy and
                ' gainsboro. Any other colour gets black or white text, whichever contrasts.
                e.CellStyle.BackColor = Color.FromArgb(rgbBGColor)
                Dim bgColor As Color = Color.FromArgb(rgbBGColor)
                ' Calculate Luminanz (empfohlen ggü. Average für Wahrnehmung)
                Dim luminance As Double = 0.299 * bgColor.R + 0.587 * bgColor.G + 0.114 * bgColor.B
                ' Perceived brightness on a 0 to 255 scale. Example: orange (255,165,0) gives
                ' about 173, so black text. Navy (0,0,128) gives about 15, so white text.
                If luminance > 128 Then
                    e.CellStyle.ForeColor = Color.Black
                Else
                    e.CellStyle.ForeColor = Color.White
                End If

                e.CellStyle.BackColor = bgColor
            End If
        End If


        ' Überprüfe, ob die Spalte „time“ formatiert wird
        If DataGridViewSpots.Columns(e.ColumnIndex).Name = "time" AndAlso e.Value IsNot Nothing Then
            Dim spotTime As DateTime
            ' Parsed with the current culture. If parsing fails, FormattingApplied stays False and
            ' the column Format is used.
            If DateTime.TryParse(e.Value.ToString(), spotTime) Then
                ' No time zone conversion happens here. The Z is only appended to the text.
                e.Value = spotTime.ToString("HH:mm") & " Z"
                e.FormattingApplied = True
            End If
        End If

    End Sub


    Private Sub DataGridViewSpots_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles DataGridViewSpots.CellPainting

        ' ColumnIndex is checked before Columns() because header cells report -1, which would
        ' throw as an index.
        If e.ColumnIndex >= 0 AndAlso DataGridViewSpots.Columns(e.ColumnIndex).Name = "dxfflag" AndAlso e.RowIndex >= 0 Then
            ' Unterdrücke das Standard-Painting
            e.Handled = True

            ' Standard-Hintergrund + Border zeichnen
            e.PaintBackground(e.ClipBounds, True)
            ' The background is painted with selection allowed, so a selected row still shows its
            ' highlight behind the flag. The border is painted separately because Handled
            ' suppresses all default painting.
            e.Paint(e.ClipBounds, DataGridViewPaintParts.Border)

            ' Das Bild aus dem Cell-Value holen
            Dim img As Image = TryCast(e.Value, Image)
            If img IsNot Nothing Then
                ' --- Zielbereich berechnen (aspect ratio + zentriert) ---
                Dim targetWidth As Integer = Math.Max(1, e.CellBounds.Width - 2)
                Dim targetHeight As Integer = Math.Max(1, e.CellBounds.Height - 2)

                ' Fit the flag into the cell less 1px on each side, keeping its aspect ratio.
                ' Example: a 30x23 cell gives a 28x21 target. A 75x50 flag has aspect 1.5, so 21
                ' high needs 32 wide, which is too wide. It becomes 28x19, drawn 1px from the left
                ' and 2px from the top.
                Dim aspect As Double = img.Width / img.Height
                Dim drawH As Integer = targetHeight
                Dim drawW As Integer = CInt(drawH * aspect)
                If drawW > targetWidth Then
                    drawW = targetWidth
                    drawH = CInt(drawW / aspect)
                End If

                Dim left As Integer = e.CellBounds.Left + (e.CellBounds.Width - drawW) \ 2
                Dim top As Integer = e.CellBounds.Top + (e.CellBounds.Height - drawH) \ 2
                Dim destRect As New Rectangle(left, top, drawW, drawH)

                ' --- NUR ZEICHNEN (kein Scaling, kein Memory-Leak) ---
                e.Graphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                ' The image comes from the cell value, so it is drawn but not disposed here.
                e.Graphics.DrawImage(img, destRect)
            End If

        ElseIf e.ColumnIndex >= 0 AndAlso DataGridViewSpots.Columns(e.ColumnIndex).Name = "freq" AndAlso e.RowIndex >= 0 Then
            ' Double-Buffering ist schon global TRUE, daher dieselbe Logik wie oben:

            e.Handled = True

            ' Standard-Hintergrund
            e.PaintBackground(e.ClipBounds, True)

            ' Frequenz als Double aus Value holen
            Dim freqValue As Double = If(e.Value IsNot Nothing, CDbl(e.Value), 0.0)

            ' Dezimaltrennzeichen aus Ländereinstellung
            Dim separator As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator ' global kultur separator

            ' Zahl romatusieren (immer als "." für die Ausgabe erzwingen)
            Dim formatted As String = freqValue.ToString("#,##0.00", System.Globalization.CultureInfo.InvariantCulture)
            ' Invariant output uses "," for thousands and "." for decimals. After this replace
            ' both are ".", and LastIndexOf below picks the decimal one. Example: 14025.5 gives
            ' "14,025.50", then "14.025.50". With a "," culture separator the result is
            ' "14.025,50", padded to ten characters as " 14.025,50".
            formatted = formatted.Replace(",", ".")

            Dim pos As Integer = formatted.LastIndexOf(".")

            ' Lanhdersperartor in String ersetzen
            If pos >= 0 Then
                Dim PreDecimalString As String = formatted.Substring(0, pos)
                Dim Decimalstring As String = formatted.Substring(pos + 1)
                formatted = PreDecimalString & separator & Decimalstring
            End If

            ' Formatiere die Frequenz alubenerecht
            formatted = formatted.PadLeft(10)

            Using sf As New StringFormat()
                sf.Alignment = StringAlignment.Near
                sf.LineAlignment = StringAlignment.Center

                Using textBrush As New SolidBrush(e.CellStyle.ForeColor)
                    ' Consolas is monospaced, so the left padding lines the digits up across rows
                    ' while the text is at most ten characters. PadLeft never cuts longer text.
                    Using font As New Font("Consolas", e.CellStyle.Font.Size, e.CellStyle.Font.Style)
                        ' Text-Position berechnen
                        Dim moveTextPointer As New RectangleF(
                    e.CellBounds.Left + 5,
                    e.CellBounds.Top + (e.CellBounds.Height - e.Graphics.MeasureString(formatted, font).Height) / 2,
                    e.CellBounds.Width,
                    e.CellBounds.Height)

                        ' Text zeichnen
                        e.Graphics.DrawString(formatted, font, textBrush, moveTextPointer, sf)
                    End Using
                End Using
            End Using

        ElseIf e.ColumnIndex = DataGridViewSpots.Columns("dx").Index AndAlso e.RowIndex >= 0 Then
            ' --- Custom painting für die „dx“-Zelle zur Laufzeit ---
            Dim dxCellStyleBack As Color = e.CellStyle.BackColor
            ' The dxcountry cell is the reference. If dx has the same background, CellFormatting
            ' left it alone and the default painting is used.
            Dim dxCountryStyleBack As Color = DataGridViewSpots.Rows(e.RowIndex).
                                                      Cells(DataGridViewSpots.Columns("dxcountry").Index).
                                                      InheritedStyle.BackColor

            ' Compare the ARGB values, not the Color structs. Color equality also compares names,
            ' so Navy and the same value built with FromArgb would count as different.
            If dxCellStyleBack.ToArgb() = dxCountryStyleBack.ToArgb() Then
                ' Der 'dx' Hilnergrund soll identsch zum dxflag. und dxcountry Hintergrund sein
                e.Handled = False
            Else
                ' Do not change cell color if selected
                If DataGridViewSpots.Rows(e.RowIndex).Selected Then
                    If e.RowIndex >= 0 AndAlso e.ColumnIndex = DataGridViewSpots.Columns("dx").Index Then
                        ' Only a selected row with a coloured dx cell is painted by hand, so the
                        ' spot colour replaces the selection highlight. Unselected rows fall
                        ' through to default painting with the CellFormatting colours.
                        e.Handled = True

                        ' 1. Draw Hintergrund direkt aus dem CellStyle (immer akkurat)
                        Using backBrush As New SolidBrush(dxCellStyleBack)
                            e.Graphics.FillRectangle(backBrush, e.CellBounds)
                        End Using

                        ' 2. Vordergrundfarbe anhand der Cell-Farbe bestimmen:
                        Dim luminance As Double = 0.299 * dxCellStyleBack.R +
                                              0.587 * dxCellStyleBack.G +
                                              0.114 * dxCellStyleBack.B
                        ' Same 128 threshold as CellFormatting, so the text colour is the same
                        ' whether the row is selected or not.
                        Dim forecolor As Color = If(luminance > 128, Color.Black, Color.White)

                        ' 3. Text zeichnen (Callsign):
                        Dim text As String = If(e.Value, "").ToString()
                        Using fgBrush As New SolidBrush(forecolor), dxSf As New StringFormat() With {
                            .Alignment = StringAlignment.Near,
                            .LineAlignment = StringAlignment.Center
                        }
                            ' Du kannst hier am besten denselben Font verwenden, der im CellStyle steht:
                            e.Graphics.DrawString(text, e.CellStyle.Font, fgBrush, e.CellBounds, dxSf)
                        End Using
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub DataGridViewCluster_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles DataGridViewCluster.CellFormatting

        ' Any exception is swallowed and the cell keeps its default style. Examples are a header
        ' row index of -1 or a Null Status value.
        Try
            ' NameOf yields the field names "StatusTxt" and "Status", so the grid column names
            ' must equal these field names.
            If DataGridViewCluster.Columns(e.ColumnIndex).Name = NameOf(StatusTxt) Then
                ' Status is compared as text. Values other than 0, 1 and 2 leave the fore colour
                ' unchanged, and the selection fore colour below then copies it.
                Select Case DataGridViewCluster.Rows(e.RowIndex).Cells(NameOf(Status)).Value.ToString
                    Case "0"
                        e.CellStyle.ForeColor = Color.Gray
                    Case "1"  ' connected
                        e.CellStyle.ForeColor = Color.Lime
                    Case "2" ' reconnecting
                        e.CellStyle.ForeColor = Color.OrangeRed
                End Select
                ' Look nicer than with divverent foreground and background colors
                e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
