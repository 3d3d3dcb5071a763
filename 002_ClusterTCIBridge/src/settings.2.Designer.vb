Partial Public Class settings
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist nur mit dem Windows Form-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart2()
        Label15.Text = "IP/hostname"
        '
        'cbWebEnabled
        '
        cbWebEnabled.AutoSize = True
        cbWebEnabled.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebEnabled.ForeColor = System.Drawing.Color.Gainsboro
        cbWebEnabled.Location = New System.Drawing.Point(24, 30)
        cbWebEnabled.Name = "cbWebEnabled"
        cbWebEnabled.Size = New System.Drawing.Size(134, 20)
        cbWebEnabled.TabIndex = 176
        cbWebEnabled.Text = "enable webserver"
        cbWebEnabled.UseVisualStyleBackColor = True
        '
        'FlowLayoutPanelGreyline
        '
        FlowLayoutPanelGreyline.AutoSize = True
        FlowLayoutPanelGreyline.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        FlowLayoutPanelGreyline.Controls.Add(Me.cbWebGreyline)
        FlowLayoutPanelGreyline.Controls.Add(Me.cbWebTwilightLines)
        FlowLayoutPanelGreyline.Controls.Add(Me.cbWebGreylineLegend)
        FlowLayoutPanelGreyline.Location = New System.Drawing.Point(3, 3)
        FlowLayoutPanelGreyline.Margin = New System.Windows.Forms.Padding(3, 3, 0, 0)
        FlowLayoutPanelGreyline.Name = "FlowLayoutPanelGreyline"
        FlowLayoutPanelGreyline.Size = New System.Drawing.Size(210, 20)
        FlowLayoutPanelGreyline.TabIndex = 224
        FlowLayoutPanelGreyline.WrapContents = False
        '
        'cbWebGreyline
        '
        cbWebGreyline.AutoSize = True
        cbWebGreyline.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebGreyline.ForeColor = System.Drawing.Color.Gainsboro
        cbWebGreyline.Location = New System.Drawing.Point(0, 0)
        cbWebGreyline.Margin = New System.Windows.Forms.Padding(0, 0, 4, 0)
        cbWebGreyline.Name = "cbWebGreyline"
        cbWebGreyline.Size = New System.Drawing.Size(67, 17)
        cbWebGreyline.TabIndex = 177
        cbWebGreyline.Text = "Greyline"
        cbWebGreyline.UseVisualStyleBackColor = True
        '
        'cbWebTwilightLines
        '
        cbWebTwilightLines.AutoSize = True
        cbWebTwilightLines.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebTwilightLines.ForeColor = System.Drawing.Color.Gainsboro
        cbWebTwilightLines.Location = New System.Drawing.Point(71, 0)
        cbWebTwilightLines.Margin = New System.Windows.Forms.Padding(0, 0, 4, 0)
        cbWebTwilightLines.Name = "cbWebTwilightLines"
        cbWebTwilightLines.Size = New System.Drawing.Size(51, 17)
        cbWebTwilightLines.TabIndex = 225
        cbWebTwilightLines.Text = "Lines"
        cbWebTwilightLines.UseVisualStyleBackColor = True
        '
        'cbWebGreylineLegend
        '
        cbWebGreylineLegend.AutoSize = True
        cbWebGreylineLegend.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebGreylineLegend.ForeColor = System.Drawing.Color.Gainsboro
        cbWebGreylineLegend.Location = New System.Drawing.Point(126, 0)
        cbWebGreylineLegend.Margin = New System.Windows.Forms.Padding(0)
        cbWebGreylineLegend.Name = "cbWebGreylineLegend"
        cbWebGreylineLegend.Size = New System.Drawing.Size(62, 17)
        cbWebGreylineLegend.TabIndex = 226
        cbWebGreylineLegend.Text = "Legend"
        cbWebGreylineLegend.UseVisualStyleBackColor = True
        '
        'cbWebSpots
        '
        cbWebSpots.AutoSize = True
        cbWebSpots.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebSpots.ForeColor = System.Drawing.Color.Gainsboro
        cbWebSpots.Location = New System.Drawing.Point(3, 29)
        cbWebSpots.Name = "cbWebSpots"
        cbWebSpots.Size = New System.Drawing.Size(101, 20)
        cbWebSpots.TabIndex = 178
        cbWebSpots.Text = "render spots"
        cbWebSpots.UseVisualStyleBackColor = True
        '
        'comboWebMap
        '
        comboWebMap.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        comboWebMap.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        comboWebMap.FormattingEnabled = True
        comboWebMap.Location = New System.Drawing.Point(235, 115)
        comboWebMap.Name = "comboWebMap"
        comboWebMap.Size = New System.Drawing.Size(171, 24)
        comboWebMap.TabIndex = 179
        '
        'Label16
        '
        Label16.AutoSize = True
        Label16.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label16.ForeColor = System.Drawing.Color.Gainsboro
        Label16.Location = New System.Drawing.Point(3, 112)
        Label16.Name = "Label16"
        Label16.Size = New System.Drawing.Size(34, 16)
        Label16.TabIndex = 180
        Label16.Text = "Map"
        '
        'Label17
        '
        Label17.AutoSize = True
        Label17.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Label17.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label17.ForeColor = System.Drawing.Color.PaleTurquoise
        Label17.Location = New System.Drawing.Point(165, 31)
        Label17.Name = "Label17"
        Label17.Size = New System.Drawing.Size(12, 18)
        Label17.TabIndex = 181
        Label17.Text = "i"
        '
        'Label18
        '
        Label18.AutoSize = True
        Label18.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label18.ForeColor = System.Drawing.Color.Gainsboro
        Label18.Location = New System.Drawing.Point(12, 28)
        Label18.Name = "Label18"
        Label18.Size = New System.Drawing.Size(76, 16)
        Label18.TabIndex = 182
        Label18.Text = "Grid locator"
        '
        'tbLocator
        '
        tbLocator.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        tbLocator.ForeColor = System.Drawing.Color.Black
        tbLocator.Location = New System.Drawing.Point(95, 23)
        tbLocator.Name = "tbLocator"
        tbLocator.Size = New System.Drawing.Size(105, 24)
        tbLocator.TabIndex = 183
        '
        'GbPstRot
        '
        GbPstRot.Controls.Add(Me.numPSTPort)
        GbPstRot.Controls.Add(Me.cbAZAutosend)
        GbPstRot.Controls.Add(Me.tbPSTIP)
        GbPstRot.Controls.Add(Me.Label19)
        GbPstRot.Controls.Add(Me.Label20)
        GbPstRot.Controls.Add(Me.cbEnablePST)

        GbPstRot.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GbPstRot.ForeColor = System.Drawing.Color.Wheat
        GbPstRot.Location = New System.Drawing.Point(319, 15)
        GbPstRot.Name = "GbPstRot"
        GbPstRot.Size = New System.Drawing.Size(244, 131)
        GbPstRot.TabIndex = 184
        GbPstRot.TabStop = False
        GbPstRot.Text = "PST-Rotator send"
        '
        'numPSTPort
        '
        numPSTPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        numPSTPort.Location = New System.Drawing.Point(79, 68)
        numPSTPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        numPSTPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numPSTPort.Name = "numPSTPort"
        numPSTPort.Size = New System.Drawing.Size(100, 23)
        numPSTPort.TabIndex = 197
        numPSTPort.Value = New Decimal(New Integer() {12000, 0, 0, 0})
        '
        'cbAZAutosend
        '
        cbAZAutosend.AutoSize = True
        cbAZAutosend.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbAZAutosend.ForeColor = System.Drawing.Color.Gainsboro
        cbAZAutosend.Location = New System.Drawing.Point(21, 99)
        cbAZAutosend.Name = "cbAZAutosend"
        cbAZAutosend.Size = New System.Drawing.Size(212, 17)
        cbAZAutosend.TabIndex = 152
        cbAZAutosend.Text = "send AZ to PST-Rotator on doubleclick"
        cbAZAutosend.UseVisualStyleBackColor = True
        '
        'tbPSTIP
        '
        tbPSTIP.ForeColor = System.Drawing.Color.Black
        tbPSTIP.Location = New System.Drawing.Point(79, 42)
        tbPSTIP.Name = "tbPSTIP"
        tbPSTIP.Size = New System.Drawing.Size(100, 23)
        tbPSTIP.TabIndex = 150
        tbPSTIP.Text = "127.0.0.1"
        '
        'Label19
        '
        Label19.AutoSize = True
        Label19.ForeColor = System.Drawing.Color.Gainsboro
        Label19.Location = New System.Drawing.Point(20, 70)
        Label19.Name = "Label19"
        Label19.Size = New System.Drawing.Size(34, 17)
        Label19.TabIndex = 140
        Label19.Text = "Port"
        '
        'Label20
        '
        Label20.AutoSize = True
        Label20.ForeColor = System.Drawing.Color.Gainsboro
        Label20.Location = New System.Drawing.Point(20, 45)
        Label20.Name = "Label20"
        Label20.Size = New System.Drawing.Size(20, 17)
        Label20.TabIndex = 149
        Label20.Text = "IP"
        '
        'cbEnablePST
        '
        cbEnablePST.AutoSize = True
        cbEnablePST.ForeColor = System.Drawing.Color.Gainsboro
        cbEnablePST.Location = New System.Drawing.Point(10, 19)
        cbEnablePST.Name = "cbEnablePST"
        cbEnablePST.Size = New System.Drawing.Size(153, 21)
        cbEnablePST.TabIndex = 148
        cbEnablePST.Text = "enable PST-Rotator"
        cbEnablePST.UseVisualStyleBackColor = True
        '
        'cbWebBeam
        '
        cbWebBeam.AutoSize = True
        cbWebBeam.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebBeam.ForeColor = System.Drawing.Color.Gainsboro
        cbWebBeam.Location = New System.Drawing.Point(3, 55)
        cbWebBeam.Name = "cbWebBeam"
        cbWebBeam.Size = New System.Drawing.Size(103, 20)
        cbWebBeam.TabIndex = 195
        cbWebBeam.Text = "render beam"
        cbWebBeam.UseVisualStyleBackColor = True
        '
        'cbWebISS
        '
        cbWebISS.AutoSize = True
        cbWebISS.BackColor = System.Drawing.Color.DarkGray
        cbWebISS.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebISS.ForeColor = System.Drawing.Color.Gainsboro
        cbWebISS.Location = New System.Drawing.Point(235, 55)
        cbWebISS.Name = "cbWebISS"
        cbWebISS.Size = New System.Drawing.Size(89, 20)
        cbWebISS.TabIndex = 192
        cbWebISS.Text = "render ISS"
        cbWebISS.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Button1.BackColor = System.Drawing.Color.DimGray
        Button1.FlatAppearance.BorderSize = 0
        Button1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Button1.ForeColor = System.Drawing.Color.Gainsboro
        Button1.Location = New System.Drawing.Point(45, 410)
        Button1.Margin = New System.Windows.Forms.Padding(0)
        Button1.Name = "Button1"
        Button1.Size = New System.Drawing.Size(141, 23)
        Button1.TabIndex = 191
        Button1.Text = "generate && copy url"
        Button1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Button1.UseVisualStyleBackColor = False
        '
        'tbWeburl
        '
        tbWeburl.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        tbWeburl.Location = New System.Drawing.Point(45, 436)
        tbWeburl.Name = "tbWeburl"
        tbWeburl.Size = New System.Drawing.Size(1366, 22)
        tbWeburl.TabIndex = 190
        '
        'nupWebZoom
        '
        nupWebZoom.DecimalPlaces = 1
        nupWebZoom.Enabled = False
        nupWebZoom.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        nupWebZoom.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        nupWebZoom.Location = New System.Drawing.Point(235, 145)
        nupWebZoom.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        nupWebZoom.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        nupWebZoom.Name = "nupWebZoom"
        nupWebZoom.Size = New System.Drawing.Size(60, 22)
        nupWebZoom.TabIndex = 189
        nupWebZoom.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label6
        '
        Label6.AutoSize = True
        Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label6.ForeColor = System.Drawing.Color.Gainsboro
        Label6.Location = New System.Drawing.Point(3, 142)
        Label6.Name = "Label6"
        Label6.Size = New System.Drawing.Size(42, 16)
        Label6.TabIndex = 186
        Label6.Text = "Zoom"
        '
        'Label5
        '
        Label5.AutoSize = True
        Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label5.ForeColor = System.Drawing.Color.Gainsboro
        Label5.Location = New System.Drawing.Point(3, 95)
        Label5.Name = "Label5"
        Label5.Size = New System.Drawing.Size(29, 16)
        Label5.TabIndex = 185
        Label5.Text = "Lon"
        '
        'Label3
        '
        Label3.AutoSize = True
        Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label3.ForeColor = System.Drawing.Color.Gainsboro
        Label3.Location = New System.Drawing.Point(3, 78)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(25, 16)
        Label3.TabIndex = 184
        Label3.Text = "Lat"
        '
        'cbWebBlobs
        '
        cbWebBlobs.AutoSize = True
        cbWebBlobs.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebBlobs.ForeColor = System.Drawing.Color.Gainsboro
        cbWebBlobs.Location = New System.Drawing.Point(235, 3)
        cbWebBlobs.Name = "cbWebBlobs"
        cbWebBlobs.Size = New System.Drawing.Size(156, 20)
        cbWebBlobs.TabIndex = 183
        cbWebBlobs.Text = "render spots as blobs"
        cbWebBlobs.UseVisualStyleBackColor = True
        '
        'cbWebHires
        '
        cbWebHires.AutoSize = True
        cbWebHires.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbWebHires.ForeColor = System.Drawing.Color.Gainsboro
        cbWebHires.Location = New System.Drawing.Point(235, 29)
        cbWebHires.Name = "cbWebHires"
        cbWebHires.Size = New System.Drawing.Size(97, 20)
        cbWebHires.TabIndex = 182
        cbWebHires.Text = "render hires"
        cbWebHires.UseVisualStyleBackColor = True
        '
        'cbHideStartup
        '
        cbHideStartup.AutoSize = True
        cbHideStartup.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbHideStartup.ForeColor = System.Drawing.Color.Gainsboro
        cbHideStartup.Location = New System.Drawing.Point(16, 51)
        cbHideStartup.Name = "cbHideStartup"
        cbHideStartup.Size = New System.Drawing.Size(113, 20)
        cbHideStartup.TabIndex = 191
        cbHideStartup.Text = "hide on startup"
        cbHideStartup.UseVisualStyleBackColor = True
        '
        'cbHideRaw
        '
        cbHideRaw.AutoSize = True
        cbHideRaw.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbHideRaw.ForeColor = System.Drawing.Color.Gainsboro
        cbHideRaw.Location = New System.Drawing.Point(16, 69)
        cbHideRaw.Name = "cbHideRaw"
        cbHideRaw.Size = New System.Drawing.Size(101, 20)
        cbHideRaw.TabIndex = 190
        cbHideRaw.Text = "hide raw box"
        cbHideRaw.UseVisualStyleBackColor = True
        '
        'cbHideTelnet
        '
        cbHideTelnet.AutoSize = True
        cbHideTelnet.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbHideTelnet.ForeColor = System.Drawing.Color.Gainsboro
        cbHideTelnet.Location = New System.Drawing.Point(16, 49)
        cbHideTelnet.Name = "cbHideTelnet"
        cbHideTelnet.Size = New System.Drawing.Size(118, 20)
        cbHideTelnet.TabIndex = 189
        cbHideTelnet.Text = "hide Telnet box"
        cbHideTelnet.UseVisualStyleBackColor = True
        '
        'cbHideTCI
        '
        cbHideTCI.AutoSize = True
        cbHideTCI.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbHideTCI.ForeColor = System.Drawing.Color.Gainsboro
        cbHideTCI.Location = New System.Drawing.Point(16, 29)
        cbHideTCI.Name = "cbHideTCI"
        cbHideTCI.Size = New System.Drawing.Size(117, 20)
        cbHideTCI.TabIndex = 188
        cbHideTCI.Text = "hide Radio box"
        cbHideTCI.UseVisualStyleBackColor = True
        '
        'cbClearOnBandChange
        '
        cbClearOnBandChange.AutoSize = True
        cbClearOnBandChange.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbClearOnBandChange.ForeColor = System.Drawing.Color.Gainsboro
        cbClearOnBandChange.Location = New System.Drawing.Point(18, 88)
        cbClearOnBandChange.Name = "cbClearOnBandChange"
        cbClearOnBandChange.Size = New System.Drawing.Size(192, 20)
        cbClearOnBandChange.TabIndex = 186
        cbClearOnBandChange.Text = "clear spots on band change"
        cbClearOnBandChange.UseVisualStyleBackColor = True
        '
        'cbShowOnlyCurrentBand
        '
        cbShowOnlyCurrentBand.AutoSize = True
        cbShowOnlyCurrentBand.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbShowOnlyCurrentBand.ForeColor = System.Drawing.Color.Gainsboro
        cbShowOnlyCurrentBand.Location = New System.Drawing.Point(18, 68)
        cbShowOnlyCurrentBand.Name = "cbShowOnlyCurrentBand"
        cbShowOnlyCurrentBand.Size = New System.Drawing.Size(229, 20)
        cbShowOnlyCurrentBand.TabIndex = 184
        cbShowOnlyCurrentBand.Text = "show only Spots from current band"
        cbShowOnlyCurrentBand.UseVisualStyleBackColor = True
        '
        'Label21
        '
        Label21.AutoSize = True
        Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label21.ForeColor = System.Drawing.Color.Gainsboro
        Label21.Location = New System.Drawing.Point(129, 150)
        Label21.Name = "Label21"
        Label21.Size = New System.Drawing.Size(11, 13)
        Label21.TabIndex = 191
        Label21.Text = "°"
        '
        'numBeamWidth
        '
        numBeamWidth.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        numBeamWidth.Location = New System.Drawing.Point(83, 150)
        numBeamWidth.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        numBeamWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numBeamWidth.Name = "numBeamWidth"
        numBeamWidth.Size = New System.Drawing.Size(44, 20)
        numBeamWidth.TabIndex = 190
        numBeamWidth.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'Label10
        '
        Label10.AutoSize = True
        Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label10.ForeColor = System.Drawing.Color.Gainsboro
        Label10.Location = New System.Drawing.Point(15, 153)
        Label10.Name = "Label10"
        Label10.Size = New System.Drawing.Size(62, 13)
        Label10.TabIndex = 189
        Label10.Text = "Beam width"
        '
        'GbContSpotter
        '
        GbContSpotter.Controls.Add(Me.Panel1)
        GbContSpotter.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GbContSpotter.ForeColor = System.Drawing.Color.Wheat
        GbContSpotter.Location = New System.Drawing.Point(15, 243)
        GbContSpotter.Name = "GbContSpotter"
        GbContSpotter.Size = New System.Drawing.Size(441, 83)
        GbContSpotter.TabIndex = 188
        GbContSpotter.TabStop = False
        GbContSpotter.Text = "HIDE Continents (Spotter)"
        '
        'GbContDX
        '
        GbContDX.Controls.Add(Me.Panel2)
        GbContDX.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GbContDX.ForeColor = System.Drawing.Color.Wheat
        GbContDX.Location = New System.Drawing.Point(15, 347)
        GbContDX.Name = "GbContDX"
        GbContDX.Size = New System.Drawing.Size(441, 94)
        GbContDX.TabIndex = 190
        GbContDX.TabStop = False
        GbContDX.Text = "HIDE Continents (DX)"
        '
        'gbModes
        '
        gbModes.Controls.Add(Me.CheckBoxPanelModes)
        gbModes.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        gbModes.ForeColor = System.Drawing.Color.Wheat
        gbModes.Location = New System.Drawing.Point(774, 15)
        gbModes.Name = "gbModes"
        gbModes.Size = New System.Drawing.Size(265, 214)
        gbModes.TabIndex = 191
        gbModes.TabStop = False
        gbModes.Text = "HIDE Modes"
        '
        'GbBands
        '
        GbBands.Controls.Add(Me.CheckBoxPanelBands)
        GbBands.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GbBands.ForeColor = System.Drawing.Color.Wheat
        GbBands.Location = New System.Drawing.Point(488, 15)
        GbBands.Name = "GbBands"
        GbBands.Size = New System.Drawing.Size(264, 214)
        GbBands.TabIndex = 191
        GbBands.TabStop = False
        GbBands.Text = "HIDE Bands"
        '
        'GbByFreq
        '
        GbByFreq.Controls.Add(Me.DataGridViewFreqColor)
        GbByFreq.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GbByFreq.ForeColor = System.Drawing.Color.Wheat
        GbByFreq.Location = New System.Drawing.Point(15, 15)
        GbByFreq.Name = "GbByFreq"
        GbByFreq.Size = New System.Drawing.Size(606, 211)
        GbByFreq.TabIndex = 193
        GbByFreq.TabStop = False
        GbByFreq.Text = "Color by frequency"
        '
        'GbBandMode
        '
        GbBandMode.Controls.Add(Me.DataGridViewIgnoreSpots)
        GbBandMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GbBandMode.ForeColor = System.Drawing.Color.Wheat
        GbBandMode.Location = New System.Drawing.Point(15, 15)
        GbBandMode.Name = "GbBandMode"
        GbBandMode.Size = New System.Drawing.Size(441, 214)
        GbBandMode.TabIndex = 194
        GbBandMode.TabStop = False
        GbBandMode.Text = "HIDE Band/Mode"
        '
        'cbSpecialHamBandsSWL
        '
        cbSpecialHamBandsSWL.AutoSize = True
        cbSpecialHamBandsSWL.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbSpecialHamBandsSWL.ForeColor = System.Drawing.Color.Gainsboro
        cbSpecialHamBandsSWL.Location = New System.Drawing.Point(24, 113)
        cbSpecialHamBandsSWL.Name = "cbSpecialHamBandsSWL"
        cbSpecialHamBandsSWL.Size = New System.Drawing.Size(169, 20)
        cbSpecialHamBandsSWL.TabIndex = 185
        cbSpecialHamBandsSWL.Text = "use also 8m, 5m and 4m"
        cbSpecialHamBandsSWL.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Label13.AutoSize = True
        Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label13.ForeColor = System.Drawing.Color.Gainsboro
        Label13.Location = New System.Drawing.Point(21, 74)
        Label13.Name = "Label13"
        Label13.Size = New System.Drawing.Size(152, 16)
        Label13.TabIndex = 184
        Label13.Text = "spot color for SWL spots"
        '
        'lblBGColorSWL
        '
        lblBGColorSWL.BackColor = System.Drawing.Color.DimGray
        lblBGColorSWL.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        lblBGColorSWL.ForeColor = System.Drawing.Color.Red
        lblBGColorSWL.Location = New System.Drawing.Point(180, 74)
        lblBGColorSWL.Name = "lblBGColorSWL"
        lblBGColorSWL.Size = New System.Drawing.Size(30, 15)
        lblBGColorSWL.TabIndex = 183
        '
        'Label9
        '
        Label9.AutoSize = True
        Label9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label9.ForeColor = System.Drawing.Color.PaleTurquoise
        Label9.Location = New System.Drawing.Point(275, 38)
        Label9.Name = "Label9"
        Label9.Size = New System.Drawing.Size(12, 18)
        Label9.TabIndex = 182
        Label9.Text = "i"
        '
        'cbSWLEnabled
        '
        cbSWLEnabled.AutoSize = True
        cbSWLEnabled.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbSWLEnabled.ForeColor = System.Drawing.Color.Gainsboro
        cbSWLEnabled.Location = New System.Drawing.Point(24, 38)
        cbSWLEnabled.Name = "cbSWLEnabled"
        cbSWLEnabled.Size = New System.Drawing.Size(150, 20)
        cbSWLEnabled.TabIndex = 0
        cbSWLEnabled.Text = "Send SWL spots to Thetis via TCI"
        cbSWLEnabled.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        GroupBox2.Controls.Add(Me.Label21)
        GroupBox2.Controls.Add(Me.Label27)
        GroupBox2.Controls.Add(Me.numBeamWidth)
        GroupBox2.Controls.Add(Me.Label25)
        GroupBox2.Controls.Add(Me.Label10)
        GroupBox2.Controls.Add(Me.Label26)
        GroupBox2.Controls.Add(Me.numUDPPassThruPort)
        GroupBox2.Controls.Add(Me.tbUDPPassThruIP)
        GroupBox2.Controls.Add(Me.cbUDPPassThru)
        GroupBox2.Controls.Add(Me.Label24)
        GroupBox2.Controls.Add(Me.Label23)
        GroupBox2.Controls.Add(Me.Label22)
        GroupBox2.Controls.Add(Me.numUDPRXPort)
        GroupBox2.Controls.Add(Me.tbUDPRXIP)
        GroupBox2.Controls.Add(Me.cbUDPRXEnabled)
        GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox2.ForeColor = System.Drawing.Color.Wheat
        GroupBox2.Location = New System.Drawing.Point(15, 15)
        GroupBox2.Name = "GroupBox2"
        GroupBox2.Size = New System.Drawing.Size(279, 188)
        GroupBox2.TabIndex = 196
        GroupBox2.TabStop = False
        GroupBox2.Text = "PST-Rotator receive"
        '
        'Label27
        '
        Label27.AutoSize = True
        Label27.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Label27.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label27.ForeColor = System.Drawing.Color.PaleTurquoise
        Label27.Location = New System.Drawing.Point(209, 88)
        Label27.Name = "Label27"
        Label27.Size = New System.Drawing.Size(14, 19)
        Label27.TabIndex = 189
        Label27.Text = "i"
        '
        'Label25
        '
        Label25.AutoSize = True
        Label25.ForeColor = System.Drawing.Color.Gainsboro
        Label25.Location = New System.Drawing.Point(158, 115)
        Label25.Name = "Label25"
        Label25.Size = New System.Drawing.Size(34, 17)
        Label25.TabIndex = 188
        Label25.Text = "Port"
        '
        'Label26
        '
        Label26.AutoSize = True
        Label26.ForeColor = System.Drawing.Color.Gainsboro
        Label26.Location = New System.Drawing.Point(15, 116)
        Label26.Name = "Label26"
        Label26.Size = New System.Drawing.Size(20, 17)
        Label26.TabIndex = 187
        Label26.Text = "IP"
        '
        'numUDPPassThruPort
        '
        numUDPPassThruPort.Location = New System.Drawing.Point(198, 113)
        numUDPPassThruPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        numUDPPassThruPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numUDPPassThruPort.Name = "numUDPPassThruPort"
        numUDPPassThruPort.Size = New System.Drawing.Size(63, 23)
        numUDPPassThruPort.TabIndex = 186
        numUDPPassThruPort.Value = New Decimal(New Integer() {12101, 0, 0, 0})
        '
        'tbUDPPassThruIP
        '
        tbUDPPassThruIP.ForeColor = System.Drawing.Color.Black
        tbUDPPassThruIP.Location = New System.Drawing.Point(41, 114)
        tbUDPPassThruIP.Name = "tbUDPPassThruIP"
        tbUDPPassThruIP.Size = New System.Drawing.Size(100, 23)
        tbUDPPassThruIP.TabIndex = 185
        tbUDPPassThruIP.Text = "localhost"
        '
        'cbUDPPassThru
        '
        cbUDPPassThru.AutoSize = True
        cbUDPPassThru.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbUDPPassThru.ForeColor = System.Drawing.Color.Gainsboro
        cbUDPPassThru.Location = New System.Drawing.Point(15, 91)
        cbUDPPassThru.Name = "cbUDPPassThru"
        cbUDPPassThru.Size = New System.Drawing.Size(188, 17)
        cbUDPPassThru.TabIndex = 184
        cbUDPPassThru.Text = "enable UDP pass through/redirect"
        cbUDPPassThru.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Label24.AutoSize = True
        Label24.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Label24.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label24.ForeColor = System.Drawing.Color.PaleTurquoise
        Label24.Location = New System.Drawing.Point(161, 15)
        Label24.Name = "Label24"
        Label24.Size = New System.Drawing.Size(14, 19)
        Label24.TabIndex = 183
        Label24.Text = "i"
        '
        'Label23
        '
        Label23.AutoSize = True
        Label23.ForeColor = System.Drawing.Color.Gainsboro
        Label23.Location = New System.Drawing.Point(158, 47)
        Label23.Name = "Label23"
        Label23.Size = New System.Drawing.Size(34, 17)
        Label23.TabIndex = 178
        Label23.Text = "Port"
        '
        'Label22
        '
        Label22.AutoSize = True
        Label22.ForeColor = System.Drawing.Color.Gainsboro
        Label22.Location = New System.Drawing.Point(15, 48)
        Label22.Name = "Label22"
        Label22.Size = New System.Drawing.Size(20, 17)
        Label22.TabIndex = 177
        Label22.Text = "IP"
        '
        'numUDPRXPort
        '
        numUDPRXPort.Location = New System.Drawing.Point(198, 45)
        numUDPRXPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        numUDPRXPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numUDPRXPort.Name = "numUDPRXPort"
        numUDPRXPort.Size = New System.Drawing.Size(63, 23)
        numUDPRXPort.TabIndex = 176
        numUDPRXPort.Value = New Decimal(New Integer() {12001, 0, 0, 0})
        '
        'tbUDPRXIP
        '
        tbUDPRXIP.ForeColor = System.Drawing.Color.Black
        tbUDPRXIP.Location = New System.Drawing.Point(41, 46)
        tbUDPRXIP.Name = "tbUDPRXIP"
        tbUDPRXIP.Size = New System.Drawing.Size(100, 23)
        tbUDPRXIP.TabIndex = 175
        tbUDPRXIP.Text = "localhost"
        '
        'cbUDPRXEnabled
        '
        cbUDPRXEnabled.AutoSize = True
        cbUDPRXEnabled.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbUDPRXEnabled.ForeColor = System.Drawing.Color.Gainsboro
        cbUDPRXEnabled.Location = New System.Drawing.Point(15, 22)
        cbUDPRXEnabled.Name = "cbUDPRXEnabled"
        cbUDPRXEnabled.Size = New System.Drawing.Size(122, 17)
        cbUDPRXEnabled.TabIndex = 169
        cbUDPRXEnabled.Text = "enable UDP receive"
        cbUDPRXEnabled.UseVisualStyleBackColor = True
        '
        'cbDebugConsole
        '
        cbDebugConsole.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        cbDebugConsole.AutoSize = True
        cbDebugConsole.ForeColor = System.Drawing.Color.Gainsboro
        cbDebugConsole.Location = New System.Drawing.Point(667, 594)
        cbDebugConsole.Name = "cbDebugConsole"
        cbDebugConsole.Size = New System.Drawing.Size(137, 17)
        cbDebugConsole.TabIndex = 197
        cbDebugConsole.Text = "activate debug console"
        cbDebugConsole.UseVisualStyleBackColor = True
        '
        'gbWorkedColors
        '
        gbWorkedColors.Controls.Add(Me.rbWorkedDXCC)
        gbWorkedColors.Controls.Add(Me.rbWorkedCall)
        gbWorkedColors.Controls.Add(Me.Label32)
        gbWorkedColors.Controls.Add(Me.lblColorNewBandMode)
        gbWorkedColors.Controls.Add(Me.lblColorNewBand)
        gbWorkedColors.Controls.Add(Me.lblColorNewOne)
        gbWorkedColors.Controls.Add(Me.Label37)
        gbWorkedColors.Controls.Add(Me.Label35)
        gbWorkedColors.Controls.Add(Me.Label34)
        gbWorkedColors.Controls.Add(Me.Label33)
        gbWorkedColors.Controls.Add(Me.lblColorWorked)
        gbWorkedColors.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        gbWorkedColors.ForeColor = System.Drawing.Color.Wheat
        gbWorkedColors.Location = New System.Drawing.Point(15, 121)
        gbWorkedColors.Name = "gbWorkedColors"
        gbWorkedColors.Size = New System.Drawing.Size(193, 184)
        gbWorkedColors.TabIndex = 198
        gbWorkedColors.TabStop = False
        gbWorkedColors.Text = "QSOs processing - colors"
        '
        'rbWorkedDXCC
        '
        rbWorkedDXCC.AutoSize = True
        rbWorkedDXCC.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        rbWorkedDXCC.ForeColor = System.Drawing.Color.WhiteSmoke
        rbWorkedDXCC.Location = New System.Drawing.Point(100, 48)
        rbWorkedDXCC.Name = "rbWorkedDXCC"
        rbWorkedDXCC.Size = New System.Drawing.Size(86, 17)
        rbWorkedDXCC.TabIndex = 130
        rbWorkedDXCC.TabStop = True
        rbWorkedDXCC.Text = "DXCC based"
        rbWorkedDXCC.UseVisualStyleBackColor = True
        '
        'rbWorkedCall
        '
        rbWorkedCall.AutoSize = True
        rbWorkedCall.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        rbWorkedCall.ForeColor = System.Drawing.Color.WhiteSmoke
        rbWorkedCall.Location = New System.Drawing.Point(20, 48)
        rbWorkedCall.Name = "rbWorkedCall"
        rbWorkedCall.Size = New System.Drawing.Size(74, 17)
        rbWorkedCall.TabIndex = 129
        rbWorkedCall.TabStop = True
        rbWorkedCall.Text = "Call based"
        rbWorkedCall.UseVisualStyleBackColor = True
        '
        'Label32
        '
        Label32.AutoSize = True
        Label32.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label32.ForeColor = System.Drawing.Color.Gainsboro
        Label32.Location = New System.Drawing.Point(9, 144)
        Label32.Name = "Label32"
        Label32.Size = New System.Drawing.Size(172, 30)
        Label32.TabIndex = 128
        Label32.Text = "select your desired colors" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "by clicking into the color boxes"
        '
        'lblColorNewBandMode
        '
        lblColorNewBandMode.BackColor = System.Drawing.Color.Salmon
        lblColorNewBandMode.Cursor = System.Windows.Forms.Cursors.Hand
        lblColorNewBandMode.ForeColor = System.Drawing.Color.Red
        lblColorNewBandMode.Location = New System.Drawing.Point(118, 114)
        lblColorNewBandMode.Name = "lblColorNewBandMode"
        lblColorNewBandMode.Size = New System.Drawing.Size(30, 14)
        lblColorNewBandMode.TabIndex = 127
        '
        'lblColorNewBand
        '
        lblColorNewBand.BackColor = System.Drawing.Color.IndianRed
        lblColorNewBand.Cursor = System.Windows.Forms.Cursors.Hand
        lblColorNewBand.ForeColor = System.Drawing.Color.Red
        lblColorNewBand.Location = New System.Drawing.Point(118, 94)
        lblColorNewBand.Name = "lblColorNewBand"
        lblColorNewBand.Size = New System.Drawing.Size(30, 14)
        lblColorNewBand.TabIndex = 125
        '
        'lblColorNewOne
        '
        lblColorNewOne.BackColor = System.Drawing.Color.Red
        lblColorNewOne.Cursor = System.Windows.Forms.Cursors.Hand
        lblColorNewOne.ForeColor = System.Drawing.Color.Red
        lblColorNewOne.Location = New System.Drawing.Point(118, 74)
        lblColorNewOne.Name = "lblColorNewOne"
        lblColorNewOne.Size = New System.Drawing.Size(30, 14)
        lblColorNewOne.TabIndex = 124
        '
        'Label37
        '
        Label37.AutoSize = True
        Label37.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label37.ForeColor = System.Drawing.Color.Gainsboro
        Label37.Location = New System.Drawing.Point(9, 113)
        Label37.Name = "Label37"
        Label37.Size = New System.Drawing.Size(108, 17)
        Label37.TabIndex = 123
        Label37.Text = "new band/mode"
        '
        'Label35
        '
        Label35.AutoSize = True
        Label35.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label35.ForeColor = System.Drawing.Color.Gainsboro
        Label35.Location = New System.Drawing.Point(9, 93)
        Label35.Name = "Label35"
        Label35.Size = New System.Drawing.Size(69, 17)
        Label35.TabIndex = 121
        Label35.Text = "new band"
        '
        'Label34
        '
        Label34.AutoSize = True
        Label34.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label34.ForeColor = System.Drawing.Color.Gainsboro
        Label34.Location = New System.Drawing.Point(9, 73)
        Label34.Name = "Label34"
        Label34.Size = New System.Drawing.Size(65, 17)
        Label34.TabIndex = 120
        Label34.Text = "new dxcc"
        '
        'Label33
        '
        Label33.AutoSize = True
        Label33.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label33.ForeColor = System.Drawing.Color.Gainsboro
        Label33.Location = New System.Drawing.Point(9, 27)
        Label33.Name = "Label33"
        Label33.Size = New System.Drawing.Size(53, 17)
        Label33.TabIndex = 119
        Label33.Text = "worked"
        '
        'lblColorWorked
        '
        lblColorWorked.BackColor = System.Drawing.Color.MediumSeaGreen
        lblColorWorked.Cursor = System.Windows.Forms.Cursors.Hand
        lblColorWorked.ForeColor = System.Drawing.Color.Red
        lblColorWorked.Location = New System.Drawing.Point(118, 28)
        lblColorWorked.Name = "lblColorWorked"
        lblColorWorked.Size = New System.Drawing.Size(30, 14)
        lblColorWorked.TabIndex = 118
        '
        'TabControl1
        '
        TabControl1.Controls.Add(Me.tabGeneral)
        TabControl1.Controls.Add(Me.tabTCI)
        TabControl1.Controls.Add(Me.tabTelnetServers)
        TabControl1.Controls.Add(Me.tabSpotFilter)
        TabControl1.Controls.Add(Me.tabSpotColors)
        TabControl1.Controls.Add(Me.tabMap)
        TabControl1.Controls.Add(Me.tabSWL)
        TabControl1.Controls.Add(Me.tabADIF)
        TabControl1.Controls.Add(Me.tabPST)
        TabControl1.Controls.Add(Me.tabTelnetOutput)
        TabControl1.Controls.Add(Me.tabUDOutput)
        TabControl1.Controls.Add(Me.tabWebserver)
        TabControl1.Location = New System.Drawing.Point(12, 12)
        TabControl1.Name = "TabControl1"
        TabControl1.SelectedIndex = 0
        TabControl1.Size = New System.Drawing.Size(1464, 548)
        TabControl1.TabIndex = 172
        '
        'tabGeneral
        '
        tabGeneral.BackColor = System.Drawing.Color.Black
        tabGeneral.Controls.Add(Me.GroupBox10)
        tabGeneral.Controls.Add(Me.Button12)
        tabGeneral.Controls.Add(Me.Label52)
        tabGeneral.Controls.Add(Me.cbHideTaskbar)
        tabGeneral.Controls.Add(Me.panelMapHost)
        tabGeneral.Controls.Add(Me.GroupBox9)
        tabGeneral.Controls.Add(Me.GroupBox8)
        tabGeneral.Controls.Add(Me.GroupBox7)
        tabGeneral.Controls.Add(Me.GroupBox6)
        tabGeneral.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        tabGeneral.Location = New System.Drawing.Point(4, 22)
        tabGeneral.Name = "tabGeneral"
        tabGeneral.Padding = New System.Windows.Forms.Padding(3)
        tabGeneral.Size = New System.Drawing.Size(1456, 522)
        tabGeneral.TabIndex = 0
        tabGeneral.Text = "General"
        '
        'GroupBox10
        '
        GroupBox10.Controls.Add(Me.Label40)
        GroupBox10.Controls.Add(Me.numTickerSpeed)
        GroupBox10.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox10.ForeColor = System.Drawing.Color.Wheat
        GroupBox10.Location = New System.Drawing.Point(15, 370)
        GroupBox10.Name = "GroupBox10"
        GroupBox10.Size = New System.Drawing.Size(361, 124)
        GroupBox10.TabIndex = 209
        GroupBox10.TabStop = False
        GroupBox10.Text = "Ticker"
        '
        'Label40
        '
        Label40.AutoSize = True
        Label40.ForeColor = System.Drawing.Color.LightGray
        Label40.Location = New System.Drawing.Point(12, 24)
        Label40.Name = "Label40"
        Label40.Size = New System.Drawing.Size(86, 17)
        Label40.TabIndex = 193
        Label40.Text = "Scroll speed"
        '
        'numTickerSpeed
        '
        numTickerSpeed.Location = New System.Drawing.Point(104, 22)
        numTickerSpeed.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        numTickerSpeed.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numTickerSpeed.Name = "numTickerSpeed"
        numTickerSpeed.Size = New System.Drawing.Size(60, 23)
        numTickerSpeed.TabIndex = 191
        numTickerSpeed.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        numTickerSpeed.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Button12
        '
        Button12.BackColor = System.Drawing.Color.DimGray
        Button12.FlatAppearance.BorderSize = 0
        Button12.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Button12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Button12.ForeColor = System.Drawing.Color.Gainsboro
        Button12.Location = New System.Drawing.Point(15, 473)
        Button12.Name = "Button12"
        Button12.Size = New System.Drawing.Size(155, 27)
        Button12.TabIndex = 2
        Button12.Text = "get lat/lon and locator"
        Button12.UseVisualStyleBackColor = False
        Button12.Visible = False
        '
        'Label52
        '
        Label52.AutoSize = True
        Label52.ForeColor = System.Drawing.Color.LightGray
        Label52.Location = New System.Drawing.Point(816, 481)
        Label52.Name = "Label52"
        Label52.Size = New System.Drawing.Size(305, 13)
        Label52.TabIndex = 193
        Label52.Text = "(hides window in taskbar, can be reopened via systemtray icon)"
        Label52.Visible = False
        '
        'panelMapHost
        '
        panelMapHost.Location = New System.Drawing.Point(803, 23)
        panelMapHost.Name = "panelMapHost"
        panelMapHost.Size = New System.Drawing.Size(624, 338)
        panelMapHost.TabIndex = 210
        '
        'GroupBox9
        '
        GroupBox9.Controls.Add(Me.Label67)
        GroupBox9.Controls.Add(Me.Label66)
        GroupBox9.Controls.Add(Me.nupWebLat)
        GroupBox9.Controls.Add(Me.nupWebLon)
        GroupBox9.Controls.Add(Me.Label18)
        GroupBox9.Controls.Add(Me.tbLocator)
        GroupBox9.Controls.Add(Me.GroupBox4)
        GroupBox9.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox9.ForeColor = System.Drawing.Color.Wheat
        GroupBox9.Location = New System.Drawing.Point(15, 15)
        GroupBox9.Name = "GroupBox9"
        GroupBox9.Size = New System.Drawing.Size(762, 135)
        GroupBox9.TabIndex = 209
        GroupBox9.TabStop = False
        GroupBox9.Text = "General"
        '
        'Label67
        '
        Label67.AutoSize = True
        Label67.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label67.ForeColor = System.Drawing.Color.Gainsboro
        Label67.Location = New System.Drawing.Point(12, 89)
        Label67.Name = "Label67"
        Label67.Size = New System.Drawing.Size(66, 16)
        Label67.TabIndex = 210
        Label67.Text = "Longitude"
        '
        'Label66
        '
        Label66.AutoSize = True
        Label66.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label66.ForeColor = System.Drawing.Color.Gainsboro
        Label66.Location = New System.Drawing.Point(12, 58)
        Label66.Name = "Label66"
        Label66.Size = New System.Drawing.Size(54, 16)
        Label66.TabIndex = 209
        Label66.Text = "Latitude"
        '
        'nupWebLat
        '
        nupWebLat.DecimalPlaces = 7
        nupWebLat.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        nupWebLat.Increment = New Decimal(New Integer() {1, 0, 0, 458752})
        nupWebLat.Location = New System.Drawing.Point(95, 56)
        nupWebLat.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        nupWebLat.Minimum = New Decimal(New Integer() {90, 0, 0, -2147483648})
        nupWebLat.Name = "nupWebLat"
        nupWebLat.Size = New System.Drawing.Size(105, 22)
        nupWebLat.TabIndex = 207
        '
        'nupWebLon
        '
        nupWebLon.DecimalPlaces = 7
        nupWebLon.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        nupWebLon.Increment = New Decimal(New Integer() {1, 0, 0, 458752})
        nupWebLon.Location = New System.Drawing.Point(95, 87)
        nupWebLon.Maximum = New Decimal(New Integer() {180, 0, 0, 0})
        nupWebLon.Minimum = New Decimal(New Integer() {180, 0, 0, -2147483648})
        nupWebLon.Name = "nupWebLon"
        nupWebLon.Size = New System.Drawing.Size(105, 22)
        nupWebLon.TabIndex = 208
        '
        'GroupBox4
        '
        GroupBox4.Controls.Add(Me.Label63)
        GroupBox4.Controls.Add(Me.tbAddress)
        GroupBox4.Controls.Add(Me.Label64)
        GroupBox4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox4.ForeColor = System.Drawing.Color.Wheat
        GroupBox4.Location = New System.Drawing.Point(225, 15)
        GroupBox4.Name = "GroupBox4"
        GroupBox4.Size = New System.Drawing.Size(520, 100)
        GroupBox4.TabIndex = 206
        GroupBox4.TabStop = False
        GroupBox4.Text = "Geo-Helper"
        '
        'Label63
        '
        Label63.AutoSize = True
        Label63.ForeColor = System.Drawing.Color.WhiteSmoke
        Label63.Location = New System.Drawing.Point(7, 59)
        Label63.Name = "Label63"
        Label63.Size = New System.Drawing.Size(213, 17)
        Label63.TabIndex = 2
        Label63.Text = "... or use map picker on the right"
        '
        'tbAddress
        '
        tbAddress.Location = New System.Drawing.Point(73, 24)
        tbAddress.Name = "tbAddress"
        tbAddress.Size = New System.Drawing.Size(440, 23)
        tbAddress.TabIndex = 1
        '
        'Label64
        '
        Label64.AutoSize = True
        Label64.ForeColor = System.Drawing.Color.WhiteSmoke
        Label64.Location = New System.Drawing.Point(7, 27)
        Label64.Name = "Label64"
        Label64.Size = New System.Drawing.Size(60, 17)
        Label64.TabIndex = 0
        Label64.Text = "Address"
        '
        'GroupBox8
        '
        GroupBox8.Controls.Add(Me.cbHideCountryFlag)
        GroupBox8.Controls.Add(Me.cbClearOnModeGroupChange)
        GroupBox8.Controls.Add(Me.cbShowOnlyCurrentModegroup)
        GroupBox8.Controls.Add(Me.Label76)
        GroupBox8.Controls.Add(Me.Label75)
        GroupBox8.Controls.Add(Me.numSpotsMaxAge)
        GroupBox8.Controls.Add(Me.cbShowQSLUser)
        GroupBox8.Controls.Add(Me.cbShowSpotterCountry)
        GroupBox8.Controls.Add(Me.cbShowOnlyCurrentBand)
        GroupBox8.Controls.Add(Me.cbClearOnBandChange)
        GroupBox8.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox8.ForeColor = System.Drawing.Color.Wheat
        GroupBox8.Location = New System.Drawing.Point(382, 262)
        GroupBox8.Name = "GroupBox8"
        GroupBox8.Size = New System.Drawing.Size(395, 232)
        GroupBox8.TabIndex = 209
        GroupBox8.TabStop = False
        GroupBox8.Text = "Spot table"
        '
        'cbHideCountryFlag
        '
        cbHideCountryFlag.AutoSize = True
        cbHideCountryFlag.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbHideCountryFlag.ForeColor = System.Drawing.Color.Gainsboro
        cbHideCountryFlag.Location = New System.Drawing.Point(18, 150)
        cbHideCountryFlag.Name = "cbHideCountryFlag"
        cbHideCountryFlag.Size = New System.Drawing.Size(123, 20)
        cbHideCountryFlag.TabIndex = 193
        cbHideCountryFlag.Text = "hide country flag"
        cbHideCountryFlag.UseVisualStyleBackColor = True
        '
        'cbClearOnModeGroupChange
        '
        cbClearOnModeGroupChange.AutoSize = True
        cbClearOnModeGroupChange.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbClearOnModeGroupChange.ForeColor = System.Drawing.Color.Gainsboro
        cbClearOnModeGroupChange.Location = New System.Drawing.Point(18, 128)
        cbClearOnModeGroupChange.Name = "cbClearOnModeGroupChange"
        cbClearOnModeGroupChange.Size = New System.Drawing.Size(231, 20)
        cbClearOnModeGroupChange.TabIndex = 192
        cbClearOnModeGroupChange.Text = "clear spots on modegroup change"
        cbClearOnModeGroupChange.UseVisualStyleBackColor = True
        '
        'cbShowOnlyCurrentModegroup
        '
        cbShowOnlyCurrentModegroup.AutoSize = True
        cbShowOnlyCurrentModegroup.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbShowOnlyCurrentModegroup.ForeColor = System.Drawing.Color.Gainsboro
        cbShowOnlyCurrentModegroup.Location = New System.Drawing.Point(18, 108)
        cbShowOnlyCurrentModegroup.Name = "cbShowOnlyCurrentModegroup"
        cbShowOnlyCurrentModegroup.Size = New System.Drawing.Size(268, 20)
        cbShowOnlyCurrentModegroup.TabIndex = 191
        cbShowOnlyCurrentModegroup.Text = "show only Spots from current modegroup"
        cbShowOnlyCurrentModegroup.UseVisualStyleBackColor = True
        '
        'Label76
        '
        Label76.AutoSize = True
        Label76.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label76.ForeColor = System.Drawing.Color.Gainsboro
        Label76.Location = New System.Drawing.Point(211, 175)
        Label76.Name = "Label76"
        Label76.Size = New System.Drawing.Size(80, 16)
        Label76.TabIndex = 190
        Label76.Text = "(0 = no limit))"
        '
        'Label75
        '
        Label75.AutoSize = True
        Label75.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Label75.ForeColor = System.Drawing.Color.Gainsboro
        Label75.Location = New System.Drawing.Point(16, 175)
        Label75.Name = "Label75"
        Label75.Size = New System.Drawing.Size(132, 16)
        Label75.TabIndex = 189
        Label75.Text = "Max spot age in mins"
        '
        'numSpotsMaxAge
        '
        numSpotsMaxAge.Location = New System.Drawing.Point(157, 173)
        numSpotsMaxAge.Maximum = New Decimal(New Integer() {120, 0, 0, 0})
        numSpotsMaxAge.Name = "numSpotsMaxAge"
        numSpotsMaxAge.Size = New System.Drawing.Size(48, 23)
        numSpotsMaxAge.TabIndex = 188
        '
        'cbShowQSLUser
        '
        cbShowQSLUser.AutoSize = True
        cbShowQSLUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        cbShowQSLUser.ForeColor = System.Drawing.Color.Gainsboro
        cbShowQSLUser.Location = New System.Drawing.Point(18, 48)
        cbShowQSLUser.Name = "cbShowQSLUser"
        cbShowQSLUser.Size = New System.Drawing.Size(262, 20)
        cbShowQSLUser.TabIndex = 187
        cbShowQSLUser.Text = "show QSL-info (lotw/eqsl/clublog) in grid"
        cbShowQSLUser.UseVisualStyleBackColor = True
        '
        'GroupBox7
        '
        GroupBox7.Controls.Add(Me.cbHideTCI)
        GroupBox7.Controls.Add(Me.cbHideTelnet)
        GroupBox7.Controls.Add(Me.cbHideRaw)
        GroupBox7.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox7.ForeColor = System.Drawing.Color.Wheat
        GroupBox7.Location = New System.Drawing.Point(15, 262)
        GroupBox7.Name = "GroupBox7"
        GroupBox7.Size = New System.Drawing.Size(361, 99)
        GroupBox7.TabIndex = 208
        GroupBox7.TabStop = False
        GroupBox7.Text = "Hide / Show"
        '
        'GroupBox6
        '
        GroupBox6.Controls.Add(Me.cbHideOnClose)
        GroupBox6.Controls.Add(Me.cbHideStartup)
        GroupBox6.Controls.Add(Me.Label51)
        GroupBox6.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        GroupBox6.ForeColor = System.Drawing.Color.Wheat
        GroupBox6.Location = New System.Drawing.Point(15, 156)
        GroupBox6.Name = "GroupBox6"
        GroupBox6.Size = New System.Drawing.Size(762, 100)
        GroupBox6.TabIndex = 207
        GroupBox6.TabStop = False
        GroupBox6.Text = "General window settings"
        '
        'Label51
        '
        Label51.AutoSize = True
        Label51.ForeColor = System.Drawing.Color.LightGray
        Label51.Location = New System.Drawing.Point(182, 25)
        Label51.Name = "Label51"
        Label51.Size = New System.Drawing.Size(455, 17)
        Label51.TabIndex = 192
        Label51.Text = "(hides window instead of closing, can be reopened via systemtray icon)"
        '
        'tabTCI
        '
        tabTCI.BackColor = System.Drawing.Color.Black
        tabTCI.Controls.Add(Me.Label79)
        tabTCI.Controls.Add(Me.rbRadioNone)
        tabTCI.Controls.Add(Me.rbRadioHamlib)
        tabTCI.Controls.Add(Me.rbRadioTCI)
        tabTCI.Controls.Add(Me.gbHamlib)
    End Sub

End Class
