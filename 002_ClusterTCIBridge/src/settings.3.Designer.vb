Partial Class settings
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart4()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(settings))
        Me.pnlNotifySettings.Controls.Add(Me.lblAutoclose)
        Me.pnlNotifySettings.Controls.Add(Me.numNotifyAutoclose)
        Me.pnlNotifySettings.Controls.Add(Me.rbNotifyBottomRight)
        Me.pnlNotifySettings.Controls.Add(Me.rbNotifyBottomLeft)
        Me.pnlNotifySettings.Controls.Add(Me.rbNotifyTopRight)
        Me.pnlNotifySettings.Controls.Add(Me.rbNotifyTopLeft)
        Me.pnlNotifySettings.Location = New System.Drawing.Point(13, 20)
        Me.pnlNotifySettings.Name = "pnlNotifySettings"
        Me.pnlNotifySettings.Size = New System.Drawing.Size(448, 42)
        Me.pnlNotifySettings.TabIndex = 225
        '
        'Label71
        '
        Me.Label71.AutoSize = True
        Me.Label71.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label71.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label71.Location = New System.Drawing.Point(433, 9)
        Me.Label71.Name = "Label71"
        Me.Label71.Size = New System.Drawing.Size(12, 13)
        Me.Label71.TabIndex = 6
        Me.Label71.Text = "s"
        '
        'lblAutoclose
        '
        Me.lblAutoclose.AutoSize = True
        Me.lblAutoclose.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAutoclose.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblAutoclose.Location = New System.Drawing.Point(332, 10)
        Me.lblAutoclose.Name = "lblAutoclose"
        Me.lblAutoclose.Size = New System.Drawing.Size(54, 13)
        Me.lblAutoclose.TabIndex = 5
        Me.lblAutoclose.Text = "Autoclose"
        '
        'numNotifyAutoclose
        '
        Me.numNotifyAutoclose.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numNotifyAutoclose.Location = New System.Drawing.Point(389, 7)
        Me.numNotifyAutoclose.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.numNotifyAutoclose.Name = "numNotifyAutoclose"
        Me.numNotifyAutoclose.Size = New System.Drawing.Size(40, 20)
        Me.numNotifyAutoclose.TabIndex = 4
        Me.numNotifyAutoclose.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'rbNotifyBottomRight
        '
        Me.rbNotifyBottomRight.AutoSize = True
        Me.rbNotifyBottomRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbNotifyBottomRight.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.rbNotifyBottomRight.Location = New System.Drawing.Point(229, 8)
        Me.rbNotifyBottomRight.Name = "rbNotifyBottomRight"
        Me.rbNotifyBottomRight.Size = New System.Drawing.Size(81, 17)
        Me.rbNotifyBottomRight.TabIndex = 3
        Me.rbNotifyBottomRight.TabStop = True
        Me.rbNotifyBottomRight.Tag = "BottomRight"
        Me.rbNotifyBottomRight.Text = "Bottom right"
        Me.rbNotifyBottomRight.UseVisualStyleBackColor = True
        '
        'rbNotifyBottomLeft
        '
        Me.rbNotifyBottomLeft.AutoSize = True
        Me.rbNotifyBottomLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbNotifyBottomLeft.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.rbNotifyBottomLeft.Location = New System.Drawing.Point(145, 8)
        Me.rbNotifyBottomLeft.Name = "rbNotifyBottomLeft"
        Me.rbNotifyBottomLeft.Size = New System.Drawing.Size(75, 17)
        Me.rbNotifyBottomLeft.TabIndex = 2
        Me.rbNotifyBottomLeft.TabStop = True
        Me.rbNotifyBottomLeft.Tag = "BottomLeft"
        Me.rbNotifyBottomLeft.Text = "Bottom left"
        Me.rbNotifyBottomLeft.UseVisualStyleBackColor = True
        '
        'rbNotifyTopRight
        '
        Me.rbNotifyTopRight.AutoSize = True
        Me.rbNotifyTopRight.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbNotifyTopRight.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.rbNotifyTopRight.Location = New System.Drawing.Point(70, 7)
        Me.rbNotifyTopRight.Name = "rbNotifyTopRight"
        Me.rbNotifyTopRight.Size = New System.Drawing.Size(67, 17)
        Me.rbNotifyTopRight.TabIndex = 1
        Me.rbNotifyTopRight.TabStop = True
        Me.rbNotifyTopRight.Tag = "TopRight"
        Me.rbNotifyTopRight.Text = "Top right"
        Me.rbNotifyTopRight.UseVisualStyleBackColor = True
        '
        'rbNotifyTopLeft
        '
        Me.rbNotifyTopLeft.AutoSize = True
        Me.rbNotifyTopLeft.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbNotifyTopLeft.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.rbNotifyTopLeft.Location = New System.Drawing.Point(3, 7)
        Me.rbNotifyTopLeft.Name = "rbNotifyTopLeft"
        Me.rbNotifyTopLeft.Size = New System.Drawing.Size(61, 17)
        Me.rbNotifyTopLeft.TabIndex = 0
        Me.rbNotifyTopLeft.TabStop = True
        Me.rbNotifyTopLeft.Tag = "TopLeft"
        Me.rbNotifyTopLeft.Text = "Top left"
        Me.rbNotifyTopLeft.UseVisualStyleBackColor = True
        '
        'Button14
        '
        Me.Button14.BackColor = System.Drawing.Color.DimGray
        Me.Button14.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button14.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button14.ForeColor = System.Drawing.Color.Gainsboro
        Me.Button14.Location = New System.Drawing.Point(357, 73)
        Me.Button14.Name = "Button14"
        Me.Button14.Size = New System.Drawing.Size(42, 23)
        Me.Button14.TabIndex = 224
        Me.Button14.Text = "play"
        Me.Button14.UseVisualStyleBackColor = False
        '
        'rbAlarmCustomSound
        '
        Me.rbAlarmCustomSound.AutoSize = True
        Me.rbAlarmCustomSound.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbAlarmCustomSound.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.rbAlarmCustomSound.Location = New System.Drawing.Point(137, 74)
        Me.rbAlarmCustomSound.Name = "rbAlarmCustomSound"
        Me.rbAlarmCustomSound.Size = New System.Drawing.Size(125, 19)
        Me.rbAlarmCustomSound.TabIndex = 223
        Me.rbAlarmCustomSound.TabStop = True
        Me.rbAlarmCustomSound.Text = "use custom sound"
        Me.rbAlarmCustomSound.UseVisualStyleBackColor = True
        '
        'rbAlarmInbuiltSound
        '
        Me.rbAlarmInbuiltSound.AutoSize = True
        Me.rbAlarmInbuiltSound.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbAlarmInbuiltSound.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.rbAlarmInbuiltSound.Location = New System.Drawing.Point(0, 74)
        Me.rbAlarmInbuiltSound.Name = "rbAlarmInbuiltSound"
        Me.rbAlarmInbuiltSound.Size = New System.Drawing.Size(118, 19)
        Me.rbAlarmInbuiltSound.TabIndex = 222
        Me.rbAlarmInbuiltSound.TabStop = True
        Me.rbAlarmInbuiltSound.Text = "use inbuilt sound"
        Me.rbAlarmInbuiltSound.UseVisualStyleBackColor = True
        '
        'cbAlarmNotify
        '
        Me.cbAlarmNotify.AutoSize = True
        Me.cbAlarmNotify.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbAlarmNotify.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbAlarmNotify.Location = New System.Drawing.Point(0, -4)
        Me.cbAlarmNotify.Name = "cbAlarmNotify"
        Me.cbAlarmNotify.Size = New System.Drawing.Size(162, 19)
        Me.cbAlarmNotify.TabIndex = 221
        Me.cbAlarmNotify.Text = "show notification window"
        Me.cbAlarmNotify.UseVisualStyleBackColor = True
        '
        'cbAlarmBandMode
        '
        Me.cbAlarmBandMode.AutoSize = True
        Me.cbAlarmBandMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbAlarmBandMode.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbAlarmBandMode.Location = New System.Drawing.Point(209, 25)
        Me.cbAlarmBandMode.Name = "cbAlarmBandMode"
        Me.cbAlarmBandMode.Size = New System.Drawing.Size(115, 19)
        Me.cbAlarmBandMode.TabIndex = 204
        Me.cbAlarmBandMode.Text = "new band/mode"
        Me.cbAlarmBandMode.UseVisualStyleBackColor = True
        '
        'cbAlarmBand
        '
        Me.cbAlarmBand.AutoSize = True
        Me.cbAlarmBand.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbAlarmBand.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbAlarmBand.Location = New System.Drawing.Point(118, 25)
        Me.cbAlarmBand.Name = "cbAlarmBand"
        Me.cbAlarmBand.Size = New System.Drawing.Size(80, 19)
        Me.cbAlarmBand.TabIndex = 203
        Me.cbAlarmBand.Text = "new band"
        Me.cbAlarmBand.UseVisualStyleBackColor = True
        '
        'cbAlarmDXCC
        '
        Me.cbAlarmDXCC.AutoSize = True
        Me.cbAlarmDXCC.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbAlarmDXCC.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.cbAlarmDXCC.Location = New System.Drawing.Point(15, 25)
        Me.cbAlarmDXCC.Name = "cbAlarmDXCC"
        Me.cbAlarmDXCC.Size = New System.Drawing.Size(85, 19)
        Me.cbAlarmDXCC.TabIndex = 202
        Me.cbAlarmDXCC.Text = "new DXCC"
        Me.cbAlarmDXCC.UseVisualStyleBackColor = True
        '
        'gbSwisslogSettings
        '
        Me.gbSwisslogSettings.Controls.Add(Me.TableLayoutPanel6)
        Me.gbSwisslogSettings.Controls.Add(Me.Label68)
        Me.gbSwisslogSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbSwisslogSettings.ForeColor = System.Drawing.Color.Wheat
        Me.gbSwisslogSettings.Location = New System.Drawing.Point(263, 144)
        Me.gbSwisslogSettings.Name = "gbSwisslogSettings"
        Me.gbSwisslogSettings.Size = New System.Drawing.Size(672, 100)
        Me.gbSwisslogSettings.TabIndex = 207
        Me.gbSwisslogSettings.TabStop = False
        Me.gbSwisslogSettings.Text = "Swisslog settings"
        '
        'TableLayoutPanel6
        '
        Me.TableLayoutPanel6.ColumnCount = 2
        Me.TableLayoutPanel6.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 92.08861!))
        Me.TableLayoutPanel6.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 7.911392!))
        Me.TableLayoutPanel6.Controls.Add(Me.tbSwisslogPath, 0, 0)
        Me.TableLayoutPanel6.Controls.Add(Me.Button11, 1, 0)
        Me.TableLayoutPanel6.Location = New System.Drawing.Point(6, 45)
        Me.TableLayoutPanel6.Name = "TableLayoutPanel6"
        Me.TableLayoutPanel6.RowCount = 1
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel6.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel6.Size = New System.Drawing.Size(639, 29)
        Me.TableLayoutPanel6.TabIndex = 205
        '
        'tbSwisslogPath
        '
        Me.tbSwisslogPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbSwisslogPath.Location = New System.Drawing.Point(3, 3)
        Me.tbSwisslogPath.Name = "tbSwisslogPath"
        Me.tbSwisslogPath.Size = New System.Drawing.Size(579, 21)
        Me.tbSwisslogPath.TabIndex = 199
        '
        'Button11
        '
        Me.Button11.BackColor = System.Drawing.Color.DimGray
        Me.Button11.FlatAppearance.BorderSize = 0
        Me.Button11.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button11.ForeColor = System.Drawing.Color.White
        Me.Button11.Location = New System.Drawing.Point(591, 3)
        Me.Button11.Name = "Button11"
        Me.Button11.Size = New System.Drawing.Size(40, 20)
        Me.Button11.TabIndex = 203
        Me.Button11.Text = "..."
        Me.Button11.UseVisualStyleBackColor = False
        '
        'Label68
        '
        Me.Label68.AutoSize = True
        Me.Label68.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label68.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label68.Location = New System.Drawing.Point(10, 25)
        Me.Label68.Name = "Label68"
        Me.Label68.Size = New System.Drawing.Size(267, 17)
        Me.Label68.TabIndex = 201
        Me.Label68.Text = "file location and name Swisslog database"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Label82)
        Me.GroupBox5.Controls.Add(Me.cbLogImportType)
        Me.GroupBox5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox5.ForeColor = System.Drawing.Color.Wheat
        Me.GroupBox5.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(193, 100)
        Me.GroupBox5.TabIndex = 218
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Log import"
        '
        'Label82
        '
        Me.Label82.AutoSize = True
        Me.Label82.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label82.Location = New System.Drawing.Point(8, 26)
        Me.Label82.Name = "Label82"
        Me.Label82.Size = New System.Drawing.Size(78, 17)
        Me.Label82.TabIndex = 216
        Me.Label82.Text = "Import type"
        '
        'cbLogImportType
        '
        Me.cbLogImportType.BackColor = System.Drawing.Color.Black
        Me.cbLogImportType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbLogImportType.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cbLogImportType.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbLogImportType.FormattingEnabled = True
        Me.cbLogImportType.Items.AddRange(New Object() {"no import", "ADIF file", "Log4OM", "LogHX3", "N1MM", "Swisslog", "RUMLogNG", "DXLog", "Twigger", "DXLab"})
        Me.cbLogImportType.Location = New System.Drawing.Point(10, 47)
        Me.cbLogImportType.Name = "cbLogImportType"
        Me.cbLogImportType.Size = New System.Drawing.Size(172, 24)
        Me.cbLogImportType.TabIndex = 215
        '
        'gbLogAutoLoad
        '
        Me.gbLogAutoLoad.Controls.Add(Me.cbAutoReloadLog)
        Me.gbLogAutoLoad.Controls.Add(Me.Label62)
        Me.gbLogAutoLoad.Controls.Add(Me.Label54)
        Me.gbLogAutoLoad.Controls.Add(Me.numLogReloadMinutes)
        Me.gbLogAutoLoad.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbLogAutoLoad.ForeColor = System.Drawing.Color.Wheat
        Me.gbLogAutoLoad.Location = New System.Drawing.Point(15, 320)
        Me.gbLogAutoLoad.Name = "gbLogAutoLoad"
        Me.gbLogAutoLoad.Size = New System.Drawing.Size(193, 74)
        Me.gbLogAutoLoad.TabIndex = 217
        Me.gbLogAutoLoad.TabStop = False
        Me.gbLogAutoLoad.Text = "Auto reload log"
        '
        'cbAutoReloadLog
        '
        Me.cbAutoReloadLog.AutoSize = True
        Me.cbAutoReloadLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbAutoReloadLog.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbAutoReloadLog.Location = New System.Drawing.Point(9, 23)
        Me.cbAutoReloadLog.Name = "cbAutoReloadLog"
        Me.cbAutoReloadLog.Size = New System.Drawing.Size(148, 21)
        Me.cbAutoReloadLog.TabIndex = 213
        Me.cbAutoReloadLog.Text = "auto refresh/reload"
        Me.cbAutoReloadLog.UseVisualStyleBackColor = True
        '
        'Label62
        '
        Me.Label62.AutoSize = True
        Me.Label62.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label62.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label62.Location = New System.Drawing.Point(27, 46)
        Me.Label62.Name = "Label62"
        Me.Label62.Size = New System.Drawing.Size(35, 15)
        Me.Label62.TabIndex = 216
        Me.Label62.Text = "every"
        '
        'Label54
        '
        Me.Label54.AutoSize = True
        Me.Label54.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label54.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label54.Location = New System.Drawing.Point(131, 46)
        Me.Label54.Name = "Label54"
        Me.Label54.Size = New System.Drawing.Size(51, 15)
        Me.Label54.TabIndex = 215
        Me.Label54.Text = "minutes"
        '
        'numLogReloadMinutes
        '
        Me.numLogReloadMinutes.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numLogReloadMinutes.Location = New System.Drawing.Point(67, 44)
        Me.numLogReloadMinutes.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.numLogReloadMinutes.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numLogReloadMinutes.Name = "numLogReloadMinutes"
        Me.numLogReloadMinutes.Size = New System.Drawing.Size(58, 23)
        Me.numLogReloadMinutes.TabIndex = 214
        Me.numLogReloadMinutes.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numLogReloadMinutes.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'btnClearAllQSOCaches
        '
        Me.btnClearAllQSOCaches.BackColor = System.Drawing.Color.DimGray
        Me.btnClearAllQSOCaches.FlatAppearance.BorderSize = 0
        Me.btnClearAllQSOCaches.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClearAllQSOCaches.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.btnClearAllQSOCaches.Location = New System.Drawing.Point(1294, 15)
        Me.btnClearAllQSOCaches.Name = "btnClearAllQSOCaches"
        Me.btnClearAllQSOCaches.Size = New System.Drawing.Size(148, 23)
        Me.btnClearAllQSOCaches.TabIndex = 212
        Me.btnClearAllQSOCaches.Text = "clear all cache files"
        Me.btnClearAllQSOCaches.UseVisualStyleBackColor = False
        '
        'gbLogHXSettings
        '
        Me.gbLogHXSettings.Controls.Add(Me.cbLogHXTable)
        Me.gbLogHXSettings.Controls.Add(Me.Label47)
        Me.gbLogHXSettings.Controls.Add(Me.TableLayoutPanel3)
        Me.gbLogHXSettings.Controls.Add(Me.Label46)
        Me.gbLogHXSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbLogHXSettings.ForeColor = System.Drawing.Color.Wheat
        Me.gbLogHXSettings.Location = New System.Drawing.Point(294, 256)
        Me.gbLogHXSettings.Name = "gbLogHXSettings"
        Me.gbLogHXSettings.Size = New System.Drawing.Size(672, 122)
        Me.gbLogHXSettings.TabIndex = 207
        Me.gbLogHXSettings.TabStop = False
        Me.gbLogHXSettings.Text = "LogHX settings"
        '
        'cbLogHXTable
        '
        Me.cbLogHXTable.FormattingEnabled = True
        Me.cbLogHXTable.Location = New System.Drawing.Point(147, 85)
        Me.cbLogHXTable.Name = "cbLogHXTable"
        Me.cbLogHXTable.Size = New System.Drawing.Size(212, 24)
        Me.cbLogHXTable.TabIndex = 207
        '
        'Label47
        '
        Me.Label47.AutoSize = True
        Me.Label47.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label47.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label47.Location = New System.Drawing.Point(11, 85)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(120, 17)
        Me.Label47.TabIndex = 206
        Me.Label47.Text = "Select table in log"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 92.08861!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 7.911392!))
        Me.TableLayoutPanel3.Controls.Add(Me.tbLogHXPath, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.Button3, 1, 0)
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(6, 45)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 1
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(639, 29)
        Me.TableLayoutPanel3.TabIndex = 205
        '
        'tbLogHXPath
        '
        Me.tbLogHXPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbLogHXPath.Location = New System.Drawing.Point(3, 3)
        Me.tbLogHXPath.Name = "tbLogHXPath"
        Me.tbLogHXPath.Size = New System.Drawing.Size(579, 21)
        Me.tbLogHXPath.TabIndex = 199
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.Color.DimGray
        Me.Button3.FlatAppearance.BorderSize = 0
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.ForeColor = System.Drawing.Color.White
        Me.Button3.Location = New System.Drawing.Point(591, 3)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(40, 20)
        Me.Button3.TabIndex = 203
        Me.Button3.Text = "..."
        Me.Button3.UseVisualStyleBackColor = False
        '
        'Label46
        '
        Me.Label46.AutoSize = True
        Me.Label46.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label46.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label46.Location = New System.Drawing.Point(10, 25)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(264, 17)
        Me.Label46.TabIndex = 201
        Me.Label46.Text = "file location and name LogHX3 database" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'gbLog4OMSettings
        '
        Me.gbLog4OMSettings.Controls.Add(Me.TableLayoutPanel2)
        Me.gbLog4OMSettings.Controls.Add(Me.Label42)
        Me.gbLog4OMSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbLog4OMSettings.ForeColor = System.Drawing.Color.Wheat
        Me.gbLog4OMSettings.Location = New System.Drawing.Point(257, 271)
        Me.gbLog4OMSettings.Name = "gbLog4OMSettings"
        Me.gbLog4OMSettings.Size = New System.Drawing.Size(672, 100)
        Me.gbLog4OMSettings.TabIndex = 206
        Me.gbLog4OMSettings.TabStop = False
        Me.gbLog4OMSettings.Text = "Log4OM settings"
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 92.08861!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 7.911392!))
        Me.TableLayoutPanel2.Controls.Add(Me.tbLog4OMPath, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.btnBrowseSQLiteDatabase, 1, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(6, 45)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(639, 29)
        Me.TableLayoutPanel2.TabIndex = 205
        '
        'tbLog4OMPath
        '
        Me.tbLog4OMPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbLog4OMPath.Location = New System.Drawing.Point(3, 3)
        Me.tbLog4OMPath.Name = "tbLog4OMPath"
        Me.tbLog4OMPath.Size = New System.Drawing.Size(579, 21)
        Me.tbLog4OMPath.TabIndex = 199
        '
        'btnBrowseSQLiteDatabase
        '
        Me.btnBrowseSQLiteDatabase.BackColor = System.Drawing.Color.DimGray
        Me.btnBrowseSQLiteDatabase.FlatAppearance.BorderSize = 0
        Me.btnBrowseSQLiteDatabase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBrowseSQLiteDatabase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowseSQLiteDatabase.ForeColor = System.Drawing.Color.White
        Me.btnBrowseSQLiteDatabase.Location = New System.Drawing.Point(591, 3)
        Me.btnBrowseSQLiteDatabase.Name = "btnBrowseSQLiteDatabase"
        Me.btnBrowseSQLiteDatabase.Size = New System.Drawing.Size(40, 20)
        Me.btnBrowseSQLiteDatabase.TabIndex = 203
        Me.btnBrowseSQLiteDatabase.Text = "..."
        Me.btnBrowseSQLiteDatabase.UseVisualStyleBackColor = False
        '
        'Label42
        '
        Me.Label42.AutoSize = True
        Me.Label42.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label42.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label42.Location = New System.Drawing.Point(10, 25)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(314, 17)
        Me.Label42.TabIndex = 201
        Me.Label42.Text = "file location and name Log4OM SQLite database"
        '
        'gbAdifSettings
        '
        Me.gbAdifSettings.Controls.Add(Me.Label36)
        Me.gbAdifSettings.Controls.Add(Me.TableLayoutPanel1)
        Me.gbAdifSettings.Controls.Add(Me.Label38)
        Me.gbAdifSettings.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbAdifSettings.ForeColor = System.Drawing.Color.Wheat
        Me.gbAdifSettings.Location = New System.Drawing.Point(241, 15)
        Me.gbAdifSettings.Name = "gbAdifSettings"
        Me.gbAdifSettings.Size = New System.Drawing.Size(672, 100)
        Me.gbAdifSettings.TabIndex = 205
        Me.gbAdifSettings.TabStop = False
        Me.gbAdifSettings.Text = "ADIF settings"
        '
        'Label36
        '
        Me.Label36.AutoSize = True
        Me.Label36.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label36.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label36.Location = New System.Drawing.Point(10, 25)
        Me.Label36.Name = "Label36"
        Me.Label36.Size = New System.Drawing.Size(146, 17)
        Me.Label36.TabIndex = 200
        Me.Label36.Text = "file location and name"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 92.08861!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 7.911392!))
        Me.TableLayoutPanel1.Controls.Add(Me.tbAdifPath, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnBrowseAdifFile, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(6, 45)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 29.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(639, 29)
        Me.TableLayoutPanel1.TabIndex = 204
        '
        'tbAdifPath
        '
        Me.tbAdifPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbAdifPath.Location = New System.Drawing.Point(3, 3)
        Me.tbAdifPath.Name = "tbAdifPath"
        Me.tbAdifPath.Size = New System.Drawing.Size(579, 21)
        Me.tbAdifPath.TabIndex = 199
        '
        'btnBrowseAdifFile
        '
        Me.btnBrowseAdifFile.BackColor = System.Drawing.Color.DimGray
        Me.btnBrowseAdifFile.FlatAppearance.BorderSize = 0
        Me.btnBrowseAdifFile.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBrowseAdifFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBrowseAdifFile.ForeColor = System.Drawing.Color.White
        Me.btnBrowseAdifFile.Location = New System.Drawing.Point(591, 3)
        Me.btnBrowseAdifFile.Name = "btnBrowseAdifFile"
        Me.btnBrowseAdifFile.Size = New System.Drawing.Size(40, 20)
        Me.btnBrowseAdifFile.TabIndex = 203
        Me.btnBrowseAdifFile.Text = "..."
        Me.btnBrowseAdifFile.UseVisualStyleBackColor = False
        '
        'Label38
        '
        Me.Label38.AutoSize = True
        Me.Label38.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label38.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label38.Location = New System.Drawing.Point(7, 77)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(342, 15)
        Me.Label38.TabIndex = 202
        Me.Label38.Text = "if empty, file name all.adi in the program directory will be used"
        '
        'tabPST
        '
        Me.tabPST.BackColor = System.Drawing.Color.Black
        Me.tabPST.Controls.Add(Me.GroupBox2)
        Me.tabPST.Controls.Add(Me.GbPstRot)
        Me.tabPST.Location = New System.Drawing.Point(4, 22)
        Me.tabPST.Name = "tabPST"
        Me.tabPST.Size = New System.Drawing.Size(1456, 522)
        Me.tabPST.TabIndex = 5
        Me.tabPST.Text = "PST Rotator"
        '
        'tabTelnetOutput
        '
        Me.tabTelnetOutput.BackColor = System.Drawing.Color.Black
        Me.tabTelnetOutput.Controls.Add(Me.GroupBox12)
        Me.tabTelnetOutput.Location = New System.Drawing.Point(4, 22)
        Me.tabTelnetOutput.Name = "tabTelnetOutput"
        Me.tabTelnetOutput.Size = New System.Drawing.Size(1456, 522)
        Me.tabTelnetOutput.TabIndex = 7
        Me.tabTelnetOutput.Text = "Telnet output"
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.cbTelnetOutputNoLogin)
        Me.GroupBox12.Controls.Add(Me.cbTelnetOutputRaw)
        Me.GroupBox12.Controls.Add(Me.Label65)
        Me.GroupBox12.Controls.Add(Me.cbEnableTelnetOutput)
        Me.GroupBox12.Controls.Add(Me.Label31)
        Me.GroupBox12.Controls.Add(Me.Label28)
        Me.GroupBox12.Controls.Add(Me.Label29)
        Me.GroupBox12.Controls.Add(Me.Label30)
        Me.GroupBox12.Controls.Add(Me.tbTelnetOutputIP)
        Me.GroupBox12.Controls.Add(Me.nupTelnetOutputPort)
        Me.GroupBox12.Controls.Add(Me.cbTelnetSpotForwardTo)
        Me.GroupBox12.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox12.ForeColor = System.Drawing.Color.Wheat
        Me.GroupBox12.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(706, 209)
        Me.GroupBox12.TabIndex = 197
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "Telnet output - pass through"
        '
        'cbTelnetOutputNoLogin
        '
        Me.cbTelnetOutputNoLogin.AutoSize = True
        Me.cbTelnetOutputNoLogin.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbTelnetOutputNoLogin.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbTelnetOutputNoLogin.Location = New System.Drawing.Point(33, 173)
        Me.cbTelnetOutputNoLogin.Name = "cbTelnetOutputNoLogin"
        Me.cbTelnetOutputNoLogin.Size = New System.Drawing.Size(120, 17)
        Me.cbTelnetOutputNoLogin.TabIndex = 199
        Me.cbTelnetOutputNoLogin.Text = "no login on connect"
        Me.cbTelnetOutputNoLogin.UseVisualStyleBackColor = True
        '
        'cbTelnetOutputRaw
        '
        Me.cbTelnetOutputRaw.AutoSize = True
        Me.cbTelnetOutputRaw.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbTelnetOutputRaw.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbTelnetOutputRaw.Location = New System.Drawing.Point(33, 150)
        Me.cbTelnetOutputRaw.Name = "cbTelnetOutputRaw"
        Me.cbTelnetOutputRaw.Size = New System.Drawing.Size(184, 17)
        Me.cbTelnetOutputRaw.TabIndex = 198
        Me.cbTelnetOutputRaw.Text = "raw (no filtering, no deduplication)"
        Me.cbTelnetOutputRaw.UseVisualStyleBackColor = True
        '
        'Label65
        '
        Me.Label65.AutoSize = True
        Me.Label65.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label65.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label65.Location = New System.Drawing.Point(250, 53)
        Me.Label65.Name = "Label65"
        Me.Label65.Size = New System.Drawing.Size(399, 60)
        Me.Label65.TabIndex = 197
        Me.Label65.Text = resources.GetString("Label65.Text")
        '
        'tabUDOutput
        '
        Me.tabUDOutput.BackColor = System.Drawing.Color.Black
        Me.tabUDOutput.Controls.Add(Me.GroupBox11)
        Me.tabUDOutput.Location = New System.Drawing.Point(4, 22)
        Me.tabUDOutput.Name = "tabUDOutput"
        Me.tabUDOutput.Size = New System.Drawing.Size(1456, 522)
        Me.tabUDOutput.TabIndex = 8
        Me.tabUDOutput.Text = "UDP output"
        '
        'GroupBox11
        '
        Me.GroupBox11.Controls.Add(Me.cbUDPSendAll)
        Me.GroupBox11.Controls.Add(Me.numUDPPort)
        Me.GroupBox11.Controls.Add(Me.Label41)
        Me.GroupBox11.Controls.Add(Me.cbEnableUDP)
        Me.GroupBox11.Controls.Add(Me.Label12)
        Me.GroupBox11.Controls.Add(Me.tbUDPIP)
        Me.GroupBox11.Controls.Add(Me.Label7)
        Me.GroupBox11.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox11.ForeColor = System.Drawing.Color.Wheat
        Me.GroupBox11.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(748, 271)
        Me.GroupBox11.TabIndex = 149
        Me.GroupBox11.TabStop = False
        Me.GroupBox11.Text = "UDP Output"
        '
        'cbUDPSendAll
        '
        Me.cbUDPSendAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbUDPSendAll.AutoSize = True
        Me.cbUDPSendAll.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbUDPSendAll.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbUDPSendAll.Location = New System.Drawing.Point(19, 124)
        Me.cbUDPSendAll.Name = "cbUDPSendAll"
        Me.cbUDPSendAll.Size = New System.Drawing.Size(161, 21)
        Me.cbUDPSendAll.TabIndex = 151
        Me.cbUDPSendAll.Text = "send all filtered spots"
        Me.cbUDPSendAll.UseVisualStyleBackColor = True
        '
        'numUDPPort
        '
        Me.numUDPPort.Location = New System.Drawing.Point(71, 85)
        Me.numUDPPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.numUDPPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numUDPPort.Name = "numUDPPort"
        Me.numUDPPort.Size = New System.Drawing.Size(100, 23)
        Me.numUDPPort.TabIndex = 150
        Me.numUDPPort.Value = New Decimal(New Integer() {12060, 0, 0, 0})
        '
        'Label41
        '
        Me.Label41.AutoSize = True
        Me.Label41.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label41.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label41.Location = New System.Drawing.Point(195, 32)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(311, 225)
        Me.Label41.TabIndex = 149
        Me.Label41.Text = resources.GetString("Label41.Text")
        '
        'tabWebserver
        '
        Me.tabWebserver.BackColor = System.Drawing.Color.Black
        Me.tabWebserver.Controls.Add(Me.GroupBox16)
        Me.tabWebserver.Location = New System.Drawing.Point(4, 22)
        Me.tabWebserver.Name = "tabWebserver"
        Me.tabWebserver.Size = New System.Drawing.Size(1456, 522)
        Me.tabWebserver.TabIndex = 3
        Me.tabWebserver.Text = "Webserver"
        '
        'GroupBox16
        '
        Me.GroupBox16.Controls.Add(Me.Label89)
        Me.GroupBox16.Controls.Add(Me.Label88)
        Me.GroupBox16.Controls.Add(Me.numMapSpotRectHeightScale)
        Me.GroupBox16.Controls.Add(Me.Label87)
        Me.GroupBox16.Controls.Add(Me.numMapSpotRectWidthScale)
        Me.GroupBox16.Controls.Add(Me.Label86)
        Me.GroupBox16.Controls.Add(Me.numMapSpotFontScale)
        Me.GroupBox16.Controls.Add(Me.Label85)
        Me.GroupBox16.Controls.Add(Me.cbWebEnabled)
        Me.GroupBox16.Controls.Add(Me.tbWeburl)
        Me.GroupBox16.Controls.Add(Me.Button1)
        Me.GroupBox16.Controls.Add(Me.GroupBox1)
        Me.GroupBox16.Controls.Add(Me.TableLayoutPanel5)
        Me.GroupBox16.Controls.Add(Me.numWebPort)
        Me.GroupBox16.Controls.Add(Me.Label17)
        Me.GroupBox16.Controls.Add(Me.Label15)
        Me.GroupBox16.Controls.Add(Me.Label14)
        Me.GroupBox16.Controls.Add(Me.tbWebIP)
        Me.GroupBox16.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox16.ForeColor = System.Drawing.Color.Wheat
        Me.GroupBox16.Location = New System.Drawing.Point(15, 15)
        Me.GroupBox16.Name = "GroupBox16"
        Me.GroupBox16.Size = New System.Drawing.Size(1428, 492)
        Me.GroupBox16.TabIndex = 206
        Me.GroupBox16.TabStop = False
        Me.GroupBox16.Text = "Webserver settings"
        '
        'Label89
        '
        Me.Label89.AutoSize = True
        Me.Label89.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label89.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label89.Location = New System.Drawing.Point(1036, 132)
        Me.Label89.Name = "Label89"
        Me.Label89.Size = New System.Drawing.Size(43, 16)
        Me.Label89.TabIndex = 213
        Me.Label89.Text = "height"
        '
        'Label88
        '
        Me.Label88.AutoSize = True
        Me.Label88.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label88.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label88.Location = New System.Drawing.Point(1036, 99)
        Me.Label88.Name = "Label88"
        Me.Label88.Size = New System.Drawing.Size(37, 16)
        Me.Label88.TabIndex = 212
        Me.Label88.Text = "width"
        '
        'numMapSpotRectHeightScale
        '
        Me.numMapSpotRectHeightScale.DecimalPlaces = 1
        Me.numMapSpotRectHeightScale.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numMapSpotRectHeightScale.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numMapSpotRectHeightScale.Location = New System.Drawing.Point(970, 130)
        Me.numMapSpotRectHeightScale.Maximum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.numMapSpotRectHeightScale.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numMapSpotRectHeightScale.Name = "numMapSpotRectHeightScale"
        Me.numMapSpotRectHeightScale.Size = New System.Drawing.Size(60, 22)
        Me.numMapSpotRectHeightScale.TabIndex = 211
        Me.numMapSpotRectHeightScale.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label87
        '
        Me.Label87.AutoSize = True
        Me.Label87.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label87.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label87.Location = New System.Drawing.Point(746, 132)
        Me.Label87.Name = "Label87"
        Me.Label87.Size = New System.Drawing.Size(213, 16)
        Me.Label87.TabIndex = 210
        Me.Label87.Text = "Scaling rectangle for spots on map"
        '
        'numMapSpotRectWidthScale
        '
        Me.numMapSpotRectWidthScale.DecimalPlaces = 1
        Me.numMapSpotRectWidthScale.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numMapSpotRectWidthScale.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numMapSpotRectWidthScale.Location = New System.Drawing.Point(970, 97)
        Me.numMapSpotRectWidthScale.Maximum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.numMapSpotRectWidthScale.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numMapSpotRectWidthScale.Name = "numMapSpotRectWidthScale"
        Me.numMapSpotRectWidthScale.Size = New System.Drawing.Size(60, 22)
        Me.numMapSpotRectWidthScale.TabIndex = 209
        Me.numMapSpotRectWidthScale.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label86
        '
        Me.Label86.AutoSize = True
        Me.Label86.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label86.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label86.Location = New System.Drawing.Point(746, 99)
        Me.Label86.Name = "Label86"
        Me.Label86.Size = New System.Drawing.Size(213, 16)
        Me.Label86.TabIndex = 208
        Me.Label86.Text = "Scaling rectangle for spots on map"
        '
        'numMapSpotFontScale
        '
        Me.numMapSpotFontScale.DecimalPlaces = 1
        Me.numMapSpotFontScale.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numMapSpotFontScale.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numMapSpotFontScale.Location = New System.Drawing.Point(970, 63)
        Me.numMapSpotFontScale.Maximum = New Decimal(New Integer() {3, 0, 0, 0})
        Me.numMapSpotFontScale.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numMapSpotFontScale.Name = "numMapSpotFontScale"
        Me.numMapSpotFontScale.Size = New System.Drawing.Size(60, 22)
        Me.numMapSpotFontScale.TabIndex = 207
        Me.numMapSpotFontScale.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label85
        '
        Me.Label85.AutoSize = True
        Me.Label85.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label85.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label85.Location = New System.Drawing.Point(746, 67)
        Me.Label85.Name = "Label85"
        Me.Label85.Size = New System.Drawing.Size(124, 16)
        Me.Label85.TabIndex = 206
        Me.Label85.Text = "Scaling font on map"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Button7)
        Me.GroupBox1.Controls.Add(Me.Button6)
        Me.GroupBox1.Controls.Add(Me.Button5)
        Me.GroupBox1.Controls.Add(Me.lblARGBColor)
        Me.GroupBox1.Controls.Add(Me.numARGBAlpha)
        Me.GroupBox1.Controls.Add(Me.tbARGBValue)
        Me.GroupBox1.Controls.Add(Me.Label56)
        Me.GroupBox1.Controls.Add(Me.Label55)
        Me.GroupBox1.Controls.Add(Me.Label53)
        Me.GroupBox1.Controls.Add(Me.lblRGBColor)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.Color.Wheat
        Me.GroupBox1.Location = New System.Drawing.Point(749, 206)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(531, 169)
        Me.GroupBox1.TabIndex = 199
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "ARGB value calculator/picker"
        '
        'Button7
        '
        Me.Button7.BackColor = System.Drawing.Color.DimGray
        Me.Button7.FlatAppearance.BorderSize = 0
        Me.Button7.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button7.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Button7.Location = New System.Drawing.Point(352, 131)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(161, 23)
        Me.Button7.TabIndex = 207
        Me.Button7.Text = "use for Beam center"
        Me.Button7.UseVisualStyleBackColor = False
        '
        'Button6
        '
        Me.Button6.BackColor = System.Drawing.Color.DimGray
        Me.Button6.FlatAppearance.BorderSize = 0
        Me.Button6.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button6.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Button6.Location = New System.Drawing.Point(185, 131)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(161, 23)
        Me.Button6.TabIndex = 206
        Me.Button6.Text = "use for Beam"
        Me.Button6.UseVisualStyleBackColor = False
        '
        'Button5
        '
        Me.Button5.BackColor = System.Drawing.Color.DimGray
        Me.Button5.FlatAppearance.BorderSize = 0
        Me.Button5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button5.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Button5.Location = New System.Drawing.Point(18, 131)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(161, 23)
        Me.Button5.TabIndex = 205
        Me.Button5.Text = "use for Greyline"
        Me.Button5.UseVisualStyleBackColor = False
        '
        'lblARGBColor
        '
        Me.lblARGBColor.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblARGBColor.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblARGBColor.Location = New System.Drawing.Point(300, 94)
        Me.lblARGBColor.Name = "lblARGBColor"
        Me.lblARGBColor.Size = New System.Drawing.Size(117, 21)
        Me.lblARGBColor.TabIndex = 204
        '
        'numARGBAlpha
        '
        Me.numARGBAlpha.Location = New System.Drawing.Point(164, 59)
        Me.numARGBAlpha.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        Me.numARGBAlpha.Name = "numARGBAlpha"
        Me.numARGBAlpha.Size = New System.Drawing.Size(117, 23)
        Me.numARGBAlpha.TabIndex = 203
        Me.numARGBAlpha.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'tbARGBValue
        '
        Me.tbARGBValue.Enabled = False
        Me.tbARGBValue.Location = New System.Drawing.Point(164, 93)
        Me.tbARGBValue.Name = "tbARGBValue"
        Me.tbARGBValue.Size = New System.Drawing.Size(117, 23)
        Me.tbARGBValue.TabIndex = 202
        '
        'Label56
        '
        Me.Label56.AutoSize = True
        Me.Label56.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label56.Location = New System.Drawing.Point(15, 96)
        Me.Label56.Name = "Label56"
        Me.Label56.Size = New System.Drawing.Size(128, 17)
        Me.Label56.TabIndex = 201
        Me.Label56.Text = "ARGB value / color"
        '
        'Label55
        '
        Me.Label55.AutoSize = True
        Me.Label55.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label55.Location = New System.Drawing.Point(15, 62)
        Me.Label55.Name = "Label55"
        Me.Label55.Size = New System.Drawing.Size(132, 17)
        Me.Label55.TabIndex = 200
        Me.Label55.Text = "select transparency"
        '
        'Label53
        '
        Me.Label53.AutoSize = True
        Me.Label53.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Label53.Location = New System.Drawing.Point(15, 29)
        Me.Label53.Name = "Label53"
        Me.Label53.Size = New System.Drawing.Size(80, 17)
        Me.Label53.TabIndex = 199
        Me.Label53.Text = "pick a color"
        '
        'lblRGBColor
        '
        Me.lblRGBColor.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblRGBColor.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblRGBColor.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblRGBColor.Location = New System.Drawing.Point(164, 27)
        Me.lblRGBColor.Name = "lblRGBColor"
        Me.lblRGBColor.Size = New System.Drawing.Size(117, 21)
        Me.lblRGBColor.TabIndex = 198
        '
        'TableLayoutPanel5
        '
        Me.TableLayoutPanel5.ColumnCount = 3
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel5.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.TableLayoutPanel5.Controls.Add(Me.lblLon, 1, 4)
        Me.TableLayoutPanel5.Controls.Add(Me.Button10, 2, 12)
        Me.TableLayoutPanel5.Controls.Add(Me.Button8, 2, 10)
        Me.TableLayoutPanel5.Controls.Add(Me.Button9, 2, 11)
        Me.TableLayoutPanel5.Controls.Add(Me.tbBeamColorCenter, 1, 12)
        Me.TableLayoutPanel5.Controls.Add(Me.tbGreylineColor, 1, 10)
        Me.TableLayoutPanel5.Controls.Add(Me.cbWebBeam, 0, 2)
        Me.TableLayoutPanel5.Controls.Add(Me.cbWebISS, 1, 2)
        Me.TableLayoutPanel5.Controls.Add(Me.tbBeamColor, 1, 11)
        Me.TableLayoutPanel5.Controls.Add(Me.Label61, 0, 12)
        Me.TableLayoutPanel5.Controls.Add(Me.cbWebSpots, 0, 1)
        Me.TableLayoutPanel5.Controls.Add(Me.Label60, 0, 11)
        Me.TableLayoutPanel5.Controls.Add(Me.Label59, 0, 10)
        Me.TableLayoutPanel5.Controls.Add(Me.Label3, 0, 3)
        Me.TableLayoutPanel5.Controls.Add(Me.FlowLayoutPanelGreyline, 0, 0)
        Me.TableLayoutPanel5.Controls.Add(Me.cbWebBlobs, 1, 0)
        Me.TableLayoutPanel5.Controls.Add(Me.cbWebHires, 1, 1)
        Me.TableLayoutPanel5.Controls.Add(Me.numContrast, 1, 9)
        Me.TableLayoutPanel5.Controls.Add(Me.Label58, 0, 9)
        Me.TableLayoutPanel5.Controls.Add(Me.Label5, 0, 4)
        Me.TableLayoutPanel5.Controls.Add(Me.numBrightness, 1, 8)
        Me.TableLayoutPanel5.Controls.Add(Me.Label57, 0, 8)
        Me.TableLayoutPanel5.Controls.Add(Me.Label16, 0, 5)
        Me.TableLayoutPanel5.Controls.Add(Me.comboWebMap, 1, 5)
        Me.TableLayoutPanel5.Controls.Add(Me.Label6, 0, 6)
        Me.TableLayoutPanel5.Controls.Add(Me.nupWebZoom, 1, 6)
        Me.TableLayoutPanel5.Controls.Add(Me.lblLat, 1, 3)
        Me.TableLayoutPanel5.Controls.Add(Me.cbRenderProp, 0, 13)
        Me.TableLayoutPanel5.Controls.Add(Me.cbRenderAurora, 1, 13)
        Me.TableLayoutPanel5.Location = New System.Drawing.Point(269, 61)
        Me.TableLayoutPanel5.Name = "TableLayoutPanel5"
        Me.TableLayoutPanel5.RowCount = 14
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel5.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel5.Size = New System.Drawing.Size(435, 343)
        Me.TableLayoutPanel5.TabIndex = 204
        '
        'lblLon
        '
        Me.lblLon.AutoSize = True
        Me.lblLon.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.lblLon.Location = New System.Drawing.Point(235, 95)
        Me.lblLon.Name = "lblLon"
        Me.lblLon.Size = New System.Drawing.Size(16, 17)
        Me.lblLon.TabIndex = 209
        Me.lblLon.Text = "0"
        '
        'Button10
        '
        Me.Button10.BackColor = System.Drawing.Color.DimGray
        Me.Button10.FlatAppearance.BorderSize = 0
        Me.Button10.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button10.ForeColor = System.Drawing.Color.Gainsboro
        Me.Button10.Location = New System.Drawing.Point(412, 287)
        Me.Button10.Name = "Button10"
        Me.Button10.Size = New System.Drawing.Size(19, 23)
        Me.Button10.TabIndex = 207
        Me.Button10.Text = "x"
        Me.Button10.UseVisualStyleBackColor = False
        '
        'Button8
        '
        Me.Button8.BackColor = System.Drawing.Color.DimGray
        Me.Button8.FlatAppearance.BorderSize = 0
        Me.Button8.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button8.ForeColor = System.Drawing.Color.Gainsboro
        Me.Button8.Location = New System.Drawing.Point(412, 229)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(19, 23)
        Me.Button8.TabIndex = 205
        Me.Button8.Text = "x"
        Me.Button8.UseVisualStyleBackColor = False
        '
        'Button9
        '
        Me.Button9.BackColor = System.Drawing.Color.DimGray
        Me.Button9.FlatAppearance.BorderSize = 0
        Me.Button9.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Button9.ForeColor = System.Drawing.Color.Gainsboro
        Me.Button9.Location = New System.Drawing.Point(412, 258)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(19, 23)
        Me.Button9.TabIndex = 206
        Me.Button9.Text = "x"
        Me.Button9.UseVisualStyleBackColor = False
        '
        'tbBeamColorCenter
        '
        Me.tbBeamColorCenter.Enabled = False
        Me.tbBeamColorCenter.Location = New System.Drawing.Point(235, 287)
        Me.tbBeamColorCenter.Name = "tbBeamColorCenter"
        Me.tbBeamColorCenter.Size = New System.Drawing.Size(157, 23)
        Me.tbBeamColorCenter.TabIndex = 206
        '
        'tbGreylineColor
        '
        Me.tbGreylineColor.Enabled = False
        Me.tbGreylineColor.Location = New System.Drawing.Point(235, 229)
        Me.tbGreylineColor.Name = "tbGreylineColor"
        Me.tbGreylineColor.Size = New System.Drawing.Size(157, 23)
    End Sub

End Class
