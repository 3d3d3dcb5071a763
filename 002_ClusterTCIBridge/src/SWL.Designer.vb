<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SWL
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SWL))
        Me.LblSpots = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnClearFilters = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.tbSearch = New System.Windows.Forms.TextBox()
        Me.cbFilterTuneFreq = New System.Windows.Forms.CheckBox()
        Me.lblFreqA = New System.Windows.Forms.Label()
        Me.cbOnAir = New System.Windows.Forms.CheckBox()
        Me.cbOnTop = New System.Windows.Forms.CheckBox()
        Me.lblFreqB = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblSpotsLastSent = New System.Windows.Forms.Label()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.cbBConly = New System.Windows.Forms.CheckBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.lblNoResults = New System.Windows.Forms.Label()
        Me.cbAutostart = New System.Windows.Forms.CheckBox()
        Me.cbFilterBand = New System.Windows.Forms.CheckBox()
        Me.cbBand = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblVFOA = New System.Windows.Forms.Label()
        Me.lblVFOB = New System.Windows.Forms.Label()
        Me.cbStepSize = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LblSpots
        '
        Me.LblSpots.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblSpots.AutoSize = True
        Me.LblSpots.BackColor = System.Drawing.Color.Transparent
        Me.LblSpots.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSpots.ForeColor = System.Drawing.Color.Gold
        Me.LblSpots.Location = New System.Drawing.Point(736, 26)
        Me.LblSpots.Name = "LblSpots"
        Me.LblSpots.Size = New System.Drawing.Size(57, 18)
        Me.LblSpots.TabIndex = 2
        Me.LblSpots.Text = "Label1"
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label2.Location = New System.Drawing.Point(665, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(62, 18)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Stations"
        '
        'btnClearFilters
        '
        Me.btnClearFilters.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClearFilters.BackColor = System.Drawing.Color.Black
        Me.btnClearFilters.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClearFilters.ForeColor = System.Drawing.Color.Gold
        Me.btnClearFilters.Location = New System.Drawing.Point(582, 5)
        Me.btnClearFilters.Name = "btnClearFilters"
        Me.btnClearFilters.Size = New System.Drawing.Size(72, 23)
        Me.btnClearFilters.TabIndex = 4
        Me.btnClearFilters.Text = "clear filters"
        Me.btnClearFilters.UseVisualStyleBackColor = False
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.DarkSlateGray
        Me.DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Olive
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.Color.Gold
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.DarkSlateGray
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle8
        Me.DataGridView1.GridColor = System.Drawing.Color.Olive
        Me.DataGridView1.Location = New System.Drawing.Point(0, 140)
        Me.DataGridView1.Name = "DataGridView1"
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.ControlDarkDark
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.OldLace
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.DataGridView1.Size = New System.Drawing.Size(800, 278)
        Me.DataGridView1.TabIndex = 5
        '
        'tbSearch
        '
        Me.tbSearch.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbSearch.Location = New System.Drawing.Point(437, 6)
        Me.tbSearch.Name = "tbSearch"
        Me.tbSearch.Size = New System.Drawing.Size(113, 23)
        Me.tbSearch.TabIndex = 7
        '
        'cbFilterTuneFreq
        '
        Me.cbFilterTuneFreq.AutoSize = True
        Me.cbFilterTuneFreq.BackColor = System.Drawing.Color.Transparent
        Me.cbFilterTuneFreq.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbFilterTuneFreq.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbFilterTuneFreq.Location = New System.Drawing.Point(129, 6)
        Me.cbFilterTuneFreq.Name = "cbFilterTuneFreq"
        Me.cbFilterTuneFreq.Size = New System.Drawing.Size(115, 17)
        Me.cbFilterTuneFreq.TabIndex = 9
        Me.cbFilterTuneFreq.Text = "Filter by Frequency"
        Me.cbFilterTuneFreq.UseVisualStyleBackColor = False
        '
        'lblFreqA
        '
        Me.lblFreqA.BackColor = System.Drawing.Color.Gray
        Me.lblFreqA.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFreqA.Font = New System.Drawing.Font("Calibri", 13.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFreqA.ForeColor = System.Drawing.Color.DarkGoldenrod
        Me.lblFreqA.Location = New System.Drawing.Point(242, 5)
        Me.lblFreqA.Name = "lblFreqA"
        Me.lblFreqA.Size = New System.Drawing.Size(162, 30)
        Me.lblFreqA.TabIndex = 10
        Me.lblFreqA.Text = "0"
        Me.lblFreqA.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFreqA.UseCompatibleTextRendering = True
        '
        'cbOnAir
        '
        Me.cbOnAir.AutoSize = True
        Me.cbOnAir.BackColor = System.Drawing.Color.Transparent
        Me.cbOnAir.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbOnAir.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbOnAir.Location = New System.Drawing.Point(7, 6)
        Me.cbOnAir.Name = "cbOnAir"
        Me.cbOnAir.Size = New System.Drawing.Size(102, 17)
        Me.cbOnAir.TabIndex = 11
        Me.cbOnAir.Text = "show only on air"
        Me.cbOnAir.UseVisualStyleBackColor = False
        '
        'cbOnTop
        '
        Me.cbOnTop.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbOnTop.AutoSize = True
        Me.cbOnTop.BackColor = System.Drawing.Color.Transparent
        Me.cbOnTop.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbOnTop.Location = New System.Drawing.Point(737, 5)
        Me.cbOnTop.Name = "cbOnTop"
        Me.cbOnTop.Size = New System.Drawing.Size(56, 17)
        Me.cbOnTop.TabIndex = 12
        Me.cbOnTop.Text = "on top"
        Me.cbOnTop.UseVisualStyleBackColor = False
        '
        'lblFreqB
        '
        Me.lblFreqB.BackColor = System.Drawing.Color.Gray
        Me.lblFreqB.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFreqB.Font = New System.Drawing.Font("Calibri", 13.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFreqB.ForeColor = System.Drawing.Color.DarkGoldenrod
        Me.lblFreqB.Location = New System.Drawing.Point(242, 40)
        Me.lblFreqB.Name = "lblFreqB"
        Me.lblFreqB.Size = New System.Drawing.Size(162, 30)
        Me.lblFreqB.TabIndex = 14
        Me.lblFreqB.Text = "0"
        Me.lblFreqB.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblFreqB.UseCompatibleTextRendering = True
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.ForeColor = System.Drawing.Color.Orange
        Me.Label3.Location = New System.Drawing.Point(562, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(79, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Spots last sent:"
        '
        'lblSpotsLastSent
        '
        Me.lblSpotsLastSent.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSpotsLastSent.AutoSize = True
        Me.lblSpotsLastSent.BackColor = System.Drawing.Color.Transparent
        Me.lblSpotsLastSent.ForeColor = System.Drawing.Color.Orange
        Me.lblSpotsLastSent.Location = New System.Drawing.Point(635, 50)
        Me.lblSpotsLastSent.Name = "lblSpotsLastSent"
        Me.lblSpotsLastSent.Size = New System.Drawing.Size(22, 13)
        Me.lblSpotsLastSent.TabIndex = 16
        Me.lblSpotsLastSent.Text = "- - -"
        '
        'lblSearch
        '
        Me.lblSearch.AutoSize = True
        Me.lblSearch.BackColor = System.Drawing.Color.Transparent
        Me.lblSearch.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblSearch.Location = New System.Drawing.Point(437, 28)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(39, 13)
        Me.lblSearch.TabIndex = 17
        Me.lblSearch.Text = "search"
        '
        'cbBConly
        '
        Me.cbBConly.AutoSize = True
        Me.cbBConly.BackColor = System.Drawing.Color.Transparent
        Me.cbBConly.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbBConly.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbBConly.Location = New System.Drawing.Point(7, 28)
        Me.cbBConly.Name = "cbBConly"
        Me.cbBConly.Size = New System.Drawing.Size(122, 17)
        Me.cbBConly.TabIndex = 18
        Me.cbBConly.Text = "show only BC bands"
        Me.cbBConly.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(548, 5)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(16, 24)
        Me.Button1.TabIndex = 19
        Me.Button1.Text = "x"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'lblNoResults
        '
        Me.lblNoResults.AutoSize = True
        Me.lblNoResults.BackColor = System.Drawing.Color.DarkSlateGray
        Me.lblNoResults.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoResults.ForeColor = System.Drawing.Color.Salmon
        Me.lblNoResults.Location = New System.Drawing.Point(2, 141)
        Me.lblNoResults.Name = "lblNoResults"
        Me.lblNoResults.Size = New System.Drawing.Size(171, 17)
        Me.lblNoResults.TabIndex = 20
        Me.lblNoResults.Text = "no results for current filter"
        Me.lblNoResults.Visible = False
        '
        'cbAutostart
        '
        Me.cbAutostart.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbAutostart.AutoSize = True
        Me.cbAutostart.BackColor = System.Drawing.Color.Transparent
        Me.cbAutostart.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbAutostart.Location = New System.Drawing.Point(664, 5)
        Me.cbAutostart.Name = "cbAutostart"
        Me.cbAutostart.Size = New System.Drawing.Size(67, 17)
        Me.cbAutostart.TabIndex = 21
        Me.cbAutostart.Text = "autostart"
        Me.cbAutostart.UseVisualStyleBackColor = False
        '
        'cbFilterBand
        '
        Me.cbFilterBand.AutoSize = True
        Me.cbFilterBand.BackColor = System.Drawing.Color.Transparent
        Me.cbFilterBand.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbFilterBand.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbFilterBand.Location = New System.Drawing.Point(129, 28)
        Me.cbFilterBand.Name = "cbFilterBand"
        Me.cbFilterBand.Size = New System.Drawing.Size(90, 17)
        Me.cbFilterBand.TabIndex = 22
        Me.cbFilterBand.Text = "Filter by Band"
        Me.cbFilterBand.UseVisualStyleBackColor = False
        '
        'cbBand
        '
        Me.cbBand.BackColor = System.Drawing.Color.DarkSlateGray
        Me.cbBand.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbBand.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbBand.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbBand.FormattingEnabled = True
        Me.cbBand.Location = New System.Drawing.Point(7, 49)
        Me.cbBand.Name = "cbBand"
        Me.cbBand.Size = New System.Drawing.Size(140, 23)
        Me.cbBand.TabIndex = 23
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Calibri", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.DarkGoldenrod
        Me.Label1.Location = New System.Drawing.Point(404, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(28, 22)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "kHz"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.UseCompatibleTextRendering = True
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Calibri", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.DarkGoldenrod
        Me.Label4.Location = New System.Drawing.Point(404, 48)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(28, 22)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "kHz"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label4.UseCompatibleTextRendering = True
        '
        'lblVFOA
        '
        Me.lblVFOA.AutoSize = True
        Me.lblVFOA.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblVFOA.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVFOA.ForeColor = System.Drawing.Color.DarkGoldenrod
        Me.lblVFOA.Location = New System.Drawing.Point(242, 6)
        Me.lblVFOA.Name = "lblVFOA"
        Me.lblVFOA.Size = New System.Drawing.Size(33, 15)
        Me.lblVFOA.TabIndex = 26
        Me.lblVFOA.Text = "Label5"
        Me.lblVFOA.UseCompatibleTextRendering = True
        '
        'lblVFOB
        '
        Me.lblVFOB.AutoSize = True
        Me.lblVFOB.BackColor = System.Drawing.Color.WhiteSmoke
        Me.lblVFOB.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVFOB.ForeColor = System.Drawing.Color.DarkGoldenrod
        Me.lblVFOB.Location = New System.Drawing.Point(242, 41)
        Me.lblVFOB.Name = "lblVFOB"
        Me.lblVFOB.Size = New System.Drawing.Size(33, 15)
        Me.lblVFOB.TabIndex = 27
        Me.lblVFOB.Text = "Label5"
        Me.lblVFOB.UseCompatibleTextRendering = True
        '
        'cbStepSize
        '
        Me.cbStepSize.BackColor = System.Drawing.Color.DarkSlateGray
        Me.cbStepSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbStepSize.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbStepSize.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbStepSize.FormattingEnabled = True
        Me.cbStepSize.Location = New System.Drawing.Point(464, 46)
        Me.cbStepSize.Name = "cbStepSize"
        Me.cbStepSize.Size = New System.Drawing.Size(82, 23)
        Me.cbStepSize.TabIndex = 28
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label5.Location = New System.Drawing.Point(435, 53)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(29, 13)
        Me.Label5.TabIndex = 29
        Me.Label5.Text = "Step"
        '
        'SWL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.DarkSlateGray
        Me.ClientSize = New System.Drawing.Size(799, 418)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cbStepSize)
        Me.Controls.Add(Me.lblVFOB)
        Me.Controls.Add(Me.lblVFOA)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cbBand)
        Me.Controls.Add(Me.cbFilterBand)
        Me.Controls.Add(Me.cbAutostart)
        Me.Controls.Add(Me.lblNoResults)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cbBConly)
        Me.Controls.Add(Me.lblSearch)
        Me.Controls.Add(Me.lblSpotsLastSent)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.lblFreqB)
        Me.Controls.Add(Me.cbOnTop)
        Me.Controls.Add(Me.cbOnAir)
        Me.Controls.Add(Me.lblFreqA)
        Me.Controls.Add(Me.cbFilterTuneFreq)
        Me.Controls.Add(Me.tbSearch)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.btnClearFilters)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.LblSpots)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.Color.Black
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(800, 180)
        Me.Name = "SWL"
        Me.Text = "SWL"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents LblSpots As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnClearFilters As System.Windows.Forms.Button
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents tbSearch As System.Windows.Forms.TextBox
    Friend WithEvents cbFilterTuneFreq As System.Windows.Forms.CheckBox
    Friend WithEvents lblFreqA As System.Windows.Forms.Label
    Friend WithEvents cbOnAir As System.Windows.Forms.CheckBox
    Friend WithEvents cbOnTop As Windows.Forms.CheckBox
    Friend WithEvents lblFreqB As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblSpotsLastSent As System.Windows.Forms.Label
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents cbBConly As System.Windows.Forms.CheckBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents lblNoResults As System.Windows.Forms.Label
    Friend WithEvents cbAutostart As System.Windows.Forms.CheckBox
    Friend WithEvents cbFilterBand As System.Windows.Forms.CheckBox
    Friend WithEvents cbBand As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblVFOA As System.Windows.Forms.Label
    Friend WithEvents lblVFOB As System.Windows.Forms.Label
    Friend WithEvents cbStepSize As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Private WithEvents searchTimer As System.Windows.Forms.Timer
End Class
