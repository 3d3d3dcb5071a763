Partial Public Class settings
    Inherits System.Windows.Forms.Form

    <DebuggerStepThrough()>
    Private Sub InitializeComponentPart3()

        tabTCI.Controls.Add(gbTCISettings)
        tabTCI.Location = New Point(4, 22)
        tabTCI.Name = "tabTCI"
        tabTCI.Padding = New Padding(3)
        tabTCI.Size = New Size(1456, 522)
        tabTCI.TabIndex = 1
        tabTCI.Text = "Radio"


        Label79.AutoSize = True
        Label79.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label79.ForeColor = Color.Gainsboro
        Label79.Location = New Point(30, 21)
        Label79.Name = "Label79"
        Label79.Size = New Size(73, 16)
        Label79.TabIndex = 143
        Label79.Text = "Radio type"
        '
        'rbRadioNone
        '
        rbRadioNone.AutoSize = True
        rbRadioNone.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        rbRadioNone.ForeColor = Color.Gainsboro
        rbRadioNone.Location = New Point(323, 19)
        rbRadioNone.Name = "rbRadioNone"
        rbRadioNone.Size = New Size(80, 21)
        rbRadioNone.TabIndex = 146
        rbRadioNone.Text = "No radio"
        rbRadioNone.UseVisualStyleBackColor = True
        '
        'rbRadioHamlib
        '
        rbRadioHamlib.AutoSize = True
        rbRadioHamlib.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        rbRadioHamlib.ForeColor = Color.Gainsboro
        rbRadioHamlib.Location = New Point(224, 19)
        rbRadioHamlib.Name = "rbRadioHamlib"
        rbRadioHamlib.Size = New Size(69, 21)
        rbRadioHamlib.TabIndex = 145
        rbRadioHamlib.Text = "Hamlib"
        rbRadioHamlib.UseVisualStyleBackColor = True
        '
        'rbRadioTCI
        '
        rbRadioTCI.AutoSize = True
        rbRadioTCI.Checked = True
        rbRadioTCI.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        rbRadioTCI.ForeColor = Color.Gainsboro
        rbRadioTCI.Location = New Point(140, 19)
        rbRadioTCI.Name = "rbRadioTCI"
        rbRadioTCI.Size = New Size(47, 21)
        rbRadioTCI.TabIndex = 143
        rbRadioTCI.TabStop = True
        rbRadioTCI.Text = "TCI"
        rbRadioTCI.UseVisualStyleBackColor = True
        '
        'gbHamlib
        '
        gbHamlib.Controls.Add(cbNoModeHamlib)
        gbHamlib.Controls.Add(Label81)
        gbHamlib.Controls.Add(Label80)
        gbHamlib.Controls.Add(cbHamlibBaud)
        gbHamlib.Controls.Add(cbHamlibRadio)
        gbHamlib.Controls.Add(Label78)
        gbHamlib.Controls.Add(Label77)
        gbHamlib.Controls.Add(cbHamlibPort)
        gbHamlib.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbHamlib.ForeColor = Color.Wheat
        gbHamlib.Location = New Point(24, 356)
        gbHamlib.Name = "gbHamlib"
        gbHamlib.Size = New Size(878, 139)
        gbHamlib.TabIndex = 142
        gbHamlib.TabStop = False
        gbHamlib.Text = "Hamlib settings"
        gbHamlib.Visible = False
        '
        'cbNoModeHamlib
        '
        cbNoModeHamlib.AutoSize = True
        cbNoModeHamlib.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbNoModeHamlib.ForeColor = Color.WhiteSmoke
        cbNoModeHamlib.Location = New Point(57, 112)
        cbNoModeHamlib.Name = "cbNoModeHamlib"
        cbNoModeHamlib.Size = New Size(203, 20)
        cbNoModeHamlib.TabIndex = 144
        cbNoModeHamlib.Text = "don't send mode on spot click"
        cbNoModeHamlib.UseVisualStyleBackColor = True
        '
        'Label81
        '
        Label81.AutoSize = True
        Label81.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label81.ForeColor = Color.Gainsboro
        Label81.Location = New Point(342, 49)
        Label81.Name = "Label81"
        Label81.Size = New Size(210, 30)
        Label81.TabIndex = 6
        Label81.Text = "for CAT over TCP enter ipaddress:port" & vbCrLf & "i.e. 192.168.0.10:9500"
        '
        'Label80
        '
        Label80.AutoSize = True
        Label80.ForeColor = Color.Gainsboro
        Label80.Location = New Point(54, 85)
        Label80.Name = "Label80"
        Label80.Size = New Size(41, 17)
        Label80.TabIndex = 5
        Label80.Text = "Baud"
        '
        'cbHamlibBaud
        '
        cbHamlibBaud.FormattingEnabled = True
        cbHamlibBaud.Location = New Point(128, 82)
        cbHamlibBaud.Name = "cbHamlibBaud"
        cbHamlibBaud.Size = New Size(208, 24)
        cbHamlibBaud.TabIndex = 5
        '
        'cbHamlibRadio
        '
        cbHamlibRadio.FormattingEnabled = True
        cbHamlibRadio.Location = New Point(128, 22)
        cbHamlibRadio.Name = "cbHamlibRadio"
        cbHamlibRadio.Size = New Size(208, 24)
        cbHamlibRadio.TabIndex = 3
        '
        'Label78
        '
        Label78.AutoSize = True
        Label78.ForeColor = Color.Gainsboro
        Label78.Location = New Point(54, 22)
        Label78.Name = "Label78"
        Label78.Size = New Size(45, 17)
        Label78.TabIndex = 2
        Label78.Text = "Radio"
        '
        'Label77
        '
        Label77.AutoSize = True
        Label77.ForeColor = Color.Gainsboro
        Label77.Location = New Point(54, 55)
        Label77.Name = "Label77"
        Label77.Size = New Size(34, 17)
        Label77.TabIndex = 1
        Label77.Text = "Port"
        '
        'cbHamlibPort
        '
        cbHamlibPort.FormattingEnabled = True
        cbHamlibPort.Location = New Point(128, 52)
        cbHamlibPort.Name = "cbHamlibPort"
        cbHamlibPort.Size = New Size(208, 24)
        cbHamlibPort.TabIndex = 4
        '
        'gbTCISettings
        '
        gbTCISettings.Controls.Add(lblN1MMWindowTarget)
        gbTCISettings.Controls.Add(btnPickN1MMWindow)
        gbTCISettings.Controls.Add(cbSpotToN1MM)
        gbTCISettings.Controls.Add(tbDefaultSpotTextColor)
        gbTCISettings.Controls.Add(lblDefautlSpotTextColor)
        gbTCISettings.Controls.Add(Label91)
        gbTCISettings.Controls.Add(cbNoModeTCISpotInfo)
        gbTCISettings.Controls.Add(cbNoModeTCI)
        gbTCISettings.Controls.Add(cbTCISend100)
        gbTCISettings.Controls.Add(numTCIPort)
        gbTCISettings.Controls.Add(Label1)
        gbTCISettings.Controls.Add(lblDefautlSpotColor)
        gbTCISettings.Controls.Add(tbTCIIP)
        gbTCISettings.Controls.Add(Label2)
        gbTCISettings.Controls.Add(Label11)
        gbTCISettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbTCISettings.ForeColor = Color.Wheat
        gbTCISettings.Location = New Point(24, 56)
        gbTCISettings.Name = "gbTCISettings"
        gbTCISettings.Size = New Size(878, 294)
        gbTCISettings.TabIndex = 141
        gbTCISettings.TabStop = False
        gbTCISettings.Text = "TCI communication"
        gbTCISettings.Visible = False
        '
        'lblN1MMWindowTarget
        '
        lblN1MMWindowTarget.AutoEllipsis = True
        lblN1MMWindowTarget.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblN1MMWindowTarget.ForeColor = Color.Gainsboro
        lblN1MMWindowTarget.Location = New Point(168, 241)
        lblN1MMWindowTarget.Name = "lblN1MMWindowTarget"
        lblN1MMWindowTarget.Size = New Size(684, 19)
        lblN1MMWindowTarget.TabIndex = 149
        lblN1MMWindowTarget.Text = "No N1MM target window selected"
        '
        'btnPickN1MMWindow
        '
        btnPickN1MMWindow.BackColor = Color.FromArgb(CByte(46), CByte(68), CByte(82))
        btnPickN1MMWindow.FlatAppearance.BorderColor = Color.SlateGray
        btnPickN1MMWindow.FlatStyle = FlatStyle.Flat
        btnPickN1MMWindow.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnPickN1MMWindow.ForeColor = Color.Gainsboro
        btnPickN1MMWindow.Location = New Point(22, 235)
        btnPickN1MMWindow.Name = "btnPickN1MMWindow"
        btnPickN1MMWindow.Size = New Size(140, 27)
        btnPickN1MMWindow.TabIndex = 148
        btnPickN1MMWindow.Text = "Pick N1MM Window"
        btnPickN1MMWindow.UseVisualStyleBackColor = False
        '
        'cbSpotToN1MM
        '
        cbSpotToN1MM.AutoSize = True
        cbSpotToN1MM.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbSpotToN1MM.ForeColor = Color.WhiteSmoke
        cbSpotToN1MM.Location = New Point(22, 209)
        cbSpotToN1MM.Name = "cbSpotToN1MM"
        cbSpotToN1MM.Size = New Size(227, 20)
        cbSpotToN1MM.TabIndex = 147
        cbSpotToN1MM.Text = "Put received spot-click into N1MM"
        cbSpotToN1MM.UseVisualStyleBackColor = True
        '
        'tbDefaultSpotTextColor
        '
        tbDefaultSpotTextColor.Location = New Point(299, 110)
        tbDefaultSpotTextColor.Name = "tbDefaultSpotTextColor"
        tbDefaultSpotTextColor.Size = New Size(100, 23)
        tbDefaultSpotTextColor.TabIndex = 146
        tbDefaultSpotTextColor.Visible = False
        '
        'lblDefautlSpotTextColor
        '
        lblDefautlSpotTextColor.BackColor = Color.White
        lblDefautlSpotTextColor.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblDefautlSpotTextColor.ForeColor = Color.Red
        lblDefautlSpotTextColor.Location = New Point(231, 113)
        lblDefautlSpotTextColor.Name = "lblDefautlSpotTextColor"
        lblDefautlSpotTextColor.Size = New Size(30, 14)
        lblDefautlSpotTextColor.TabIndex = 145
        '
        'Label91
        '
        Label91.AutoSize = True
        Label91.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label91.ForeColor = Color.Gainsboro
        Label91.Location = New Point(19, 112)
        Label91.Name = "Label91"
        Label91.Size = New Size(158, 16)
        Label91.TabIndex = 144
        Label91.Text = "Default TCI spot text color"
        '
        'cbNoModeTCISpotInfo
        '
        cbNoModeTCISpotInfo.AutoSize = True
        cbNoModeTCISpotInfo.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbNoModeTCISpotInfo.ForeColor = Color.WhiteSmoke
        cbNoModeTCISpotInfo.Location = New Point(22, 187)
        cbNoModeTCISpotInfo.Name = "cbNoModeTCISpotInfo"
        cbNoModeTCISpotInfo.Size = New Size(218, 20)
        cbNoModeTCISpotInfo.TabIndex = 147
        cbNoModeTCISpotInfo.Text = "don't send mode for spots to TCI"
        cbNoModeTCISpotInfo.UseVisualStyleBackColor = True
        '
        'cbNoModeTCI
        '
        cbNoModeTCI.AutoSize = True
        cbNoModeTCI.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbNoModeTCI.ForeColor = Color.WhiteSmoke
        cbNoModeTCI.Location = New Point(22, 165)
        cbNoModeTCI.Name = "cbNoModeTCI"
        cbNoModeTCI.Size = New Size(241, 20)
        cbNoModeTCI.TabIndex = 143
        cbNoModeTCI.Text = "don't send mode to TCI on spot click"
        cbNoModeTCI.UseVisualStyleBackColor = True
        '
        'cbTCISend100
        '
        cbTCISend100.AutoSize = True
        cbTCISend100.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbTCISend100.ForeColor = Color.WhiteSmoke
        cbTCISend100.Location = New Point(22, 144)
        cbTCISend100.Name = "cbTCISend100"
        cbTCISend100.Size = New Size(219, 20)
        cbTCISend100.TabIndex = 142
        cbTCISend100.Text = "send sh/dx/100 after TCI connect"
        cbTCISend100.UseVisualStyleBackColor = True
        '
        'numTCIPort
        '
        numTCIPort.Location = New Point(97, 62)
        numTCIPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        numTCIPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        numTCIPort.Name = "numTCIPort"
        numTCIPort.Size = New Size(100, 23)
        numTCIPort.TabIndex = 2
        numTCIPort.Value = New Decimal(New Integer() {50001, 0, 0, 0})
        '
        'tabTelnetServers
        '
        tabTelnetServers.BackColor = Color.Black
        tabTelnetServers.Controls.Add(GroupBox15)
        tabTelnetServers.Location = New Point(4, 22)
        tabTelnetServers.Name = "tabTelnetServers"
        tabTelnetServers.Size = New Size(1456, 522)
        tabTelnetServers.TabIndex = 2
        tabTelnetServers.Text = "Telnet servers"

        GroupBox15.Controls.Add(Label74)
        GroupBox15.Controls.Add(Label4)
        GroupBox15.Controls.Add(cbCWSkimmerIgnoreSpotter)
        GroupBox15.Controls.Add(tbTelnetUser)
        GroupBox15.Controls.Add(numSkimmerFreq)
        GroupBox15.Controls.Add(Label39)
        GroupBox15.Controls.Add(Label50)
        GroupBox15.Controls.Add(btnTogglePasswordVisibility)
        GroupBox15.Controls.Add(Label44)
        GroupBox15.Controls.Add(Button2)
        GroupBox15.Controls.Add(numSkimmerTime)
        GroupBox15.Controls.Add(DataGridViewTelnet)
        GroupBox15.Controls.Add(cbCWSkimmermode)
        GroupBox15.Controls.Add(Label73)
        GroupBox15.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        GroupBox15.ForeColor = Color.Wheat
        GroupBox15.Location = New Point(15, 15)
        GroupBox15.Name = "GroupBox15"
        GroupBox15.Size = New Size(1428, 488)
        GroupBox15.TabIndex = 183
        GroupBox15.TabStop = False
        GroupBox15.Text = "Telnet server settings"

        Label74.AutoSize = True
        Label74.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label74.ForeColor = Color.Gainsboro
        Label74.Location = New Point(1170, 105)
        Label74.Name = "Label74"
        Label74.Size = New Size(201, 45)
        Label74.TabIndex = 182
        Label74.Text = "This option prevents identical" & vbCrLf & "skimmer spots from being imported" & vbCrLf & "multiple times."
        '
        'cbCWSkimmerIgnoreSpotter
        '
        cbCWSkimmerIgnoreSpotter.AutoSize = True
        cbCWSkimmerIgnoreSpotter.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbCWSkimmerIgnoreSpotter.ForeColor = Color.Gainsboro
        cbCWSkimmerIgnoreSpotter.Location = New Point(1173, 245)
        cbCWSkimmerIgnoreSpotter.Name = "cbCWSkimmerIgnoreSpotter"
        cbCWSkimmerIgnoreSpotter.Size = New Size(165, 20)
        cbCWSkimmerIgnoreSpotter.TabIndex = 181
        cbCWSkimmerIgnoreSpotter.Text = "ignore different spotters"
        cbCWSkimmerIgnoreSpotter.UseVisualStyleBackColor = True
        '
        'numSkimmerFreq
        '
        numSkimmerFreq.Location = New Point(1339, 211)
        numSkimmerFreq.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        numSkimmerFreq.Name = "numSkimmerFreq"
        numSkimmerFreq.Size = New Size(46, 23)
        numSkimmerFreq.TabIndex = 180
        numSkimmerFreq.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'Label39
        '
        Label39.AutoSize = True
        Label39.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Italic, GraphicsUnit.Point, CByte(0))
        Label39.ForeColor = Color.WhiteSmoke
        Label39.Location = New Point(259, 28)
        Label39.Name = "Label39"
        Label39.Size = New Size(474, 15)
        Label39.TabIndex = 174
        Label39.Text = "(if you enter your callsign here, you can leave it blank in the telnet-server ent" & "ries below)"
        '
        'Label50
        '
        Label50.AutoSize = True
        Label50.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label50.ForeColor = Color.Gainsboro
        Label50.Location = New Point(1170, 211)
        Label50.Name = "Label50"
        Label50.Size = New Size(157, 16)
        Label50.TabIndex = 179
        Label50.Text = "Frequency tolerance (Hz)"
        '
        'btnTogglePasswordVisibility
        '
        btnTogglePasswordVisibility.BackColor = Color.DimGray
        btnTogglePasswordVisibility.FlatAppearance.BorderSize = 0
        btnTogglePasswordVisibility.FlatStyle = FlatStyle.Flat
        btnTogglePasswordVisibility.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        btnTogglePasswordVisibility.ForeColor = Color.WhiteSmoke
        btnTogglePasswordVisibility.Location = New Point(19, 53)
        btnTogglePasswordVisibility.Name = "btnTogglePasswordVisibility"
        btnTogglePasswordVisibility.Size = New Size(186, 23)
        btnTogglePasswordVisibility.TabIndex = 173
        btnTogglePasswordVisibility.Text = "show/hide passwords"
        btnTogglePasswordVisibility.UseVisualStyleBackColor = False
        '
        'Label44
        '
        Label44.AutoSize = True
        Label44.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label44.ForeColor = Color.Gainsboro
        Label44.Location = New Point(1170, 176)
        Label44.Name = "Label44"
        Label44.Size = New Size(142, 16)
        Label44.TabIndex = 178
        Label44.Text = "Time window (minutes)"
        '
        'Button2
        '
        Button2.BackColor = Color.DimGray
        Button2.FlatAppearance.BorderSize = 0
        Button2.FlatStyle = FlatStyle.Flat
        Button2.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button2.ForeColor = Color.WhiteSmoke
        Button2.Location = New Point(211, 53)
        Button2.Name = "Button2"
        Button2.Size = New Size(186, 23)
        Button2.TabIndex = 172
        Button2.Text = "add default servers"
        Button2.UseVisualStyleBackColor = False
        '
        'numSkimmerTime
        '
        numSkimmerTime.Location = New Point(1339, 176)
        numSkimmerTime.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        numSkimmerTime.Name = "numSkimmerTime"
        numSkimmerTime.Size = New Size(46, 23)
        numSkimmerTime.TabIndex = 177
        numSkimmerTime.Value = New Decimal(New Integer() {4, 0, 0, 0})
        '
        'cbCWSkimmermode
        '
        cbCWSkimmermode.AutoSize = True
        cbCWSkimmermode.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbCWSkimmermode.ForeColor = Color.Gainsboro
        cbCWSkimmermode.Location = New Point(1145, 82)
        cbCWSkimmermode.Name = "cbCWSkimmermode"
        cbCWSkimmermode.Size = New Size(230, 20)
        cbCWSkimmermode.TabIndex = 176
        cbCWSkimmermode.Text = "use special skimmer mode for CW"
        cbCWSkimmermode.UseVisualStyleBackColor = True
        '
        'Label73
        '
        Label73.AutoSize = True
        Label73.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Italic, GraphicsUnit.Point, CByte(0))
        Label73.ForeColor = Color.WhiteSmoke
        Label73.Location = New Point(16, 462)
        Label73.Name = "Label73"
        Label73.Size = New Size(404, 15)
        Label73.TabIndex = 175
        Label73.Text = "Use <nologin> if the telnet-server does not send any welcome messages."
        '
        'tabSpotFilter
        '
        tabSpotFilter.BackColor = Color.Black
        tabSpotFilter.Controls.Add(GbContDX)
        tabSpotFilter.Controls.Add(GbBandMode)
        tabSpotFilter.Controls.Add(GbBands)
        tabSpotFilter.Controls.Add(gbModes)
        tabSpotFilter.Controls.Add(GbContSpotter)
        tabSpotFilter.Location = New Point(4, 22)
        tabSpotFilter.Name = "tabSpotFilter"
        tabSpotFilter.Size = New Size(1456, 522)
        tabSpotFilter.TabIndex = 9
        tabSpotFilter.Text = "Spot filter"
        '
        'tabSpotColors
        '
        tabSpotColors.BackColor = Color.Black
        tabSpotColors.Controls.Add(GbByFreq)
        tabSpotColors.Controls.Add(GbColorFilters)
        tabSpotColors.Location = New Point(4, 22)
        tabSpotColors.Name = "tabSpotColors"
        tabSpotColors.Size = New Size(1456, 522)
        tabSpotColors.TabIndex = 10
        tabSpotColors.Text = "Spot colors"
        '
        'tabMap
        '
        tabMap.BackColor = Color.Black
        tabMap.Controls.Add(GroupBox14)
        tabMap.Controls.Add(GroupBox3)
        tabMap.Controls.Add(Label43)
        tabMap.Controls.Add(pbMapPreview)
        tabMap.Location = New Point(4, 22)
        tabMap.Name = "tabMap"
        tabMap.Size = New Size(1456, 522)
        tabMap.TabIndex = 11
        tabMap.Text = "Map"
        '
        'GroupBox14
        '
        GroupBox14.Controls.Add(DataGridViewMapStyles)
        GroupBox14.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        GroupBox14.ForeColor = Color.Wheat
        GroupBox14.Location = New Point(15, 113)
        GroupBox14.Name = "GroupBox14"
        GroupBox14.Size = New Size(638, 362)
        GroupBox14.TabIndex = 206
        GroupBox14.TabStop = False
        GroupBox14.Text = "Color config for maps"
        '
        'DataGridViewMapStyles
        '
        DataGridViewMapStyles.BackgroundColor = Color.Black
        DataGridViewMapStyles.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewMapStyles.Location = New Point(6, 22)
        DataGridViewMapStyles.Name = "DataGridViewMapStyles"
        DataGridViewMapStyles.Size = New Size(624, 329)
        DataGridViewMapStyles.TabIndex = 199
        '
        'GroupBox3
        '
        GroupBox3.Controls.Add(cbPropagationDisabled)
        GroupBox3.Controls.Add(Label45)
        GroupBox3.Controls.Add(Label8)
        GroupBox3.Controls.Add(numMaxSpots)
        GroupBox3.Controls.Add(cbEnableISS)
        GroupBox3.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        GroupBox3.ForeColor = Color.Wheat
        GroupBox3.Location = New Point(15, 15)
        GroupBox3.Name = "GroupBox3"
        GroupBox3.Size = New Size(638, 82)
        GroupBox3.TabIndex = 205
        GroupBox3.TabStop = False
        GroupBox3.Text = "Map settings"
        '
        'cbPropagationDisabled
        '
        cbPropagationDisabled.AutoSize = True
        cbPropagationDisabled.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbPropagationDisabled.ForeColor = Color.Gainsboro
        cbPropagationDisabled.Location = New Point(282, 25)
        cbPropagationDisabled.Name = "cbPropagationDisabled"
        cbPropagationDisabled.Size = New Size(147, 20)
        cbPropagationDisabled.TabIndex = 205
        cbPropagationDisabled.Text = "disable propagation"
        cbPropagationDisabled.UseVisualStyleBackColor = True
        '
        'Label45
        '
        Label45.AutoSize = True
        Label45.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label45.ForeColor = Color.Gainsboro
        Label45.Location = New Point(6, 25)
        Label45.Name = "Label45"
        Label45.Size = New Size(153, 16)
        Label45.TabIndex = 193
        Label45.Text = "Number of spots on map"
        '
        'Label8
        '
        Label8.AutoSize = True
        Label8.BorderStyle = BorderStyle.FixedSingle
        Label8.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label8.ForeColor = Color.PaleTurquoise
        Label8.Location = New Point(145, 52)
        Label8.Name = "Label8"
        Label8.Size = New Size(12, 18)
        Label8.TabIndex = 204
        Label8.Text = "i"
        '
        'numMaxSpots
        '
        numMaxSpots.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        numMaxSpots.Location = New Point(166, 23)
        numMaxSpots.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        numMaxSpots.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        numMaxSpots.Name = "numMaxSpots"
        numMaxSpots.Size = New Size(50, 21)
        numMaxSpots.TabIndex = 192
        numMaxSpots.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'cbEnableISS
        '
        cbEnableISS.AutoSize = True
        cbEnableISS.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        cbEnableISS.ForeColor = Color.Gainsboro
        cbEnableISS.Location = New Point(9, 51)
        cbEnableISS.Name = "cbEnableISS"
        cbEnableISS.Size = New Size(129, 20)
        cbEnableISS.TabIndex = 203
        cbEnableISS.Text = "enable ISS query"
        cbEnableISS.UseVisualStyleBackColor = True
        '
        'Label43
        '
        Label43.AutoSize = True
        Label43.Font = New Drawing.Font("Microsoft Sans Serif", 9.75!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label43.ForeColor = Color.Gainsboro
        Label43.Location = New Point(676, 62)
        Label43.Name = "Label43"
        Label43.Size = New Size(84, 16)
        Label43.TabIndex = 200
        Label43.Text = "Map preview"
        '
        'pbMapPreview
        '
        pbMapPreview.Location = New Point(679, 81)
        pbMapPreview.Name = "pbMapPreview"
        pbMapPreview.Size = New Size(761, 425)
        pbMapPreview.SizeMode = PictureBoxSizeMode.Zoom
        pbMapPreview.TabIndex = 198
        pbMapPreview.TabStop = False
        '
        'tabSWL
        '
        tabSWL.BackColor = Color.Black
        tabSWL.Controls.Add(GroupBox13)
        tabSWL.Location = New Point(4, 22)
        tabSWL.Name = "tabSWL"
        tabSWL.Size = New Size(1456, 522)
        tabSWL.TabIndex = 6
        tabSWL.Text = "SWL"
        '
        'GroupBox13
        '
        GroupBox13.Controls.Add(cbSWLEnabled)
        GroupBox13.Controls.Add(cbSpecialHamBandsSWL)
        GroupBox13.Controls.Add(Label9)
        GroupBox13.Controls.Add(Label13)
        GroupBox13.Controls.Add(lblBGColorSWL)
        GroupBox13.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        GroupBox13.ForeColor = Color.Wheat
        GroupBox13.Location = New Point(15, 15)
        GroupBox13.Name = "GroupBox13"
        GroupBox13.Size = New Size(310, 177)
        GroupBox13.TabIndex = 186
        GroupBox13.TabStop = False
        GroupBox13.Text = "SWL settings"
        '
        'tabADIF
        '
        tabADIF.BackColor = Color.Black
        tabADIF.Controls.Add(gbN1MMSettings)
        tabADIF.Controls.Add(gbDXLabSettings)
        tabADIF.Controls.Add(gbQLogSettings)
        tabADIF.Controls.Add(gbTwiggerSettings)
        tabADIF.Controls.Add(gbDXLogSettings)
        tabADIF.Controls.Add(gbRUMLogNGSettings)
        tabADIF.Controls.Add(gbAlarmSettings)
        tabADIF.Controls.Add(gbSwisslogSettings)
        tabADIF.Controls.Add(GroupBox5)
        tabADIF.Controls.Add(gbLogAutoLoad)
        tabADIF.Controls.Add(btnClearAllQSOCaches)
        tabADIF.Controls.Add(gbLogHXSettings)
        tabADIF.Controls.Add(gbLog4OMSettings)
        tabADIF.Controls.Add(gbAdifSettings)
        tabADIF.Controls.Add(gbWorkedColors)
        tabADIF.Location = New Point(4, 22)
        tabADIF.Name = "tabADIF"
        tabADIF.Size = New Size(1456, 522)
        tabADIF.TabIndex = 4
        tabADIF.Text = "Log import"
        '
        'gbN1MMSettings
        '
        gbN1MMSettings.Controls.Add(lbN1MMContests)
        gbN1MMSettings.Controls.Add(Label48)
        gbN1MMSettings.Controls.Add(TableLayoutPanel4)
        gbN1MMSettings.Controls.Add(Label49)
        gbN1MMSettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbN1MMSettings.ForeColor = Color.Wheat
        gbN1MMSettings.Location = New Point(257, 377)
        gbN1MMSettings.Name = "gbN1MMSettings"
        gbN1MMSettings.Size = New Size(672, 240)
        gbN1MMSettings.TabIndex = 208
        gbN1MMSettings.TabStop = False
        gbN1MMSettings.Text = "N1MM settings"
        '
        'lbN1MMContests
        '
        lbN1MMContests.FormattingEnabled = True
        lbN1MMContests.ItemHeight = 16
        lbN1MMContests.Location = New Point(10, 107)
        lbN1MMContests.Name = "lbN1MMContests"
        lbN1MMContests.SelectionMode = SelectionMode.MultiSimple
        lbN1MMContests.Size = New Size(579, 116)
        lbN1MMContests.TabIndex = 208
        '
        'Label48
        '
        Label48.AutoSize = True
        Label48.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label48.ForeColor = Color.Gainsboro
        Label48.Location = New Point(11, 85)
        Label48.Name = "Label48"
        Label48.Size = New Size(155, 17)
        Label48.TabIndex = 206
        Label48.Text = "Select contest/dx log(s)"
        '
        'TableLayoutPanel4
        '
        TableLayoutPanel4.ColumnCount = 2
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 92.08861F))
        TableLayoutPanel4.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 7.911392F))
        TableLayoutPanel4.Controls.Add(tbN1MMPath, 0, 0)
        TableLayoutPanel4.Controls.Add(Button4, 1, 0)
        TableLayoutPanel4.Location = New Point(6, 45)
        TableLayoutPanel4.Name = "TableLayoutPanel4"
        TableLayoutPanel4.RowCount = 1
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel4.RowStyles.Add(New RowStyle(SizeType.Absolute, 29F))
        TableLayoutPanel4.Size = New Size(639, 29)
        TableLayoutPanel4.TabIndex = 205
        '
        'tbN1MMPath
        '
        tbN1MMPath.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbN1MMPath.Location = New Point(3, 3)
        tbN1MMPath.Name = "tbN1MMPath"
        tbN1MMPath.Size = New Size(579, 21)
        tbN1MMPath.TabIndex = 199
        '
        'Button4
        '
        Button4.BackColor = Color.DimGray
        Button4.FlatAppearance.BorderSize = 0
        Button4.FlatStyle = FlatStyle.Flat
        Button4.Font = New Drawing.Font("Microsoft Sans Serif", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button4.ForeColor = Color.White
        Button4.Location = New Point(591, 3)
        Button4.Name = "Button4"
        Button4.Size = New Size(40, 20)
        Button4.TabIndex = 203
        Button4.Text = "..."
        Button4.UseVisualStyleBackColor = False
        '
        'Label49
        '
        Label49.AutoSize = True
        Label49.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label49.ForeColor = Color.Gainsboro
        Label49.Location = New Point(10, 25)
        Label49.Name = "Label49"
        Label49.Size = New Size(253, 17)
        Label49.TabIndex = 201
        Label49.Text = "file location and name N1MM database" & vbCrLf
        '
        'gbDXLabSettings
        '
        gbDXLabSettings.Controls.Add(TableLayoutPanel12)
        gbDXLabSettings.Controls.Add(Label90)
        gbDXLabSettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbDXLabSettings.ForeColor = Color.Wheat
        gbDXLabSettings.Location = New Point(392, 211)
        gbDXLabSettings.Name = "gbDXLabSettings"
        gbDXLabSettings.Size = New Size(672, 100)
        gbDXLabSettings.TabIndex = 220
        gbDXLabSettings.TabStop = False
        gbDXLabSettings.Text = "DXLab settings"
        '
        'TableLayoutPanel12
        '
        TableLayoutPanel12.ColumnCount = 2
        TableLayoutPanel12.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 92.08861F))
        TableLayoutPanel12.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 7.911392F))
        TableLayoutPanel12.Controls.Add(tbDXLabPath, 0, 0)
        TableLayoutPanel12.Controls.Add(Button19, 1, 0)
        TableLayoutPanel12.Location = New Point(6, 45)
        TableLayoutPanel12.Name = "TableLayoutPanel12"
        TableLayoutPanel12.RowCount = 1
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel12.RowStyles.Add(New RowStyle(SizeType.Absolute, 29F))
        TableLayoutPanel12.Size = New Size(639, 29)
        TableLayoutPanel12.TabIndex = 205
        '
        'tbDXLabPath
        '
        tbDXLabPath.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbDXLabPath.Location = New Point(3, 3)
        tbDXLabPath.Name = "tbDXLabPath"
        tbDXLabPath.Size = New Size(579, 21)
        tbDXLabPath.TabIndex = 199
        '
        'Button19
        '
        Button19.BackColor = Color.DimGray
        Button19.FlatAppearance.BorderSize = 0
        Button19.FlatStyle = FlatStyle.Flat
        Button19.Font = New Drawing.Font("Microsoft Sans Serif", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button19.ForeColor = Color.White
        Button19.Location = New Point(591, 3)
        Button19.Name = "Button19"
        Button19.Size = New Size(40, 20)
        Button19.TabIndex = 203
        Button19.Text = "..."
        Button19.UseVisualStyleBackColor = False
        '
        'Label90
        '
        Label90.AutoSize = True
        Label90.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label90.ForeColor = Color.Gainsboro
        Label90.Location = New Point(10, 25)
        Label90.Name = "Label90"
        Label90.Size = New Size(335, 17)
        Label90.TabIndex = 201
        Label90.Text = "file location and name DXLab (DXKeeper) database"
        '
        'gbQLogSettings
        '
        gbQLogSettings.Controls.Add(TableLayoutPanel11)
        gbQLogSettings.Controls.Add(Label84)
        gbQLogSettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbQLogSettings.ForeColor = Color.Wheat
        gbQLogSettings.Location = New Point(45, 413)
        gbQLogSettings.Name = "gbQLogSettings"
        gbQLogSettings.Size = New Size(672, 100)
        gbQLogSettings.TabIndex = 219
        gbQLogSettings.TabStop = False
        gbQLogSettings.Text = "QLog settings"
        '
        'TableLayoutPanel11
        '
        TableLayoutPanel11.ColumnCount = 2
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 92.08861F))
        TableLayoutPanel11.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 7.911392F))
        TableLayoutPanel11.Controls.Add(tbQLogPath, 0, 0)
        TableLayoutPanel11.Controls.Add(Button18, 1, 0)
        TableLayoutPanel11.Location = New Point(6, 45)
        TableLayoutPanel11.Name = "TableLayoutPanel11"
        TableLayoutPanel11.RowCount = 1
        TableLayoutPanel11.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel11.RowStyles.Add(New RowStyle(SizeType.Absolute, 29F))
        TableLayoutPanel11.Size = New Size(639, 29)
        TableLayoutPanel11.TabIndex = 205
        '
        'tbQLogPath
        '
        tbQLogPath.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbQLogPath.Location = New Point(3, 3)
        tbQLogPath.Name = "tbQLogPath"
        tbQLogPath.Size = New Size(579, 21)
        tbQLogPath.TabIndex = 199
        '
        'Button18
        '
        Button18.BackColor = Color.DimGray
        Button18.FlatAppearance.BorderSize = 0
        Button18.FlatStyle = FlatStyle.Flat
        Button18.Font = New Drawing.Font("Microsoft Sans Serif", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button18.ForeColor = Color.White
        Button18.Location = New Point(591, 3)
        Button18.Name = "Button18"
        Button18.Size = New Size(40, 20)
        Button18.TabIndex = 203
        Button18.Text = "..."
        Button18.UseVisualStyleBackColor = False
        '
        'Label84
        '
        Label84.AutoSize = True
        Label84.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label84.ForeColor = Color.Gainsboro
        Label84.Location = New Point(10, 25)
        Label84.Name = "Label84"
        Label84.Size = New Size(248, 17)
        Label84.TabIndex = 201
        Label84.Text = "file location and name QLog database"
        '
        'gbTwiggerSettings
        '
        gbTwiggerSettings.Controls.Add(TableLayoutPanel10)
        gbTwiggerSettings.Controls.Add(Label83)
        gbTwiggerSettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbTwiggerSettings.ForeColor = Color.Wheat
        gbTwiggerSettings.Location = New Point(266, 133)
        gbTwiggerSettings.Name = "gbTwiggerSettings"
        gbTwiggerSettings.Size = New Size(672, 100)
        gbTwiggerSettings.TabIndex = 208
        gbTwiggerSettings.TabStop = False
        gbTwiggerSettings.Text = "Twigger settings"
        '
        'TableLayoutPanel10
        '
        TableLayoutPanel10.ColumnCount = 2
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 92.08861F))
        TableLayoutPanel10.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 7.911392F))
        TableLayoutPanel10.Controls.Add(tbTwiggerPath, 0, 0)
        TableLayoutPanel10.Controls.Add(Button17, 1, 0)
        TableLayoutPanel10.Location = New Point(6, 45)
        TableLayoutPanel10.Name = "TableLayoutPanel10"
        TableLayoutPanel10.RowCount = 1
        TableLayoutPanel10.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel10.RowStyles.Add(New RowStyle(SizeType.Absolute, 29F))
        TableLayoutPanel10.Size = New Size(639, 29)
        TableLayoutPanel10.TabIndex = 205
        '
        'tbTwiggerPath
        '
        tbTwiggerPath.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbTwiggerPath.Location = New Point(3, 3)
        tbTwiggerPath.Name = "tbTwiggerPath"
        tbTwiggerPath.Size = New Size(579, 21)
        tbTwiggerPath.TabIndex = 199
        '
        'Button17
        '
        Button17.BackColor = Color.DimGray
        Button17.FlatAppearance.BorderSize = 0
        Button17.FlatStyle = FlatStyle.Flat
        Button17.Font = New Drawing.Font("Microsoft Sans Serif", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button17.ForeColor = Color.White
        Button17.Location = New Point(591, 3)
        Button17.Name = "Button17"
        Button17.Size = New Size(40, 20)
        Button17.TabIndex = 203
        Button17.Text = "..."
        Button17.UseVisualStyleBackColor = False
        '
        'Label83
        '
        Label83.AutoSize = True
        Label83.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label83.ForeColor = Color.Gainsboro
        Label83.Location = New Point(10, 25)
        Label83.Name = "Label83"
        Label83.Size = New Size(263, 17)
        Label83.TabIndex = 201
        Label83.Text = "file location and name Twigger database"
        '
        'gbDXLogSettings
        '
        gbDXLogSettings.Controls.Add(TableLayoutPanel9)
        gbDXLogSettings.Controls.Add(Label72)
        gbDXLogSettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbDXLogSettings.ForeColor = Color.Wheat
        gbDXLogSettings.Location = New Point(650, 377)
        gbDXLogSettings.Name = "gbDXLogSettings"
        gbDXLogSettings.Size = New Size(672, 100)
        gbDXLogSettings.TabIndex = 207
        gbDXLogSettings.TabStop = False
        gbDXLogSettings.Text = "DXLog settings"
        '
        'TableLayoutPanel9
        '
        TableLayoutPanel9.ColumnCount = 2
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 92.08861F))
        TableLayoutPanel9.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 7.911392F))
        TableLayoutPanel9.Controls.Add(tbDXLogPath, 0, 0)
        TableLayoutPanel9.Controls.Add(Button16, 1, 0)
        TableLayoutPanel9.Location = New Point(6, 45)
        TableLayoutPanel9.Name = "TableLayoutPanel9"
        TableLayoutPanel9.RowCount = 1
        TableLayoutPanel9.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel9.RowStyles.Add(New RowStyle(SizeType.Absolute, 29F))
        TableLayoutPanel9.Size = New Size(639, 29)
        TableLayoutPanel9.TabIndex = 205
        '
        'tbDXLogPath
        '
        tbDXLogPath.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbDXLogPath.Location = New Point(3, 3)
        tbDXLogPath.Name = "tbDXLogPath"
        tbDXLogPath.Size = New Size(579, 21)
        tbDXLogPath.TabIndex = 199
        '
        'Button16
        '
        Button16.BackColor = Color.DimGray
        Button16.FlatAppearance.BorderSize = 0
        Button16.FlatStyle = FlatStyle.Flat
        Button16.Font = New Drawing.Font("Microsoft Sans Serif", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button16.ForeColor = Color.White
        Button16.Location = New Point(591, 3)
        Button16.Name = "Button16"
        Button16.Size = New Size(40, 20)
        Button16.TabIndex = 203
        Button16.Text = "..."
        Button16.UseVisualStyleBackColor = False
        '
        'Label72
        '
        Label72.AutoSize = True
        Label72.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label72.ForeColor = Color.Gainsboro
        Label72.Location = New Point(10, 25)
        Label72.Name = "Label72"
        Label72.Size = New Size(256, 17)
        Label72.TabIndex = 201
        Label72.Text = "file location and name DXLog database"
        '
        'gbRUMLogNGSettings
        '
        gbRUMLogNGSettings.Controls.Add(TableLayoutPanel8)
        gbRUMLogNGSettings.Controls.Add(Label69)
        gbRUMLogNGSettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbRUMLogNGSettings.ForeColor = Color.Wheat
        gbRUMLogNGSettings.Location = New Point(149, 419)
        gbRUMLogNGSettings.Name = "gbRUMLogNGSettings"
        gbRUMLogNGSettings.Size = New Size(672, 100)
        gbRUMLogNGSettings.TabIndex = 207
        gbRUMLogNGSettings.TabStop = False
        gbRUMLogNGSettings.Text = "RUMLogNG settings"
        '
        'TableLayoutPanel8
        '
        TableLayoutPanel8.ColumnCount = 2
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 92.08861F))
        TableLayoutPanel8.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 7.911392F))
        TableLayoutPanel8.Controls.Add(tbRUMLogNGPath, 0, 0)
        TableLayoutPanel8.Controls.Add(Button15, 1, 0)
        TableLayoutPanel8.Location = New Point(6, 45)
        TableLayoutPanel8.Name = "TableLayoutPanel8"
        TableLayoutPanel8.RowCount = 1
        TableLayoutPanel8.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel8.RowStyles.Add(New RowStyle(SizeType.Absolute, 29F))
        TableLayoutPanel8.Size = New Size(639, 29)
        TableLayoutPanel8.TabIndex = 205
        '
        'tbRUMLogNGPath
        '
        tbRUMLogNGPath.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbRUMLogNGPath.Location = New Point(3, 3)
        tbRUMLogNGPath.Name = "tbRUMLogNGPath"
        tbRUMLogNGPath.Size = New Size(579, 21)
        tbRUMLogNGPath.TabIndex = 199
        '
        'Button15
        '
        Button15.BackColor = Color.DimGray
        Button15.FlatAppearance.BorderSize = 0
        Button15.FlatStyle = FlatStyle.Flat
        Button15.Font = New Drawing.Font("Microsoft Sans Serif", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button15.ForeColor = Color.White
        Button15.Location = New Point(591, 3)
        Button15.Name = "Button15"
        Button15.Size = New Size(40, 20)
        Button15.TabIndex = 203
        Button15.Text = "..."
        Button15.UseVisualStyleBackColor = False
        '
        'Label69
        '
        Label69.AutoSize = True
        Label69.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label69.ForeColor = Color.Gainsboro
        Label69.Location = New Point(10, 25)
        Label69.Name = "Label69"
        Label69.Size = New Size(289, 17)
        Label69.TabIndex = 201
        Label69.Text = "file location and name RUMLogNG database"
        '
        'gbAlarmSettings
        '
        gbAlarmSettings.Controls.Add(pnlAlarmSettings)
        gbAlarmSettings.Controls.Add(cbAlarmBandMode)
        gbAlarmSettings.Controls.Add(cbAlarmBand)
        gbAlarmSettings.Controls.Add(cbAlarmDXCC)
        gbAlarmSettings.Font = New Drawing.Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        gbAlarmSettings.ForeColor = Color.Wheat
        gbAlarmSettings.Location = New Point(958, 60)
        gbAlarmSettings.Name = "gbAlarmSettings"
        gbAlarmSettings.Size = New Size(672, 208)
        gbAlarmSettings.TabIndex = 208
        gbAlarmSettings.TabStop = False
        gbAlarmSettings.Text = "Alarm settings"
        gbAlarmSettings.Visible = False
        '
        'pnlAlarmSettings
        '
        pnlAlarmSettings.BackColor = Color.Black
        pnlAlarmSettings.Controls.Add(rbAlarmNoSound)
        pnlAlarmSettings.Controls.Add(pnlCustomSoundFile)
        pnlAlarmSettings.Controls.Add(pnlNotifySettings)
        pnlAlarmSettings.Controls.Add(Button14)
        pnlAlarmSettings.Controls.Add(rbAlarmCustomSound)
        pnlAlarmSettings.Controls.Add(rbAlarmInbuiltSound)
        pnlAlarmSettings.Controls.Add(cbAlarmNotify)
        pnlAlarmSettings.Location = New Point(14, 54)
        pnlAlarmSettings.Name = "pnlAlarmSettings"
        pnlAlarmSettings.Size = New Size(481, 142)
        pnlAlarmSettings.TabIndex = 219
        '
        'rbAlarmNoSound
        '
        rbAlarmNoSound.AutoSize = True
        rbAlarmNoSound.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        rbAlarmNoSound.ForeColor = Color.WhiteSmoke
        rbAlarmNoSound.Location = New Point(274, 74)
        rbAlarmNoSound.Name = "rbAlarmNoSound"
        rbAlarmNoSound.Size = New Size(76, 19)
        rbAlarmNoSound.TabIndex = 227
        rbAlarmNoSound.TabStop = True
        rbAlarmNoSound.Text = "no sound"
        rbAlarmNoSound.UseVisualStyleBackColor = True
        '
        'pnlCustomSoundFile
        '
        pnlCustomSoundFile.Controls.Add(Label70)
        pnlCustomSoundFile.Controls.Add(TableLayoutPanel7)
        pnlCustomSoundFile.Location = New Point(6, 97)
        pnlCustomSoundFile.Name = "pnlCustomSoundFile"
        pnlCustomSoundFile.Size = New Size(474, 49)
        pnlCustomSoundFile.TabIndex = 226
        '
        'Label70
        '
        Label70.AutoSize = True
        Label70.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Label70.ForeColor = Color.Gainsboro
        Label70.Location = New Point(3, 0)
        Label70.Name = "Label70"
        Label70.Size = New Size(163, 15)
        Label70.TabIndex = 201
        Label70.Text = "custom sound file (wav/mp3)" & vbCrLf
        '
        'TableLayoutPanel7
        '
        TableLayoutPanel7.ColumnCount = 2
        TableLayoutPanel7.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 90.0862F))
        TableLayoutPanel7.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 9.913794F))
        TableLayoutPanel7.Controls.Add(tbAlarmCustomSound, 0, 0)
        TableLayoutPanel7.Controls.Add(Button13, 1, 0)
        TableLayoutPanel7.Location = New Point(6, 20)
        TableLayoutPanel7.Name = "TableLayoutPanel7"
        TableLayoutPanel7.RowCount = 1
        TableLayoutPanel7.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        TableLayoutPanel7.RowStyles.Add(New RowStyle(SizeType.Absolute, 29F))
        TableLayoutPanel7.Size = New Size(449, 29)
        TableLayoutPanel7.TabIndex = 208
        '
        'tbAlarmCustomSound
        '
        tbAlarmCustomSound.Font = New Drawing.Font("Microsoft Sans Serif", 9.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tbAlarmCustomSound.Location = New Point(3, 3)
        tbAlarmCustomSound.Name = "tbAlarmCustomSound"
        tbAlarmCustomSound.Size = New Size(398, 21)
        tbAlarmCustomSound.TabIndex = 199
        '
        'Button13
        '
        Button13.BackColor = Color.DimGray
        Button13.FlatAppearance.BorderSize = 0
        Button13.FlatStyle = FlatStyle.Flat
        Button13.Font = New Drawing.Font("Microsoft Sans Serif", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Button13.ForeColor = Color.White
        Button13.Location = New Point(407, 3)
        Button13.Name = "Button13"
        Button13.Size = New Size(31, 20)
        Button13.TabIndex = 203
        Button13.Text = "..."
        Button13.UseVisualStyleBackColor = False
        '
        'pnlNotifySettings
        '
        pnlNotifySettings.Controls.Add(Label71)
    End Sub

End Class
