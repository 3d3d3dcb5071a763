Partial Class Form1
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.tbSend = New System.Windows.Forms.TextBox()
        Me.btnSend = New System.Windows.Forms.Button()
        Me.LblRX0 = New System.Windows.Forms.Label()
        Me.LblRX1 = New System.Windows.Forms.Label()
        Me.rtCluster = New System.Windows.Forms.TextBox()
        Me.tbSendCluster = New System.Windows.Forms.TextBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.DataGridViewSpots = New System.Windows.Forms.DataGridView()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.lblBGColor = New System.Windows.Forms.Label()
        Me.tbBGColor = New System.Windows.Forms.TextBox()
        Me.ListenerWatchDog = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStripMenuItemSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemOnTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItemAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBoxRadio = New System.Windows.Forms.GroupBox()
        Me.LblRX1small = New System.Windows.Forms.Label()
        Me.LblRX0small = New System.Windows.Forms.Label()
        Me.lblTelnetOutput = New System.Windows.Forms.Label()
        Me.lblSWLCount = New System.Windows.Forms.Label()
        Me.lblSWL = New System.Windows.Forms.Label()
        Me.pbISSState = New System.Windows.Forms.PictureBox()
        Me.lblWebserverInfo = New System.Windows.Forms.Label()
        Me.lblUDPinfo = New System.Windows.Forms.Label()
        Me.LblSpotsSentTCI = New System.Windows.Forms.Label()
        Me.lblSpotsSent = New System.Windows.Forms.Label()
        Me.PanelLEDTCI = New System.Windows.Forms.Panel()
        Me.LblTCIStatus = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBoxTelnet = New System.Windows.Forms.GroupBox()
        Me.lblCountryCount = New System.Windows.Forms.Label()
        Me.DataGridViewCluster = New System.Windows.Forms.DataGridView()
        Me.id = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Host = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Port = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.User = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SpotCount = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StatusTxt = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Status = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LblSpotsReceivedTelnet = New System.Windows.Forms.Label()
        Me.lblSpotsReceived = New System.Windows.Forms.Label()
        Me.PanelLEDTelnet = New System.Windows.Forms.Panel()
        Me.lblADIFInfo = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.LblClearSpotsTable = New System.Windows.Forms.Label()
        Me.tray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.lblScrollStateRT = New System.Windows.Forms.Label()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.TSMenuItemSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemOnTop = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemGlobeMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemSWL = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemTicker = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSMenuItemAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbAutoscroll = New System.Windows.Forms.CheckBox()
        Me.UserSelectAutoScrollTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.pbDonate = New System.Windows.Forms.PictureBox()
        Me.GroupBoxSpots = New System.Windows.Forms.GroupBox()
        Me.GroupBoxRaw = New System.Windows.Forms.GroupBox()
        Me.LblCallsign = New System.Windows.Forms.Label()
        Me.logReloadTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TimerUIHeartbeat = New System.Windows.Forms.Timer(Me.components)
        Me.lblSpotTableCount = New System.Windows.Forms.Label()
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.DataGridViewSpots, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxRadio.SuspendLayout()
        CType(Me.pbISSState, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxTelnet.SuspendLayout()
        CType(Me.DataGridViewCluster, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.pbDonate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxSpots.SuspendLayout()
        Me.GroupBoxRaw.SuspendLayout()
        Me.SuspendLayout()
        '
        'tbSend
        '
        Me.tbSend.Location = New System.Drawing.Point(100, 865)
        Me.tbSend.Name = "tbSend"
        Me.tbSend.Size = New System.Drawing.Size(234, 20)
        Me.tbSend.TabIndex = 3
        Me.tbSend.Visible = False
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(252, 891)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(75, 23)
        Me.btnSend.TabIndex = 4
        Me.btnSend.Text = "send"
        Me.btnSend.UseVisualStyleBackColor = True
        Me.btnSend.Visible = False
        '
        'LblRX0
        '
        Me.LblRX0.Font = New System.Drawing.Font("Consolas", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRX0.Location = New System.Drawing.Point(94, 25)
        Me.LblRX0.Name = "LblRX0"
        Me.LblRX0.Size = New System.Drawing.Size(128, 18)
        Me.LblRX0.TabIndex = 5
        Me.LblRX0.Text = "0"
        Me.LblRX0.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.LblRX0.UseCompatibleTextRendering = True
        '
        'LblRX1
        '
        Me.LblRX1.Font = New System.Drawing.Font("Consolas", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRX1.Location = New System.Drawing.Point(94, 47)
        Me.LblRX1.Name = "LblRX1"
        Me.LblRX1.Size = New System.Drawing.Size(128, 18)
        Me.LblRX1.TabIndex = 6
        Me.LblRX1.Text = "0"
        Me.LblRX1.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.LblRX1.UseCompatibleTextRendering = True
        '
        'rtCluster
        '
        Me.rtCluster.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtCluster.BackColor = System.Drawing.Color.Black
        Me.rtCluster.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rtCluster.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtCluster.ForeColor = System.Drawing.Color.Gainsboro
        Me.rtCluster.Location = New System.Drawing.Point(2, 20)
        Me.rtCluster.Multiline = True
        Me.rtCluster.Name = "rtCluster"
        Me.rtCluster.ReadOnly = True
        Me.rtCluster.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.rtCluster.Size = New System.Drawing.Size(533, 73)
        Me.rtCluster.TabIndex = 8
        Me.rtCluster.Text = ""
        Me.rtCluster.WordWrap = False
        '
        'tbSendCluster
        '
        Me.tbSendCluster.Location = New System.Drawing.Point(104, 626)
        Me.tbSendCluster.Name = "tbSendCluster"
        Me.tbSendCluster.Size = New System.Drawing.Size(100, 20)
        Me.tbSendCluster.TabIndex = 11
        Me.tbSendCluster.Visible = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(250, 663)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 12
        Me.Button2.Text = "send"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(62, 651)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 13)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "spots"
        Me.Label2.Visible = False
        '
        'DataGridViewSpots
        '
        Me.DataGridViewSpots.AllowUserToAddRows = False
        Me.DataGridViewSpots.AllowUserToDeleteRows = False
        Me.DataGridViewSpots.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.MediumBlue
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.White
        Me.DataGridViewSpots.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewSpots.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridViewSpots.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DataGridViewSpots.BackgroundColor = System.Drawing.Color.Navy
        Me.DataGridViewSpots.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridViewSpots.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.DataGridViewSpots.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.RoyalBlue
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.White
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewSpots.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewSpots.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewSpots.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnKeystroke
        Me.DataGridViewSpots.GridColor = System.Drawing.Color.Navy
        Me.DataGridViewSpots.Location = New System.Drawing.Point(2, 22)
        Me.DataGridViewSpots.MultiSelect = False
        Me.DataGridViewSpots.Name = "DataGridViewSpots"
        Me.DataGridViewSpots.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewSpots.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewSpots.RowHeadersVisible = False
        Me.DataGridViewSpots.ShowEditingIcon = False
        Me.DataGridViewSpots.Size = New System.Drawing.Size(536, 124)
        Me.DataGridViewSpots.TabIndex = 16
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(9, 27)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(46, 16)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "VFO A"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(9, 49)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(46, 16)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "VFO B"
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(65, 698)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(121, 23)
        Me.Button3.TabIndex = 22
        Me.Button3.Text = "sent all spots to TCI"
        Me.Button3.UseVisualStyleBackColor = True
        Me.Button3.Visible = False
        '
        'lblBGColor
        '
        Me.lblBGColor.BackColor = System.Drawing.Color.Red
        Me.lblBGColor.ForeColor = System.Drawing.Color.Red
        Me.lblBGColor.Location = New System.Drawing.Point(282, 706)
        Me.lblBGColor.Name = "lblBGColor"
        Me.lblBGColor.Size = New System.Drawing.Size(30, 15)
        Me.lblBGColor.TabIndex = 115
        Me.lblBGColor.Text = "Label5"
        Me.lblBGColor.Visible = False
        '
        'tbBGColor
        '
        Me.tbBGColor.Location = New System.Drawing.Point(375, 706)
        Me.tbBGColor.Name = "tbBGColor"
        Me.tbBGColor.Size = New System.Drawing.Size(166, 20)
        Me.tbBGColor.TabIndex = 116
        Me.tbBGColor.Text = "-8323328"
        Me.tbBGColor.Visible = False
        '
        'ListenerWatchDog
        '
        Me.ListenerWatchDog.Interval = 500
        '
        'ToolStripMenuItemSetup
        '
        Me.ToolStripMenuItemSetup.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ToolStripMenuItemSetup.Name = "ToolStripMenuItemSetup"
        Me.ToolStripMenuItemSetup.Size = New System.Drawing.Size(49, 20)
        Me.ToolStripMenuItemSetup.Text = "Setup"
        '
        'ToolStripMenuItemOnTop
        '
        Me.ToolStripMenuItemOnTop.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ToolStripMenuItemOnTop.Name = "ToolStripMenuItemOnTop"
        Me.ToolStripMenuItemOnTop.Size = New System.Drawing.Size(57, 20)
        Me.ToolStripMenuItemOnTop.Text = "On Top"
        '
        'ToolStripMenuItemExit
        '
        Me.ToolStripMenuItemExit.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ToolStripMenuItemExit.Name = "ToolStripMenuItemExit"
        Me.ToolStripMenuItemExit.Size = New System.Drawing.Size(38, 20)
        Me.ToolStripMenuItemExit.Text = "Exit"
        '
        'ToolStripMenuItemAbout
        '
        Me.ToolStripMenuItemAbout.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.ToolStripMenuItemAbout.Name = "ToolStripMenuItemAbout"
        Me.ToolStripMenuItemAbout.Size = New System.Drawing.Size(52, 20)
        Me.ToolStripMenuItemAbout.Text = "About"
        '
        'GroupBoxRadio
        '
        Me.GroupBoxRadio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxRadio.Controls.Add(Me.LblRX1small)
        Me.GroupBoxRadio.Controls.Add(Me.LblRX0small)
        Me.GroupBoxRadio.Controls.Add(Me.lblTelnetOutput)
        Me.GroupBoxRadio.Controls.Add(Me.lblSWLCount)
        Me.GroupBoxRadio.Controls.Add(Me.lblSWL)
        Me.GroupBoxRadio.Controls.Add(Me.pbISSState)
        Me.GroupBoxRadio.Controls.Add(Me.lblWebserverInfo)
        Me.GroupBoxRadio.Controls.Add(Me.lblUDPinfo)
        Me.GroupBoxRadio.Controls.Add(Me.LblSpotsSentTCI)
        Me.GroupBoxRadio.Controls.Add(Me.lblSpotsSent)
        Me.GroupBoxRadio.Controls.Add(Me.PanelLEDTCI)
        Me.GroupBoxRadio.Controls.Add(Me.LblTCIStatus)
        Me.GroupBoxRadio.Controls.Add(Me.Label3)
        Me.GroupBoxRadio.Controls.Add(Me.Label5)
        Me.GroupBoxRadio.Controls.Add(Me.Label6)
        Me.GroupBoxRadio.Controls.Add(Me.LblRX0)
        Me.GroupBoxRadio.Controls.Add(Me.LblRX1)
        Me.GroupBoxRadio.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxRadio.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.GroupBoxRadio.Location = New System.Drawing.Point(11, 27)
        Me.GroupBoxRadio.Name = "GroupBoxRadio"
        Me.GroupBoxRadio.Size = New System.Drawing.Size(539, 100)
        Me.GroupBoxRadio.TabIndex = 128
        Me.GroupBoxRadio.TabStop = False
        Me.GroupBoxRadio.Text = "TCI"
        '
        'LblRX1small
        '
        Me.LblRX1small.Font = New System.Drawing.Font("Consolas", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRX1small.Location = New System.Drawing.Point(222, 52)
        Me.LblRX1small.Name = "LblRX1small"
        Me.LblRX1small.Size = New System.Drawing.Size(52, 18)
        Me.LblRX1small.TabIndex = 143
        Me.LblRX1small.Text = "000"
        Me.LblRX1small.UseCompatibleTextRendering = True
        '
        'LblRX0small
        '
        Me.LblRX0small.Font = New System.Drawing.Font("Consolas", 11.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblRX0small.Location = New System.Drawing.Point(222, 30)
        Me.LblRX0small.Name = "LblRX0small"
        Me.LblRX0small.Size = New System.Drawing.Size(58, 18)
        Me.LblRX0small.TabIndex = 142
        Me.LblRX0small.Text = "000"
        Me.LblRX0small.UseCompatibleTextRendering = True
        '
        'lblTelnetOutput
        '
        Me.lblTelnetOutput.AutoSize = True
        Me.lblTelnetOutput.BackColor = System.Drawing.Color.Transparent
        Me.lblTelnetOutput.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.lblTelnetOutput.Font = New System.Drawing.Font("Franklin Gothic Medium", 10.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTelnetOutput.ForeColor = System.Drawing.Color.DimGray
        Me.lblTelnetOutput.Location = New System.Drawing.Point(321, 46)
        Me.lblTelnetOutput.Name = "lblTelnetOutput"
        Me.lblTelnetOutput.Size = New System.Drawing.Size(95, 18)
        Me.lblTelnetOutput.TabIndex = 141
        Me.lblTelnetOutput.Text = "Telnet output"
        '
        'lblSWLCount
        '
        Me.lblSWLCount.AutoSize = True
        Me.lblSWLCount.BackColor = System.Drawing.Color.Transparent
        Me.lblSWLCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSWLCount.ForeColor = System.Drawing.Color.DimGray
        Me.lblSWLCount.Location = New System.Drawing.Point(367, 29)
        Me.lblSWLCount.Name = "lblSWLCount"
        Me.lblSWLCount.Size = New System.Drawing.Size(13, 13)
        Me.lblSWLCount.TabIndex = 140
        Me.lblSWLCount.Text = "0"
        Me.lblSWLCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblSWLCount.Visible = False
        '
        'lblSWL
        '
        Me.lblSWL.AutoSize = True
        Me.lblSWL.BackColor = System.Drawing.Color.Transparent
        Me.lblSWL.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblSWL.Font = New System.Drawing.Font("Franklin Gothic Medium", 12.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSWL.ForeColor = System.Drawing.Color.DimGray
        Me.lblSWL.Location = New System.Drawing.Point(319, 24)
        Me.lblSWL.Name = "lblSWL"
        Me.lblSWL.Size = New System.Drawing.Size(44, 21)
        Me.lblSWL.TabIndex = 139
        Me.lblSWL.Text = "SWL"
        '
        'pbISSState
        '
        Me.pbISSState.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbISSState.Location = New System.Drawing.Point(281, 25)
        Me.pbISSState.MaximumSize = New System.Drawing.Size(32, 32)
        Me.pbISSState.MinimumSize = New System.Drawing.Size(32, 32)
        Me.pbISSState.Name = "pbISSState"
        Me.pbISSState.Size = New System.Drawing.Size(32, 32)
        Me.pbISSState.TabIndex = 138
        Me.pbISSState.TabStop = False
        '
        'lblWebserverInfo
        '
        Me.lblWebserverInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblWebserverInfo.AutoEllipsis = True
        Me.lblWebserverInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblWebserverInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWebserverInfo.Location = New System.Drawing.Point(270, 79)
        Me.lblWebserverInfo.Name = "lblWebserverInfo"
        Me.lblWebserverInfo.Size = New System.Drawing.Size(264, 16)
        Me.lblWebserverInfo.TabIndex = 137
        Me.lblWebserverInfo.Text = "Webserver: http://localhost:8123"
        Me.lblWebserverInfo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblUDPinfo
        '
        Me.lblUDPinfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUDPinfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUDPinfo.Location = New System.Drawing.Point(214, 63)
        Me.lblUDPinfo.Name = "lblUDPinfo"
        Me.lblUDPinfo.Size = New System.Drawing.Size(320, 15)
        Me.lblUDPinfo.TabIndex = 136
        Me.lblUDPinfo.Text = "UDP Info"
        Me.lblUDPinfo.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblUDPinfo.Visible = False
        '
        'LblSpotsSentTCI
        '
        Me.LblSpotsSentTCI.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblSpotsSentTCI.AutoSize = True
        Me.LblSpotsSentTCI.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSpotsSentTCI.Location = New System.Drawing.Point(446, 27)
        Me.LblSpotsSentTCI.Name = "LblSpotsSentTCI"
        Me.LblSpotsSentTCI.Size = New System.Drawing.Size(16, 17)
        Me.LblSpotsSentTCI.TabIndex = 135
        Me.LblSpotsSentTCI.Text = "0"
        Me.LblSpotsSentTCI.Visible = False
        '
        'lblSpotsSent
        '
        Me.lblSpotsSent.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSpotsSent.AutoSize = True
        Me.lblSpotsSent.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSpotsSent.Location = New System.Drawing.Point(367, 27)
        Me.lblSpotsSent.Name = "lblSpotsSent"
        Me.lblSpotsSent.Size = New System.Drawing.Size(79, 17)
        Me.lblSpotsSent.TabIndex = 134
        Me.lblSpotsSent.Text = "Spots sent:"
        Me.lblSpotsSent.Visible = False
        '
        'PanelLEDTCI
        '
        Me.PanelLEDTCI.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelLEDTCI.Location = New System.Drawing.Point(502, 13)
        Me.PanelLEDTCI.Name = "PanelLEDTCI"
        Me.PanelLEDTCI.Size = New System.Drawing.Size(32, 35)
        Me.PanelLEDTCI.TabIndex = 133
        '
        'LblTCIStatus
        '
        Me.LblTCIStatus.AutoSize = True
        Me.LblTCIStatus.BackColor = System.Drawing.Color.Transparent
        Me.LblTCIStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblTCIStatus.Location = New System.Drawing.Point(80, 72)
        Me.LblTCIStatus.Name = "LblTCIStatus"
        Me.LblTCIStatus.Size = New System.Drawing.Size(25, 16)
        Me.LblTCIStatus.TabIndex = 22
        Me.LblTCIStatus.Text = "- - -"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(9, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(44, 16)
        Me.Label3.TabIndex = 21
        Me.Label3.Text = "Radio"
        '
        'GroupBoxTelnet
        '
        Me.GroupBoxTelnet.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxTelnet.Controls.Add(Me.lblCountryCount)
        Me.GroupBoxTelnet.Controls.Add(Me.DataGridViewCluster)
        Me.GroupBoxTelnet.Controls.Add(Me.LblSpotsReceivedTelnet)
        Me.GroupBoxTelnet.Controls.Add(Me.lblSpotsReceived)
        Me.GroupBoxTelnet.Controls.Add(Me.PanelLEDTelnet)
        Me.GroupBoxTelnet.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxTelnet.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.GroupBoxTelnet.Location = New System.Drawing.Point(11, 127)
        Me.GroupBoxTelnet.Name = "GroupBoxTelnet"
        Me.GroupBoxTelnet.Size = New System.Drawing.Size(539, 152)
        Me.GroupBoxTelnet.TabIndex = 129
        Me.GroupBoxTelnet.TabStop = False
        Me.GroupBoxTelnet.Text = "Telnet Cluster"
        '
        'lblCountryCount
        '
        Me.lblCountryCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCountryCount.AutoSize = True
        Me.lblCountryCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCountryCount.ForeColor = System.Drawing.Color.Chartreuse
        Me.lblCountryCount.Location = New System.Drawing.Point(409, 131)
        Me.lblCountryCount.Name = "lblCountryCount"
        Me.lblCountryCount.Size = New System.Drawing.Size(113, 15)
        Me.lblCountryCount.TabIndex = 138
        Me.lblCountryCount.Text = "Countries loaded: 0"
        '
        'DataGridViewCluster
        '
        Me.DataGridViewCluster.AllowUserToAddRows = False
        Me.DataGridViewCluster.AllowUserToDeleteRows = False
        Me.DataGridViewCluster.AllowUserToResizeColumns = False
        Me.DataGridViewCluster.AllowUserToResizeRows = False
        Me.DataGridViewCluster.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridViewCluster.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridViewCluster.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.DataGridViewCluster.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewCluster.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridViewCluster.ColumnHeadersHeight = 17
        Me.DataGridViewCluster.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DataGridViewCluster.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.id, Me.Host, Me.Port, Me.User, Me.SpotCount, Me.StatusTxt, Me.Status})
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.DarkSlateGray
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewCluster.DefaultCellStyle = DataGridViewCellStyle5
        Me.DataGridViewCluster.Location = New System.Drawing.Point(2, 19)
        Me.DataGridViewCluster.Name = "DataGridViewCluster"
        Me.DataGridViewCluster.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewCluster.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
        Me.DataGridViewCluster.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.DataGridViewCluster.Size = New System.Drawing.Size(498, 127)
        Me.DataGridViewCluster.TabIndex = 137
        '
        'id
        '
        Me.id.HeaderText = "ID"
        Me.id.Name = "ID"
        Me.id.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.id.Width = 5
        '
        'Host
        '
        DataGridViewCellStyle7.ForeColor = System.Drawing.Color.Gainsboro
        Me.Host.DefaultCellStyle = DataGridViewCellStyle7
        Me.Host.HeaderText = "Host"
        Me.Host.Name = "Host"
        Me.Host.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Port
        '
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Gainsboro
        Me.Port.DefaultCellStyle = DataGridViewCellStyle8
        Me.Port.HeaderText = "Port"
        Me.Port.Name = "Port"
        Me.Port.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'User
        '
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.Gainsboro
        Me.User.DefaultCellStyle = DataGridViewCellStyle9
        Me.User.HeaderText = "User"
        Me.User.Name = "User"
        Me.User.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'SpotCount
        '
        Me.SpotCount.HeaderText = "Count"
        Me.SpotCount.Name = "SpotCount"
        Me.SpotCount.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'StatusTxt
        '
        Me.StatusTxt.HeaderText = "Status"
        Me.StatusTxt.Name = "StatusTxt"
        Me.StatusTxt.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Status
        '
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Gainsboro
        Me.Status.DefaultCellStyle = DataGridViewCellStyle10
        Me.Status.HeaderText = "Status"
        Me.Status.Name = "Status"
        Me.Status.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Status.Visible = False
        '
        'LblSpotsReceivedTelnet
        '
        Me.LblSpotsReceivedTelnet.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblSpotsReceivedTelnet.AutoSize = True
        Me.LblSpotsReceivedTelnet.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSpotsReceivedTelnet.Location = New System.Drawing.Point(497, 49)
        Me.LblSpotsReceivedTelnet.Name = "LblSpotsReceivedTelnet"
        Me.LblSpotsReceivedTelnet.Size = New System.Drawing.Size(16, 17)
        Me.LblSpotsReceivedTelnet.TabIndex = 136
        Me.LblSpotsReceivedTelnet.Text = "0"
        Me.LblSpotsReceivedTelnet.Visible = False
        '
        'lblSpotsReceived
        '
        Me.lblSpotsReceived.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSpotsReceived.AutoSize = True
        Me.lblSpotsReceived.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSpotsReceived.Location = New System.Drawing.Point(385, 49)
        Me.lblSpotsReceived.Name = "lblSpotsReceived"
        Me.lblSpotsReceived.Size = New System.Drawing.Size(106, 17)
        Me.lblSpotsReceived.TabIndex = 135
        Me.lblSpotsReceived.Text = "Spots received:"
        Me.lblSpotsReceived.Visible = False
        '
        'PanelLEDTelnet
        '
        Me.PanelLEDTelnet.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanelLEDTelnet.Location = New System.Drawing.Point(503, 13)
        Me.PanelLEDTelnet.Name = "PanelLEDTelnet"
        Me.PanelLEDTelnet.Size = New System.Drawing.Size(32, 35)
        Me.PanelLEDTelnet.TabIndex = 134
        '
        'lblADIFInfo
        '
        Me.lblADIFInfo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblADIFInfo.AutoSize = True
        Me.lblADIFInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblADIFInfo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblADIFInfo.ForeColor = System.Drawing.Color.Chartreuse
        Me.lblADIFInfo.Location = New System.Drawing.Point(91, 22)
        Me.lblADIFInfo.Name = "lblADIFInfo"
        Me.lblADIFInfo.Size = New System.Drawing.Size(66, 15)
        Me.lblADIFInfo.TabIndex = 139
        Me.lblADIFInfo.Text = "lblADIFInfo"
        Me.lblADIFInfo.Visible = False
        '
        'lblSpotTableCount
        '
        Me.lblSpotTableCount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSpotTableCount.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSpotTableCount.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblSpotTableCount.Location = New System.Drawing.Point(124, 148)
        Me.lblSpotTableCount.Name = "lblSpotTableCount"
        Me.lblSpotTableCount.Size = New System.Drawing.Size(254, 17)
        Me.lblSpotTableCount.TabIndex = 145
        Me.lblSpotTableCount.Text = "Table spots: 0 visible / 0 total"
        Me.lblSpotTableCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label9
        '
        Me.Label9.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.DimGray
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label9.Location = New System.Drawing.Point(507, 95)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(30, 13)
        Me.Label9.TabIndex = 132
        Me.Label9.Text = "clear"
        '
        'LblClearSpotsTable
        '
        Me.LblClearSpotsTable.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblClearSpotsTable.AutoSize = True
        Me.LblClearSpotsTable.BackColor = System.Drawing.Color.DimGray
        Me.LblClearSpotsTable.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LblClearSpotsTable.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblClearSpotsTable.ForeColor = System.Drawing.Color.Gainsboro
        Me.LblClearSpotsTable.Location = New System.Drawing.Point(505, 148)
        Me.LblClearSpotsTable.Name = "LblClearSpotsTable"
        Me.LblClearSpotsTable.Size = New System.Drawing.Size(30, 13)
        Me.LblClearSpotsTable.TabIndex = 133
        Me.LblClearSpotsTable.Text = "clear"
        '
        'tray
        '
        Me.tray.Icon = CType(resources.GetObject("tray.Icon"), System.Drawing.Icon)
        Me.tray.Text = "Cluster-TCI-Bridge"
        '
        'lblScrollStateRT
        '
        Me.lblScrollStateRT.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblScrollStateRT.AutoSize = True
        Me.lblScrollStateRT.BackColor = System.Drawing.Color.DarkGreen
        Me.lblScrollStateRT.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScrollStateRT.ForeColor = System.Drawing.Color.Silver
        Me.lblScrollStateRT.Location = New System.Drawing.Point(2, 95)
        Me.lblScrollStateRT.Name = "lblScrollStateRT"
        Me.lblScrollStateRT.Size = New System.Drawing.Size(115, 13)
        Me.lblScrollStateRT.TabIndex = 135
        Me.lblScrollStateRT.Text = "auto scroll enabled"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.DimGray
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSMenuItemSetup, Me.TSMenuItemOnTop, Me.TSMenuItemMap, Me.TSMenuItemGlobeMap, Me.TSMenuItemSWL, Me.TSMenuItemTicker, Me.TSMenuItemExit, Me.TSMenuItemAbout})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(561, 24)
        Me.MenuStrip1.TabIndex = 137
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'TSMenuItemSetup
        '
        Me.TSMenuItemSetup.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemSetup.Name = "TSMenuItemSetup"
        Me.TSMenuItemSetup.Size = New System.Drawing.Size(49, 20)
        Me.TSMenuItemSetup.Text = "Setup"
        '
        'TSMenuItemOnTop
        '
        Me.TSMenuItemOnTop.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemOnTop.Name = "TSMenuItemOnTop"
        Me.TSMenuItemOnTop.Size = New System.Drawing.Size(58, 20)
        Me.TSMenuItemOnTop.Text = "On Top"
        '
        'TSMenuItemMap
        '
        Me.TSMenuItemMap.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemMap.Name = "TSMenuItemMap"
        Me.TSMenuItemMap.Size = New System.Drawing.Size(43, 20)
        Me.TSMenuItemMap.Text = "Map"
        '
        'TSMenuItemGlobeMap
        '
        Me.TSMenuItemGlobeMap.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemGlobeMap.Name = "TSMenuItemGlobeMap"
        Me.TSMenuItemGlobeMap.Size = New System.Drawing.Size(74, 20)
        Me.TSMenuItemGlobeMap.Text = "GlobeMap"
        '
        'TSMenuItemSWL
        '
        Me.TSMenuItemSWL.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemSWL.Name = "TSMenuItemSWL"
        Me.TSMenuItemSWL.Size = New System.Drawing.Size(42, 20)
        Me.TSMenuItemSWL.Text = "SWL"
        '
        'TSMenuItemTicker
        '
        Me.TSMenuItemTicker.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemTicker.Name = "TSMenuItemTicker"
        Me.TSMenuItemTicker.Size = New System.Drawing.Size(51, 20)
        Me.TSMenuItemTicker.Text = "Ticker"
        '
        'TSMenuItemExit
        '
        Me.TSMenuItemExit.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemExit.Name = "TSMenuItemExit"
        Me.TSMenuItemExit.Size = New System.Drawing.Size(37, 20)
        Me.TSMenuItemExit.Text = "Exit"
        '
        'TSMenuItemAbout
        '
        Me.TSMenuItemAbout.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.TSMenuItemAbout.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.TSMenuItemAbout.Name = "TSMenuItemAbout"
        Me.TSMenuItemAbout.Size = New System.Drawing.Size(52, 20)
        Me.TSMenuItemAbout.Text = "About"
        '
        'cbAutoscroll
        '
        Me.cbAutoscroll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbAutoscroll.AutoSize = True
        Me.cbAutoscroll.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbAutoscroll.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbAutoscroll.Location = New System.Drawing.Point(3, 147)
        Me.cbAutoscroll.Name = "cbAutoscroll"
        Me.cbAutoscroll.Size = New System.Drawing.Size(71, 17)
        Me.cbAutoscroll.TabIndex = 140
        Me.cbAutoscroll.Text = "autoscroll"
        Me.cbAutoscroll.UseVisualStyleBackColor = True
        '
        'UserSelectAutoScrollTimer
        '
        Me.UserSelectAutoScrollTimer.Interval = 5000
        '
        'pbDonate
        '
        Me.pbDonate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbDonate.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pbDonate.Image = CType(resources.GetObject("pbDonate.Image"), System.Drawing.Image)
        Me.pbDonate.Location = New System.Drawing.Point(261, 566)
        Me.pbDonate.Name = "pbDonate"
        Me.pbDonate.Size = New System.Drawing.Size(83, 22)
        Me.pbDonate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.pbDonate.TabIndex = 141
        Me.pbDonate.TabStop = False
        '
        'GroupBoxSpots
        '
        Me.GroupBoxSpots.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxSpots.Controls.Add(Me.lblADIFInfo)
        Me.GroupBoxSpots.Controls.Add(Me.DataGridViewSpots)
        Me.GroupBoxSpots.Controls.Add(Me.cbAutoscroll)
        Me.GroupBoxSpots.Controls.Add(Me.lblSpotTableCount)
        Me.GroupBoxSpots.Controls.Add(Me.LblClearSpotsTable)
        Me.GroupBoxSpots.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxSpots.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.GroupBoxSpots.Location = New System.Drawing.Point(11, 279)
        Me.GroupBoxSpots.Name = "GroupBoxSpots"
        Me.GroupBoxSpots.Size = New System.Drawing.Size(539, 168)
        Me.GroupBoxSpots.TabIndex = 142
        Me.GroupBoxSpots.TabStop = False
        Me.GroupBoxSpots.Text = "Spots"
        '
        'GroupBoxRaw
        '
        Me.GroupBoxRaw.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxRaw.BackColor = System.Drawing.Color.Transparent
        Me.GroupBoxRaw.Controls.Add(Me.rtCluster)
        Me.GroupBoxRaw.Controls.Add(Me.lblScrollStateRT)
        Me.GroupBoxRaw.Controls.Add(Me.Label9)
        Me.GroupBoxRaw.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBoxRaw.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.GroupBoxRaw.Location = New System.Drawing.Point(11, 447)
        Me.GroupBoxRaw.Name = "GroupBoxRaw"
        Me.GroupBoxRaw.Size = New System.Drawing.Size(539, 111)
        Me.GroupBoxRaw.TabIndex = 143
        Me.GroupBoxRaw.TabStop = False
        Me.GroupBoxRaw.Text = "raw"
        '
        'LblCallsign
        '
        Me.LblCallsign.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblCallsign.BackColor = System.Drawing.Color.Transparent
        Me.LblCallsign.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblCallsign.ForeColor = System.Drawing.Color.SkyBlue
        Me.LblCallsign.Location = New System.Drawing.Point(12, 566)
        Me.LblCallsign.Name = "LblCallsign"
        Me.LblCallsign.Size = New System.Drawing.Size(538, 23)
        Me.LblCallsign.TabIndex = 144
        Me.LblCallsign.Text = "Label1"
        Me.LblCallsign.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LblCallsign.Visible = False
        '
        'TimerUIHeartbeat
        '
        Me.TimerUIHeartbeat.Interval = 1000
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.HeaderText = "ID"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn1.Width = 5
        '
        'DataGridViewTextBoxColumn2
        '
        DataGridViewCellStyle11.ForeColor = System.Drawing.Color.Gainsboro
        Me.DataGridViewTextBoxColumn2.DefaultCellStyle = DataGridViewCellStyle11
        Me.DataGridViewTextBoxColumn2.HeaderText = "Host"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn3
        '
        DataGridViewCellStyle12.ForeColor = System.Drawing.Color.Gainsboro
        Me.DataGridViewTextBoxColumn3.DefaultCellStyle = DataGridViewCellStyle12
        Me.DataGridViewTextBoxColumn3.HeaderText = "Port"
        Me.DataGridViewTextBoxColumn3.Name = "DataGridViewTextBoxColumn3"
        Me.DataGridViewTextBoxColumn3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn4
        '
        DataGridViewCellStyle13.ForeColor = System.Drawing.Color.Gainsboro
        Me.DataGridViewTextBoxColumn4.DefaultCellStyle = DataGridViewCellStyle13
        Me.DataGridViewTextBoxColumn4.HeaderText = "User"
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.HeaderText = "Count"
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn6
        '
        Me.DataGridViewTextBoxColumn6.HeaderText = "Status"
        Me.DataGridViewTextBoxColumn6.Name = "DataGridViewTextBoxColumn6"
        Me.DataGridViewTextBoxColumn6.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DataGridViewTextBoxColumn7
        '
        DataGridViewCellStyle14.ForeColor = System.Drawing.Color.Gainsboro
        Me.DataGridViewTextBoxColumn7.DefaultCellStyle = DataGridViewCellStyle14
        Me.DataGridViewTextBoxColumn7.HeaderText = "Status"
        Me.DataGridViewTextBoxColumn7.Name = "DataGridViewTextBoxColumn7"
        Me.DataGridViewTextBoxColumn7.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn7.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(561, 595)
        Me.Controls.Add(Me.LblCallsign)
        Me.Controls.Add(Me.GroupBoxRaw)
        Me.Controls.Add(Me.GroupBoxSpots)
        Me.Controls.Add(Me.pbDonate)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.GroupBoxTelnet)
        Me.Controls.Add(Me.GroupBoxRadio)
        Me.Controls.Add(Me.tbBGColor)
        Me.Controls.Add(Me.lblBGColor)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.tbSendCluster)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.tbSend)
        Me.DoubleBuffered = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.DataGridViewSpots, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxRadio.ResumeLayout(False)
        Me.GroupBoxRadio.PerformLayout()
        CType(Me.pbISSState, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxTelnet.ResumeLayout(False)
        Me.GroupBoxTelnet.PerformLayout()
        CType(Me.DataGridViewCluster, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.pbDonate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxSpots.ResumeLayout(False)
        Me.GroupBoxSpots.PerformLayout()
        Me.GroupBoxRaw.ResumeLayout(False)
        Me.GroupBoxRaw.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
