Partial Class Map
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Map))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.TSMenuMaps = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemOnTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemAutostart = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemGreyline = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemSim = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuISS = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuISSAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuISSLocation = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuISSCourse = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuISSVisibility = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuBeam = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuCQ = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuITU = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuProp = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuOverlays = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuAurora = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuTimezones = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuCities = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblResetzoom = New System.Windows.Forms.Label()
        Me.TimerRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.Lbldebug = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.numAzimuth = New System.Windows.Forms.NumericUpDown()
        Me.pnlProp = New System.Windows.Forms.Panel()
        Me.cbFollowRadio = New System.Windows.Forms.CheckBox()
        Me.lblloading = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.numPropWidth = New System.Windows.Forms.NumericUpDown()
        Me.lblPropSpots = New System.Windows.Forms.Label()
        Me.numAlphaDigi = New System.Windows.Forms.NumericUpDown()
        Me.numAlphaCW = New System.Windows.Forms.NumericUpDown()
        Me.numAlphaPhone = New System.Windows.Forms.NumericUpDown()
        Me.lblDigiColor = New System.Windows.Forms.Label()
        Me.lblCWColor = New System.Windows.Forms.Label()
        Me.lblPhoneColor = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.rbPropModeDigi = New System.Windows.Forms.RadioButton()
        Me.rbPropModeCW = New System.Windows.Forms.RadioButton()
        Me.rbPropModePhone = New System.Windows.Forms.RadioButton()
        Me.numPropMinutesBack = New System.Windows.Forms.NumericUpDown()
        Me.cbPropBand = New System.Windows.Forms.ComboBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.MenuStrip1.SuspendLayout()
        CType(Me.numAzimuth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlProp.SuspendLayout()
        CType(Me.numPropWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAlphaDigi, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAlphaCW, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numAlphaPhone, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numPropMinutesBack, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.DimGray
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMenuMaps, Me.TSMenuItemOnTop, Me.TSMenuItemAutostart, Me.TSMenuItemGreyline, Me.TSMenuItemSim, Me.TSMenuISS, Me.TSMenuBeam, Me.TSMenuProp, Me.TSMenuOverlays, Me.TSMenuSetup})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1016, 24)
        Me.MenuStrip1.TabIndex = 138
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'TSMenuMaps
        '
        Me.TSMenuMaps.Name = "TSMenuMaps"
        Me.TSMenuMaps.Size = New System.Drawing.Size(48, 20)
        Me.TSMenuMaps.Text = "Maps"
        '
        'TSMenuItemOnTop
        '
        Me.TSMenuItemOnTop.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemOnTop.Name = "TSMenuItemOnTop"
        Me.TSMenuItemOnTop.Size = New System.Drawing.Size(57, 20)
        Me.TSMenuItemOnTop.Text = "On Top"
        '
        'TSMenuItemAutostart
        '
        Me.TSMenuItemAutostart.Name = "TSMenuItemAutostart"
        Me.TSMenuItemAutostart.Size = New System.Drawing.Size(68, 20)
        Me.TSMenuItemAutostart.Text = "Autostart"
        '
        'TSMenuItemGreyline
        '
        Me.TSMenuItemGreyline.Name = "TSMenuItemGreyline"
        Me.TSMenuItemGreyline.Size = New System.Drawing.Size(122, 20)
        Me.TSMenuItemGreyline.Text = "Greyline/Night/Day"
        '
        'TSMenuItemSim
        '
        Me.TSMenuItemSim.Name = "TSMenuItemSim"
        Me.TSMenuItemSim.Size = New System.Drawing.Size(123, 20)
        Me.TSMenuItemSim.Text = "Simulate Date/Time"
        '
        'TSMenuISS
        '
        Me.TSMenuISS.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMenuISSAll, Me.TSMenuISSLocation, Me.TSMenuISSCourse, Me.TSMenuISSVisibility})
        Me.TSMenuISS.Name = "TSMenuISS"
        Me.TSMenuISS.Size = New System.Drawing.Size(35, 20)
        Me.TSMenuISS.Text = "ISS"
        '
        'TSMenuISSAll
        '
        Me.TSMenuISSAll.Name = "TSMenuISSAll"
        Me.TSMenuISSAll.Size = New System.Drawing.Size(180, 22)
        Me.TSMenuISSAll.Text = "Show all ISS data"
        '
        'TSMenuISSLocation
        '
        Me.TSMenuISSLocation.Name = "TSMenuISSLocation"
        Me.TSMenuISSLocation.Size = New System.Drawing.Size(180, 22)
        Me.TSMenuISSLocation.Text = "Show ISS location"
        '
        'TSMenuISSCourse
        '
        Me.TSMenuISSCourse.Name = "TSMenuISSCourse"
        Me.TSMenuISSCourse.Size = New System.Drawing.Size(180, 22)
        Me.TSMenuISSCourse.Text = "Show course"
        '
        'TSMenuISSVisibility
        '
        Me.TSMenuISSVisibility.Name = "TSMenuISSVisibility"
        Me.TSMenuISSVisibility.Size = New System.Drawing.Size(180, 22)
        Me.TSMenuISSVisibility.Text = "Show visibility area"
        '
        'TSMenuBeam
        '
        Me.TSMenuBeam.Name = "TSMenuBeam"
        Me.TSMenuBeam.Size = New System.Drawing.Size(127, 20)
        Me.TSMenuBeam.Text = "Show beam heading"
        '
        'TSMenuCQ
        '
        Me.TSMenuCQ.Name = "TSMenuCQ"
        Me.TSMenuCQ.Size = New System.Drawing.Size(69, 20)
        Me.TSMenuCQ.Text = "CQ zones"
        '
        'TSMenuITU
        '
        Me.TSMenuITU.Name = "TSMenuITU"
        Me.TSMenuITU.Size = New System.Drawing.Size(69, 20)
        Me.TSMenuITU.Text = "ITU zones"
        '
        'TSMenuProp
        '
        Me.TSMenuProp.Name = "TSMenuProp"
        Me.TSMenuProp.Size = New System.Drawing.Size(84, 20)
        Me.TSMenuProp.Text = "Propagation"
        '
        'TSMenuOverlays
        '
        Me.TSMenuOverlays.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMenuAurora, Me.TSMenuCQ, Me.TSMenuITU, Me.TSMenuTimezones, Me.TSMenuCities})
        Me.TSMenuOverlays.Name = "TSMenuOverlays"
        Me.TSMenuOverlays.Size = New System.Drawing.Size(65, 20)
        Me.TSMenuOverlays.Text = "Overlays"
        '
        'TSMenuAurora
        '
        Me.TSMenuAurora.Name = "TSMenuAurora"
        Me.TSMenuAurora.Size = New System.Drawing.Size(55, 20)
        Me.TSMenuAurora.Text = "Aurora"
        '
        'TSMenuTimezones
        '
        Me.TSMenuTimezones.Name = "TSMenuTimezones"
        Me.TSMenuTimezones.Size = New System.Drawing.Size(180, 22)
        Me.TSMenuTimezones.Text = "Timezones"
        '
        'TSMenuCities
        '
        Me.TSMenuCities.Name = "TSMenuCities"
        Me.TSMenuCities.Size = New System.Drawing.Size(180, 22)
        Me.TSMenuCities.Text = "Cities"
        '
        'TSMenuSetup
        '
        Me.TSMenuSetup.Name = "TSMenuSetup"
        Me.TSMenuSetup.Size = New System.Drawing.Size(49, 20)
        Me.TSMenuSetup.Text = "Setup"
        '
        'lblResetzoom
        '
        Me.lblResetzoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblResetzoom.AutoSize = True
        Me.lblResetzoom.BackColor = System.Drawing.Color.SteelBlue
        Me.lblResetzoom.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblResetzoom.ForeColor = System.Drawing.Color.PowderBlue
        Me.lblResetzoom.Location = New System.Drawing.Point(929, 499)
        Me.lblResetzoom.Name = "lblResetzoom"
        Me.lblResetzoom.Size = New System.Drawing.Size(84, 18)
        Me.lblResetzoom.TabIndex = 139
        Me.lblResetzoom.Text = "reset zoom"
        Me.lblResetzoom.Visible = False
        '
        'TimerRefresh
        '
        Me.TimerRefresh.Interval = 60000
        '
        'Lbldebug
        '
        Me.Lbldebug.AutoSize = True
        Me.Lbldebug.ForeColor = System.Drawing.Color.Coral
        Me.Lbldebug.Location = New System.Drawing.Point(77, 51)
        Me.Lbldebug.Name = "Lbldebug"
        Me.Lbldebug.Size = New System.Drawing.Size(13, 13)
        Me.Lbldebug.TabIndex = 140
        Me.Lbldebug.Text = "0"
        Me.Lbldebug.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Coral
        Me.Label1.Location = New System.Drawing.Point(-2, 51)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 141
        Me.Label1.Text = "drawfromtable"
        Me.Label1.Visible = False
        '
        'numAzimuth
        '
        Me.numAzimuth.Location = New System.Drawing.Point(884, 27)
        Me.numAzimuth.Maximum = New Decimal(New Integer() {360, 0, 0, 0})
        Me.numAzimuth.Name = "numAzimuth"
        Me.numAzimuth.Size = New System.Drawing.Size(120, 20)
        Me.numAzimuth.TabIndex = 142
        Me.numAzimuth.Visible = False
        '
        'pnlProp
        '
        Me.pnlProp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlProp.BackColor = System.Drawing.Color.DarkSlateGray
        Me.pnlProp.Controls.Add(Me.cbFollowRadio)
        Me.pnlProp.Controls.Add(Me.lblloading)
        Me.pnlProp.Controls.Add(Me.Label5)
        Me.pnlProp.Controls.Add(Me.numPropWidth)
        Me.pnlProp.Controls.Add(Me.lblPropSpots)
        Me.pnlProp.Controls.Add(Me.numAlphaDigi)
        Me.pnlProp.Controls.Add(Me.numAlphaCW)
        Me.pnlProp.Controls.Add(Me.numAlphaPhone)
        Me.pnlProp.Controls.Add(Me.lblDigiColor)
        Me.pnlProp.Controls.Add(Me.lblCWColor)
        Me.pnlProp.Controls.Add(Me.lblPhoneColor)
        Me.pnlProp.Controls.Add(Me.Label4)
        Me.pnlProp.Controls.Add(Me.Label3)
        Me.pnlProp.Controls.Add(Me.Label2)
        Me.pnlProp.Controls.Add(Me.rbPropModeDigi)
        Me.pnlProp.Controls.Add(Me.rbPropModeCW)
        Me.pnlProp.Controls.Add(Me.rbPropModePhone)
        Me.pnlProp.Controls.Add(Me.numPropMinutesBack)
        Me.pnlProp.Controls.Add(Me.cbPropBand)
        Me.pnlProp.ForeColor = System.Drawing.Color.Gainsboro
        Me.pnlProp.Location = New System.Drawing.Point(799, 387)
        Me.pnlProp.Name = "pnlProp"
        Me.pnlProp.Size = New System.Drawing.Size(217, 132)
        Me.pnlProp.TabIndex = 143
        '
        'cbFollowRadio
        '
        Me.cbFollowRadio.AutoSize = True
        Me.cbFollowRadio.Location = New System.Drawing.Point(14, 3)
        Me.cbFollowRadio.Name = "cbFollowRadio"
        Me.cbFollowRadio.Size = New System.Drawing.Size(79, 17)
        Me.cbFollowRadio.TabIndex = 148
        Me.cbFollowRadio.Text = "follow radio"
        Me.cbFollowRadio.UseVisualStyleBackColor = True
        '
        'lblloading
        '
        Me.lblloading.AutoSize = True
        Me.lblloading.BackColor = System.Drawing.Color.Transparent
        Me.lblloading.ForeColor = System.Drawing.Color.Lime
        Me.lblloading.Location = New System.Drawing.Point(167, 117)
        Me.lblloading.Name = "lblloading"
        Me.lblloading.Size = New System.Drawing.Size(47, 13)
        Me.lblloading.TabIndex = 147
        Me.lblloading.Text = "loading.."
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(119, 25)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(35, 13)
        Me.Label5.TabIndex = 146
        Me.Label5.Text = "Width"
        '
        'numPropWidth
        '
        Me.numPropWidth.Location = New System.Drawing.Point(158, 23)
        Me.numPropWidth.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.numPropWidth.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numPropWidth.Name = "numPropWidth"
        Me.numPropWidth.Size = New System.Drawing.Size(47, 20)
        Me.numPropWidth.TabIndex = 145
        Me.numPropWidth.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'lblPropSpots
        '
        Me.lblPropSpots.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblPropSpots.AutoSize = True
        Me.lblPropSpots.BackColor = System.Drawing.Color.Transparent
        Me.lblPropSpots.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPropSpots.ForeColor = System.Drawing.Color.LawnGreen
        Me.lblPropSpots.Location = New System.Drawing.Point(11, 5)
        Me.lblPropSpots.Name = "lblPropSpots"
        Me.lblPropSpots.Size = New System.Drawing.Size(0, 13)
        Me.lblPropSpots.TabIndex = 144
        '
        'numAlphaDigi
        '
        Me.numAlphaDigi.Location = New System.Drawing.Point(162, 81)
        Me.numAlphaDigi.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numAlphaDigi.Name = "numAlphaDigi"
        Me.numAlphaDigi.Size = New System.Drawing.Size(41, 20)
        Me.numAlphaDigi.TabIndex = 14
        Me.numAlphaDigi.Value = New Decimal(New Integer() {120, 0, 0, 0})
        '
        'numAlphaCW
        '
        Me.numAlphaCW.Location = New System.Drawing.Point(91, 81)
        Me.numAlphaCW.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numAlphaCW.Name = "numAlphaCW"
        Me.numAlphaCW.Size = New System.Drawing.Size(41, 20)
        Me.numAlphaCW.TabIndex = 13
        Me.numAlphaCW.Value = New Decimal(New Integer() {120, 0, 0, 0})
        '
        'numAlphaPhone
        '
        Me.numAlphaPhone.Location = New System.Drawing.Point(15, 81)
        Me.numAlphaPhone.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numAlphaPhone.Name = "numAlphaPhone"
        Me.numAlphaPhone.Size = New System.Drawing.Size(41, 20)
        Me.numAlphaPhone.TabIndex = 12
        Me.numAlphaPhone.Value = New Decimal(New Integer() {120, 0, 0, 0})
        '
        'lblDigiColor
        '
        Me.lblDigiColor.BackColor = System.Drawing.Color.DarkOrchid
        Me.lblDigiColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblDigiColor.Location = New System.Drawing.Point(162, 63)
        Me.lblDigiColor.Name = "lblDigiColor"
        Me.lblDigiColor.Size = New System.Drawing.Size(40, 15)
        Me.lblDigiColor.TabIndex = 11
        '
        'lblCWColor
        '
        Me.lblCWColor.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.lblCWColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCWColor.Location = New System.Drawing.Point(91, 63)
        Me.lblCWColor.Name = "lblCWColor"
        Me.lblCWColor.Size = New System.Drawing.Size(40, 15)
        Me.lblCWColor.TabIndex = 10
        '
        'lblPhoneColor
        '
        Me.lblPhoneColor.BackColor = System.Drawing.Color.Orange
        Me.lblPhoneColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblPhoneColor.Location = New System.Drawing.Point(16, 63)
        Me.lblPhoneColor.Name = "lblPhoneColor"
        Me.lblPhoneColor.Size = New System.Drawing.Size(40, 15)
        Me.lblPhoneColor.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(112, 109)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(43, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "minutes"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(11, 109)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(27, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Last"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Band"
        '
        'rbPropModeDigi
        '
        Me.rbPropModeDigi.AutoSize = True
        Me.rbPropModeDigi.Location = New System.Drawing.Point(161, 45)
        Me.rbPropModeDigi.Name = "rbPropModeDigi"
        Me.rbPropModeDigi.Size = New System.Drawing.Size(47, 17)
        Me.rbPropModeDigi.TabIndex = 5
        Me.rbPropModeDigi.TabStop = True
        Me.rbPropModeDigi.Text = "DIGI"
        Me.rbPropModeDigi.UseVisualStyleBackColor = True
        '
        'rbPropModeCW
        '
        Me.rbPropModeCW.AutoSize = True
        Me.rbPropModeCW.Location = New System.Drawing.Point(90, 45)
        Me.rbPropModeCW.Name = "rbPropModeCW"
        Me.rbPropModeCW.Size = New System.Drawing.Size(43, 17)
        Me.rbPropModeCW.TabIndex = 4
        Me.rbPropModeCW.TabStop = True
        Me.rbPropModeCW.Text = "CW"
        Me.rbPropModeCW.UseVisualStyleBackColor = True
        '
        'rbPropModePhone
        '
        Me.rbPropModePhone.AutoSize = True
        Me.rbPropModePhone.Location = New System.Drawing.Point(15, 45)
        Me.rbPropModePhone.Name = "rbPropModePhone"
        Me.rbPropModePhone.Size = New System.Drawing.Size(56, 17)
        Me.rbPropModePhone.TabIndex = 3
        Me.rbPropModePhone.TabStop = True
        Me.rbPropModePhone.Text = "Phone"
        Me.rbPropModePhone.UseVisualStyleBackColor = True
        '
        'numPropMinutesBack
        '
        Me.numPropMinutesBack.Location = New System.Drawing.Point(54, 107)
        Me.numPropMinutesBack.Maximum = New Decimal(New Integer() {480, 0, 0, 0})
        Me.numPropMinutesBack.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numPropMinutesBack.Name = "numPropMinutesBack"
        Me.numPropMinutesBack.Size = New System.Drawing.Size(52, 20)
        Me.numPropMinutesBack.TabIndex = 2
        Me.numPropMinutesBack.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'cbPropBand
        '
        Me.cbPropBand.FormattingEnabled = True
        Me.cbPropBand.Items.AddRange(New Object() {"160 M", "80 M", "60 M", "40 M", "30 M", "20 M", "17 M", "15 M", "12 M", "10 M", "6 M", "2 M", "70 CM"})
        Me.cbPropBand.Location = New System.Drawing.Point(54, 22)
        Me.cbPropBand.Name = "cbPropBand"
        Me.cbPropBand.Size = New System.Drawing.Size(52, 21)
        Me.cbPropBand.TabIndex = 0
        Me.cbPropBand.Text = "20 M"
        '
        'Map
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1016, 519)
        Me.Controls.Add(Me.pnlProp)
        Me.Controls.Add(Me.numAzimuth)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Lbldebug)
        Me.Controls.Add(Me.lblResetzoom)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Map"
        Me.Text = "Map"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.numAzimuth, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlProp.ResumeLayout(False)
        Me.pnlProp.PerformLayout()
        CType(Me.numPropWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAlphaDigi, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAlphaCW, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numAlphaPhone, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numPropMinutesBack, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents TSMenuItemOnTop As ToolStripMenuItem
    Friend WithEvents TSMenuItemAutostart As ToolStripMenuItem
    Friend WithEvents TSMenuItemGreyline As ToolStripMenuItem
    Friend WithEvents TSMenuItemSim As ToolStripMenuItem
    Friend WithEvents lblResetzoom As Label
    Friend WithEvents TimerRefresh As System.Windows.Forms.Timer
    Friend WithEvents Lbldebug As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents TSMenuISS As ToolStripMenuItem
    Friend WithEvents TSMenuISSAll As ToolStripMenuItem
    Friend WithEvents TSMenuISSLocation As ToolStripMenuItem
    Friend WithEvents TSMenuISSCourse As ToolStripMenuItem
End Class
