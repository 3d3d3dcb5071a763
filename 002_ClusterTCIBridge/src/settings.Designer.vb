Partial Class settings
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbTCIIP = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.cbDebug = New System.Windows.Forms.CheckBox()
        Me.lblLogLevel = New System.Windows.Forms.Label()
        Me.cbLogLevel = New System.Windows.Forms.ComboBox()
        Me.tbDefaultSpotColor = New System.Windows.Forms.TextBox()
        Me.lblDefautlSpotColor = New System.Windows.Forms.Label()
        Me.ColorDialog1 = New System.Windows.Forms.ColorDialog()
        Me.DataGridViewFreqColor = New System.Windows.Forms.DataGridView()
        Me.cbHideTaskbar = New System.Windows.Forms.CheckBox()
        Me.DataGridViewIgnoreSpots = New System.Windows.Forms.DataGridView()
        Me.band = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.mode = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.CheckBoxPanelModes = New System.Windows.Forms.Panel()
        Me.cbHideOnClose = New System.Windows.Forms.CheckBox()
        Me.CheckBoxPanelBands = New System.Windows.Forms.Panel()
        Me.DataGridViewTelnet = New System.Windows.Forms.DataGridView()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.tbTelnetUser = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.DataGridViewCallsignColor = New System.Windows.Forms.DataGridView()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.GbColorFilters = New System.Windows.Forms.GroupBox()
        Me.cbSendOnlyFiltered1 = New System.Windows.Forms.CheckBox()
        Me.tbSWLSpotcolor = New System.Windows.Forms.TextBox()
        Me.cbEnableUDP = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.tbUDPIP = New System.Windows.Forms.TextBox()
        Me.Label31 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.cbTelnetSpotForwardTo = New System.Windows.Forms.ComboBox()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.tbTelnetOutputIP = New System.Windows.Forms.TextBox()
        Me.nupTelnetOutputPort = New System.Windows.Forms.NumericUpDown()
        Me.cbEnableTelnetOutput = New System.Windows.Forms.CheckBox()
        Me.btnapply = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.cbDisSpotterAF = New System.Windows.Forms.CheckBox()
        Me.cbDisSpotterOC = New System.Windows.Forms.CheckBox()
        Me.cbDisSpotterAS = New System.Windows.Forms.CheckBox()
        Me.cbDisSpotterSA = New System.Windows.Forms.CheckBox()
        Me.cbDisSpotterNA = New System.Windows.Forms.CheckBox()
        Me.cbDisSpotterEU = New System.Windows.Forms.CheckBox()
        Me.cbShowSpotterCountry = New System.Windows.Forms.CheckBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.cbDisDXAF = New System.Windows.Forms.CheckBox()
        Me.cbDisDXOC = New System.Windows.Forms.CheckBox()
        Me.cbDisDXAS = New System.Windows.Forms.CheckBox()
        Me.cbDisDXSA = New System.Windows.Forms.CheckBox()
        Me.cbDisDXNA = New System.Windows.Forms.CheckBox()
        Me.cbDisDXEU = New System.Windows.Forms.CheckBox()
        Me.tbWebIP = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.cbWebEnabled = New System.Windows.Forms.CheckBox()
        Me.FlowLayoutPanelGreyline = New System.Windows.Forms.FlowLayoutPanel()
        Me.cbWebGreyline = New System.Windows.Forms.CheckBox()
        Me.cbWebTwilightLines = New System.Windows.Forms.CheckBox()
        Me.cbWebGreylineLegend = New System.Windows.Forms.CheckBox()
        Me.cbWebSpots = New System.Windows.Forms.CheckBox()
        Me.comboWebMap = New System.Windows.Forms.ComboBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.tbLocator = New System.Windows.Forms.TextBox()
        Me.GbPstRot = New System.Windows.Forms.GroupBox()
        Me.numPSTPort = New System.Windows.Forms.NumericUpDown()
        Me.cbAZAutosend = New System.Windows.Forms.CheckBox()
        Me.tbPSTIP = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.cbEnablePST = New System.Windows.Forms.CheckBox()
        Me.cbWebBeam = New System.Windows.Forms.CheckBox()
        Me.cbWebISS = New System.Windows.Forms.CheckBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.tbWeburl = New System.Windows.Forms.TextBox()
        Me.nupWebZoom = New System.Windows.Forms.NumericUpDown()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbWebBlobs = New System.Windows.Forms.CheckBox()
        Me.cbWebHires = New System.Windows.Forms.CheckBox()
        Me.cbHideStartup = New System.Windows.Forms.CheckBox()
        Me.cbHideRaw = New System.Windows.Forms.CheckBox()
        Me.cbHideTelnet = New System.Windows.Forms.CheckBox()
        Me.cbHideTCI = New System.Windows.Forms.CheckBox()
        Me.cbClearOnBandChange = New System.Windows.Forms.CheckBox()
        Me.cbShowOnlyCurrentBand = New System.Windows.Forms.CheckBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.numBeamWidth = New System.Windows.Forms.NumericUpDown()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.GbContSpotter = New System.Windows.Forms.GroupBox()
        Me.GbContDX = New System.Windows.Forms.GroupBox()
        Me.gbModes = New System.Windows.Forms.GroupBox()
        Me.GbBands = New System.Windows.Forms.GroupBox()
        Me.GbByFreq = New System.Windows.Forms.GroupBox()
        Me.GbBandMode = New System.Windows.Forms.GroupBox()
        Me.cbSpecialHamBandsSWL = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.lblBGColorSWL = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cbSWLEnabled = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.numUDPPassThruPort = New System.Windows.Forms.NumericUpDown()
        Me.tbUDPPassThruIP = New System.Windows.Forms.TextBox()
        Me.cbUDPPassThru = New System.Windows.Forms.CheckBox()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.numUDPRXPort = New System.Windows.Forms.NumericUpDown()
        Me.tbUDPRXIP = New System.Windows.Forms.TextBox()
        Me.cbUDPRXEnabled = New System.Windows.Forms.CheckBox()
        Me.cbDebugConsole = New System.Windows.Forms.CheckBox()
        Me.gbWorkedColors = New System.Windows.Forms.GroupBox()
        Me.rbWorkedDXCC = New System.Windows.Forms.RadioButton()
        Me.rbWorkedCall = New System.Windows.Forms.RadioButton()
        Me.Label32 = New System.Windows.Forms.Label()
        Me.lblColorNewBandMode = New System.Windows.Forms.Label()
        Me.lblColorNewBand = New System.Windows.Forms.Label()
        Me.lblColorNewOne = New System.Windows.Forms.Label()
        Me.Label37 = New System.Windows.Forms.Label()
        Me.Label35 = New System.Windows.Forms.Label()
        Me.Label34 = New System.Windows.Forms.Label()
        Me.Label33 = New System.Windows.Forms.Label()
        Me.lblColorWorked = New System.Windows.Forms.Label()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.tabGeneral = New System.Windows.Forms.TabPage()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.numTickerSpeed = New System.Windows.Forms.NumericUpDown()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.Label52 = New System.Windows.Forms.Label()
        Me.panelMapHost = New System.Windows.Forms.Panel()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.Label67 = New System.Windows.Forms.Label()
        Me.Label66 = New System.Windows.Forms.Label()
        Me.nupWebLat = New System.Windows.Forms.NumericUpDown()
        Me.nupWebLon = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label63 = New System.Windows.Forms.Label()
        Me.tbAddress = New System.Windows.Forms.TextBox()
        Me.Label64 = New System.Windows.Forms.Label()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.cbHideCountryFlag = New System.Windows.Forms.CheckBox()
        Me.cbClearOnModeGroupChange = New System.Windows.Forms.CheckBox()
        Me.cbShowOnlyCurrentModegroup = New System.Windows.Forms.CheckBox()
        Me.Label76 = New System.Windows.Forms.Label()
        Me.Label75 = New System.Windows.Forms.Label()
        Me.numSpotsMaxAge = New System.Windows.Forms.NumericUpDown()
        Me.cbShowQSLUser = New System.Windows.Forms.CheckBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.Label51 = New System.Windows.Forms.Label()
        Me.tabTCI = New System.Windows.Forms.TabPage()
        Me.Label79 = New System.Windows.Forms.Label()
        Me.rbRadioNone = New System.Windows.Forms.RadioButton()
        Me.rbRadioHamlib = New System.Windows.Forms.RadioButton()
        Me.rbRadioTCI = New System.Windows.Forms.RadioButton()
        Me.gbHamlib = New System.Windows.Forms.GroupBox()
        Me.cbNoModeHamlib = New System.Windows.Forms.CheckBox()
        Me.Label81 = New System.Windows.Forms.Label()
        Me.Label80 = New System.Windows.Forms.Label()
        Me.cbHamlibBaud = New System.Windows.Forms.ComboBox()
        Me.cbHamlibRadio = New System.Windows.Forms.ComboBox()
        Me.Label78 = New System.Windows.Forms.Label()
        Me.Label77 = New System.Windows.Forms.Label()
        Me.cbHamlibPort = New System.Windows.Forms.ComboBox()
        Me.gbTCISettings = New System.Windows.Forms.GroupBox()
        Me.lblN1MMWindowTarget = New System.Windows.Forms.Label()
        Me.btnPickN1MMWindow = New System.Windows.Forms.Button()
        Me.cbSpotToN1MM = New System.Windows.Forms.CheckBox()
        Me.tbDefaultSpotTextColor = New System.Windows.Forms.TextBox()
        Me.lblDefautlSpotTextColor = New System.Windows.Forms.Label()
        Me.Label91 = New System.Windows.Forms.Label()
        Me.cbNoModeTCISpotInfo = New System.Windows.Forms.CheckBox()
        Me.cbNoModeTCI = New System.Windows.Forms.CheckBox()
        Me.cbTCISend100 = New System.Windows.Forms.CheckBox()
        Me.numTCIPort = New System.Windows.Forms.NumericUpDown()
        Me.tabTelnetServers = New System.Windows.Forms.TabPage()
        Me.GroupBox15 = New System.Windows.Forms.GroupBox()
        Me.Label74 = New System.Windows.Forms.Label()
        Me.cbCWSkimmerIgnoreSpotter = New System.Windows.Forms.CheckBox()
        Me.numSkimmerFreq = New System.Windows.Forms.NumericUpDown()
        Me.Label39 = New System.Windows.Forms.Label()
        Me.Label50 = New System.Windows.Forms.Label()
        Me.btnTogglePasswordVisibility = New System.Windows.Forms.Button()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.numSkimmerTime = New System.Windows.Forms.NumericUpDown()
        Me.cbCWSkimmermode = New System.Windows.Forms.CheckBox()
        Me.Label73 = New System.Windows.Forms.Label()
        Me.tabSpotFilter = New System.Windows.Forms.TabPage()
        Me.tabSpotColors = New System.Windows.Forms.TabPage()
        Me.tabMap = New System.Windows.Forms.TabPage()
        Me.GroupBox14 = New System.Windows.Forms.GroupBox()
        Me.DataGridViewMapStyles = New System.Windows.Forms.DataGridView()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cbPropagationDisabled = New System.Windows.Forms.CheckBox()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.numMaxSpots = New System.Windows.Forms.NumericUpDown()
        Me.cbEnableISS = New System.Windows.Forms.CheckBox()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.pbMapPreview = New System.Windows.Forms.PictureBox()
        Me.tabSWL = New System.Windows.Forms.TabPage()
        Me.GroupBox13 = New System.Windows.Forms.GroupBox()
        Me.tabADIF = New System.Windows.Forms.TabPage()
        Me.gbN1MMSettings = New System.Windows.Forms.GroupBox()
        Me.lbN1MMContests = New System.Windows.Forms.ListBox()
        Me.Label48 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbN1MMPath = New System.Windows.Forms.TextBox()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.gbDXLabSettings = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel12 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbDXLabPath = New System.Windows.Forms.TextBox()
        Me.Button19 = New System.Windows.Forms.Button()
        Me.Label90 = New System.Windows.Forms.Label()
        Me.gbQLogSettings = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel11 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbQLogPath = New System.Windows.Forms.TextBox()
        Me.Button18 = New System.Windows.Forms.Button()
        Me.Label84 = New System.Windows.Forms.Label()
        Me.gbTwiggerSettings = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel10 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbTwiggerPath = New System.Windows.Forms.TextBox()
        Me.Button17 = New System.Windows.Forms.Button()
        Me.Label83 = New System.Windows.Forms.Label()
        Me.gbDXLogSettings = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel9 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbDXLogPath = New System.Windows.Forms.TextBox()
        Me.Button16 = New System.Windows.Forms.Button()
        Me.Label72 = New System.Windows.Forms.Label()
        Me.gbRUMLogNGSettings = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel8 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbRUMLogNGPath = New System.Windows.Forms.TextBox()
        Me.Button15 = New System.Windows.Forms.Button()
        Me.Label69 = New System.Windows.Forms.Label()
        Me.gbAlarmSettings = New System.Windows.Forms.GroupBox()
        Me.pnlAlarmSettings = New System.Windows.Forms.Panel()
        Me.rbAlarmNoSound = New System.Windows.Forms.RadioButton()
        Me.pnlCustomSoundFile = New System.Windows.Forms.Panel()
        Me.Label70 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel7 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbAlarmCustomSound = New System.Windows.Forms.TextBox()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.pnlNotifySettings = New System.Windows.Forms.Panel()
        Me.Label71 = New System.Windows.Forms.Label()
        Me.lblAutoclose = New System.Windows.Forms.Label()
        Me.numNotifyAutoclose = New System.Windows.Forms.NumericUpDown()
        Me.rbNotifyBottomRight = New System.Windows.Forms.RadioButton()
        Me.rbNotifyBottomLeft = New System.Windows.Forms.RadioButton()
        Me.rbNotifyTopRight = New System.Windows.Forms.RadioButton()
        Me.rbNotifyTopLeft = New System.Windows.Forms.RadioButton()
        Me.Button14 = New System.Windows.Forms.Button()
        Me.rbAlarmCustomSound = New System.Windows.Forms.RadioButton()
        Me.rbAlarmInbuiltSound = New System.Windows.Forms.RadioButton()
        Me.cbAlarmNotify = New System.Windows.Forms.CheckBox()
        Me.cbAlarmBandMode = New System.Windows.Forms.CheckBox()
        Me.cbAlarmBand = New System.Windows.Forms.CheckBox()
        Me.cbAlarmDXCC = New System.Windows.Forms.CheckBox()
        Me.gbSwisslogSettings = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel6 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbSwisslogPath = New System.Windows.Forms.TextBox()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.Label68 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Label82 = New System.Windows.Forms.Label()
        Me.cbLogImportType = New System.Windows.Forms.ComboBox()
        Me.gbLogAutoLoad = New System.Windows.Forms.GroupBox()
        Me.cbAutoReloadLog = New System.Windows.Forms.CheckBox()
        Me.Label62 = New System.Windows.Forms.Label()
        Me.Label54 = New System.Windows.Forms.Label()
        Me.numLogReloadMinutes = New System.Windows.Forms.NumericUpDown()
        Me.btnClearAllQSOCaches = New System.Windows.Forms.Button()
        Me.gbLogHXSettings = New System.Windows.Forms.GroupBox()
        Me.cbLogHXTable = New System.Windows.Forms.ComboBox()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbLogHXPath = New System.Windows.Forms.TextBox()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.gbLog4OMSettings = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbLog4OMPath = New System.Windows.Forms.TextBox()
        Me.btnBrowseSQLiteDatabase = New System.Windows.Forms.Button()
        Me.Label42 = New System.Windows.Forms.Label()
        Me.gbAdifSettings = New System.Windows.Forms.GroupBox()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.tbAdifPath = New System.Windows.Forms.TextBox()
        Me.btnBrowseAdifFile = New System.Windows.Forms.Button()
        Me.Label38 = New System.Windows.Forms.Label()
        Me.tabPST = New System.Windows.Forms.TabPage()
        Me.tabTelnetOutput = New System.Windows.Forms.TabPage()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.cbTelnetOutputNoLogin = New System.Windows.Forms.CheckBox()
        Me.cbTelnetOutputRaw = New System.Windows.Forms.CheckBox()
        Me.Label65 = New System.Windows.Forms.Label()
        Me.tabUDOutput = New System.Windows.Forms.TabPage()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.cbUDPSendAll = New System.Windows.Forms.CheckBox()
        Me.numUDPPort = New System.Windows.Forms.NumericUpDown()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.tabWebserver = New System.Windows.Forms.TabPage()
        Me.GroupBox16 = New System.Windows.Forms.GroupBox()
        Me.Label89 = New System.Windows.Forms.Label()
        Me.Label88 = New System.Windows.Forms.Label()
        Me.numMapSpotRectHeightScale = New System.Windows.Forms.NumericUpDown()
        Me.Label87 = New System.Windows.Forms.Label()
        Me.numMapSpotRectWidthScale = New System.Windows.Forms.NumericUpDown()
        Me.Label86 = New System.Windows.Forms.Label()
        Me.numMapSpotFontScale = New System.Windows.Forms.NumericUpDown()
        Me.Label85 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.lblARGBColor = New System.Windows.Forms.Label()
        Me.numARGBAlpha = New System.Windows.Forms.NumericUpDown()
        Me.tbARGBValue = New System.Windows.Forms.TextBox()
        Me.Label56 = New System.Windows.Forms.Label()
        Me.Label55 = New System.Windows.Forms.Label()
        Me.Label53 = New System.Windows.Forms.Label()
        Me.lblRGBColor = New System.Windows.Forms.Label()
        Me.TableLayoutPanel5 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblLon = New System.Windows.Forms.Label()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.tbBeamColorCenter = New System.Windows.Forms.TextBox()
        Me.tbGreylineColor = New System.Windows.Forms.TextBox()
        Me.tbBeamColor = New System.Windows.Forms.TextBox()
        Me.Label61 = New System.Windows.Forms.Label()
        Me.Label60 = New System.Windows.Forms.Label()
        Me.Label59 = New System.Windows.Forms.Label()
        Me.numContrast = New System.Windows.Forms.NumericUpDown()
        Me.Label58 = New System.Windows.Forms.Label()
        Me.numBrightness = New System.Windows.Forms.NumericUpDown()
        Me.Label57 = New System.Windows.Forms.Label()
        Me.lblLat = New System.Windows.Forms.Label()
        Me.cbRenderProp = New System.Windows.Forms.CheckBox()
        Me.cbRenderAurora = New System.Windows.Forms.CheckBox()
        Me.numWebPort = New System.Windows.Forms.NumericUpDown()
        Me.previewTimer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.DataGridViewFreqColor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewIgnoreSpots, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewTelnet, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridViewCallsignColor, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GbColorFilters.SuspendLayout()
        CType(Me.nupTelnetOutputPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.GbPstRot.SuspendLayout()
        CType(Me.numPSTPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupWebZoom, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBeamWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GbContSpotter.SuspendLayout()
        Me.GbContDX.SuspendLayout()
        Me.gbModes.SuspendLayout()
        Me.GbBands.SuspendLayout()
        Me.GbByFreq.SuspendLayout()
        Me.GbBandMode.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.numUDPPassThruPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numUDPRXPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbWorkedColors.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        CType(Me.numTickerSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox9.SuspendLayout()
        CType(Me.nupWebLat, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nupWebLon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        CType(Me.numSpotsMaxAge, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.tabTCI.SuspendLayout()
        Me.gbHamlib.SuspendLayout()
        Me.gbTCISettings.SuspendLayout()
        CType(Me.numTCIPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabTelnetServers.SuspendLayout()
        Me.GroupBox15.SuspendLayout()
        CType(Me.numSkimmerFreq, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numSkimmerTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabSpotFilter.SuspendLayout()
        Me.tabSpotColors.SuspendLayout()
        Me.tabMap.SuspendLayout()
        Me.GroupBox14.SuspendLayout()
        CType(Me.DataGridViewMapStyles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.numMaxSpots, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbMapPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabSWL.SuspendLayout()
        Me.GroupBox13.SuspendLayout()
        Me.tabADIF.SuspendLayout()
        Me.gbN1MMSettings.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.gbDXLabSettings.SuspendLayout()
        Me.TableLayoutPanel12.SuspendLayout()
        Me.gbQLogSettings.SuspendLayout()
        Me.TableLayoutPanel11.SuspendLayout()
        Me.gbTwiggerSettings.SuspendLayout()
        Me.TableLayoutPanel10.SuspendLayout()
        Me.gbDXLogSettings.SuspendLayout()
        Me.TableLayoutPanel9.SuspendLayout()
        Me.gbRUMLogNGSettings.SuspendLayout()
        Me.TableLayoutPanel8.SuspendLayout()
        Me.gbAlarmSettings.SuspendLayout()
        Me.pnlAlarmSettings.SuspendLayout()
        Me.pnlCustomSoundFile.SuspendLayout()
        Me.TableLayoutPanel7.SuspendLayout()
        Me.pnlNotifySettings.SuspendLayout()
        CType(Me.numNotifyAutoclose, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbSwisslogSettings.SuspendLayout()
        Me.TableLayoutPanel6.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.gbLogAutoLoad.SuspendLayout()
        CType(Me.numLogReloadMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbLogHXSettings.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.gbLog4OMSettings.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.gbAdifSettings.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.tabPST.SuspendLayout()
        Me.tabTelnetOutput.SuspendLayout()
        Me.GroupBox12.SuspendLayout()
        Me.tabUDOutput.SuspendLayout()
        Me.GroupBox11.SuspendLayout()
        CType(Me.numUDPPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tabWebserver.SuspendLayout()
        Me.GroupBox16.SuspendLayout()
        CType(Me.numMapSpotRectHeightScale, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numMapSpotRectWidthScale, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numMapSpotFontScale, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        CType(Me.numARGBAlpha, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel5.SuspendLayout()
        Me.FlowLayoutPanelGreyline.SuspendLayout()
        CType(Me.numContrast, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numBrightness, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numWebPort, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label1.Location = New System.Drawing.Point(19, 38)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "TCI IP"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label2.Location = New System.Drawing.Point(19, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(55, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "TCI Port"
        '
        'tbTCIIP
        '
        Me.tbTCIIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbTCIIP.ForeColor = System.Drawing.Color.Black
        Me.tbTCIIP.Location = New System.Drawing.Point(97, 35)
        Me.tbTCIIP.Name = "tbTCIIP"
        Me.tbTCIIP.Size = New System.Drawing.Size(100, 22)
        Me.tbTCIIP.TabIndex = 1
        Me.tbTCIIP.Text = "127.0.0.1"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.BackColor = System.Drawing.Color.Green
        Me.btnSave.FlatAppearance.BorderSize = 0
        Me.btnSave.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.btnSave.Location = New System.Drawing.Point(1367, 583)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(110, 28)
        Me.btnSave.TabIndex = 10
        Me.btnSave.Text = "save & close"
        Me.btnSave.UseVisualStyleBackColor = False
        '
        'cbDebug
        '
        Me.cbDebug.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbDebug.AutoSize = True
        Me.cbDebug.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbDebug.Location = New System.Drawing.Point(812, 594)
        Me.cbDebug.Name = "cbDebug"
        Me.cbDebug.Size = New System.Drawing.Size(114, 17)
        Me.cbDebug.TabIndex = 14
        Me.cbDebug.Text = "activate debug log"
        Me.cbDebug.UseVisualStyleBackColor = True
        '
        'lblLogLevel
        '
        Me.lblLogLevel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLogLevel.AutoSize = True
        Me.lblLogLevel.ForeColor = System.Drawing.Color.Gainsboro
        Me.lblLogLevel.Location = New System.Drawing.Point(950, 595)
        Me.lblLogLevel.Name = "lblLogLevel"
        Me.lblLogLevel.Size = New System.Drawing.Size(50, 13)
        Me.lblLogLevel.TabIndex = 198
        Me.lblLogLevel.Text = "Log level"
        '
        'cbLogLevel
        '
        Me.cbLogLevel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbLogLevel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbLogLevel.FormattingEnabled = True
        Me.cbLogLevel.Location = New System.Drawing.Point(1009, 590)
        Me.cbLogLevel.Name = "cbLogLevel"
        Me.cbLogLevel.Size = New System.Drawing.Size(84, 21)
        Me.cbLogLevel.TabIndex = 199
        '
        'tbDefaultSpotColor
        '
        Me.tbDefaultSpotColor.Location = New System.Drawing.Point(1152, 208)
        Me.tbDefaultSpotColor.Name = "tbDefaultSpotColor"
        Me.tbDefaultSpotColor.Size = New System.Drawing.Size(67, 23)
        Me.tbDefaultSpotColor.TabIndex = 118
        Me.tbDefaultSpotColor.Text = "-8323328"
        Me.tbDefaultSpotColor.Visible = False
        '
        'lblDefautlSpotColor
        '
        Me.lblDefautlSpotColor.BackColor = System.Drawing.Color.SteelBlue
        Me.lblDefautlSpotColor.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDefautlSpotColor.ForeColor = System.Drawing.Color.Red
        Me.lblDefautlSpotColor.Location = New System.Drawing.Point(231, 95)
        Me.lblDefautlSpotColor.Name = "lblDefautlSpotColor"
        Me.lblDefautlSpotColor.Size = New System.Drawing.Size(30, 14)
        Me.lblDefautlSpotColor.TabIndex = 117
        '
        'DataGridViewFreqColor
        '
        Me.DataGridViewFreqColor.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.DataGridViewFreqColor.BackgroundColor = System.Drawing.Color.White
        Me.DataGridViewFreqColor.BorderStyle = System.Windows.Forms.BorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.DarkCyan
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.ButtonShadow
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridViewFreqColor.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridViewFreqColor.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewFreqColor.Location = New System.Drawing.Point(6, 22)
        Me.DataGridViewFreqColor.Name = "DataGridViewFreqColor"
        Me.DataGridViewFreqColor.Size = New System.Drawing.Size(594, 182)
        Me.DataGridViewFreqColor.TabIndex = 120
        '
        'cbHideTaskbar
        '
        Me.cbHideTaskbar.AutoSize = True
        Me.cbHideTaskbar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbHideTaskbar.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbHideTaskbar.Location = New System.Drawing.Point(831, 458)
        Me.cbHideTaskbar.Name = "cbHideTaskbar"
        Me.cbHideTaskbar.Size = New System.Drawing.Size(226, 20)
        Me.cbHideTaskbar.TabIndex = 123
        Me.cbHideTaskbar.Text = "hide from taskbar when minimized"
        Me.cbHideTaskbar.UseVisualStyleBackColor = True
        Me.cbHideTaskbar.Visible = False
        '
        'DataGridViewIgnoreSpots
        '
        Me.DataGridViewIgnoreSpots.BackgroundColor = System.Drawing.Color.White
        Me.DataGridViewIgnoreSpots.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewIgnoreSpots.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.band, Me.mode})
        Me.DataGridViewIgnoreSpots.Location = New System.Drawing.Point(6, 19)
        Me.DataGridViewIgnoreSpots.Name = "DataGridViewIgnoreSpots"
        Me.DataGridViewIgnoreSpots.Size = New System.Drawing.Size(429, 182)
        Me.DataGridViewIgnoreSpots.TabIndex = 124
        '
        'band
        '
        Me.band.HeaderText = "Band"
        Me.band.Name = "band"
        '
        'mode
        '
        Me.mode.HeaderText = "Mode"
        Me.mode.Name = "mode"
        '
        'CheckBoxPanelModes
        '
        Me.CheckBoxPanelModes.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.CheckBoxPanelModes.Location = New System.Drawing.Point(7, 15)
        Me.CheckBoxPanelModes.Name = "CheckBoxPanelModes"
        Me.CheckBoxPanelModes.Size = New System.Drawing.Size(226, 191)
        Me.CheckBoxPanelModes.TabIndex = 126
        '
        'cbHideOnClose
        '
        Me.cbHideOnClose.AutoSize = True
        Me.cbHideOnClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbHideOnClose.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbHideOnClose.Location = New System.Drawing.Point(16, 25)
        Me.cbHideOnClose.Name = "cbHideOnClose"
        Me.cbHideOnClose.Size = New System.Drawing.Size(153, 20)
        Me.cbHideOnClose.TabIndex = 129
        Me.cbHideOnClose.Text = "hide window on close"
        Me.cbHideOnClose.UseVisualStyleBackColor = True
        '
        'CheckBoxPanelBands
        '
        Me.CheckBoxPanelBands.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxPanelBands.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.CheckBoxPanelBands.Location = New System.Drawing.Point(8, 21)
        Me.CheckBoxPanelBands.Name = "CheckBoxPanelBands"
        Me.CheckBoxPanelBands.Size = New System.Drawing.Size(250, 180)
        Me.CheckBoxPanelBands.TabIndex = 127
        '
        'DataGridViewTelnet
        '
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Consolas", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DataGridViewTelnet.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridViewTelnet.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.DataGridViewTelnet.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewTelnet.Location = New System.Drawing.Point(19, 82)
        Me.DataGridViewTelnet.Name = "DataGridViewTelnet"
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Consolas", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DataGridViewTelnet.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridViewTelnet.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.DataGridViewTelnet.Size = New System.Drawing.Size(1112, 374)
        Me.DataGridViewTelnet.TabIndex = 132
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label4.Location = New System.Drawing.Point(16, 28)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(141, 16)
        Me.Label4.TabIndex = 134
        Me.Label4.Text = "Callsign/User for telnet"
        '
        'tbTelnetUser
        '
        Me.tbTelnetUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbTelnetUser.ForeColor = System.Drawing.Color.Black
        Me.tbTelnetUser.Location = New System.Drawing.Point(164, 25)
        Me.tbTelnetUser.Name = "tbTelnetUser"
        Me.tbTelnetUser.Size = New System.Drawing.Size(89, 22)
        Me.tbTelnetUser.TabIndex = 135
        '
        'DataGridViewCallsignColor
        '
        Me.DataGridViewCallsignColor.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridViewCallsignColor.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
        Me.DataGridViewCallsignColor.BackgroundColor = System.Drawing.Color.DarkSlateGray
        Me.DataGridViewCallsignColor.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridViewCallsignColor.Location = New System.Drawing.Point(5, 22)
        Me.DataGridViewCallsignColor.Name = "DataGridViewCallsignColor"
        Me.DataGridViewCallsignColor.Size = New System.Drawing.Size(1214, 232)
        Me.DataGridViewCallsignColor.TabIndex = 136
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label11.Location = New System.Drawing.Point(19, 94)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(210, 16)
        Me.Label11.TabIndex = 138
        Me.Label11.Text = "Default TCI spot background color"
        '
        'GbColorFilters
        '
        Me.GbColorFilters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GbColorFilters.Controls.Add(Me.cbSendOnlyFiltered1)
        Me.GbColorFilters.Controls.Add(Me.tbSWLSpotcolor)
        Me.GbColorFilters.Controls.Add(Me.DataGridViewCallsignColor)
        Me.GbColorFilters.Controls.Add(Me.tbDefaultSpotColor)
        Me.GbColorFilters.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GbColorFilters.ForeColor = System.Drawing.Color.Wheat
        Me.GbColorFilters.Location = New System.Drawing.Point(15, 243)
        Me.GbColorFilters.Name = "GbColorFilters"
        Me.GbColorFilters.Size = New System.Drawing.Size(1426, 260)
        Me.GbColorFilters.TabIndex = 164
        Me.GbColorFilters.TabStop = False
        Me.GbColorFilters.Text = "special spot filter"
        '
        'cbSendOnlyFiltered1
        '
        Me.cbSendOnlyFiltered1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbSendOnlyFiltered1.AutoSize = True
        Me.cbSendOnlyFiltered1.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbSendOnlyFiltered1.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbSendOnlyFiltered1.Location = New System.Drawing.Point(1232, 22)
        Me.cbSendOnlyFiltered1.Name = "cbSendOnlyFiltered1"
        Me.cbSendOnlyFiltered1.Size = New System.Drawing.Size(176, 21)
        Me.cbSendOnlyFiltered1.TabIndex = 151
        Me.cbSendOnlyFiltered1.Text = "send only filtered to TCI"
        Me.cbSendOnlyFiltered1.UseVisualStyleBackColor = True
        '
        'tbSWLSpotcolor
        '
        Me.tbSWLSpotcolor.Location = New System.Drawing.Point(1108, 179)
        Me.tbSWLSpotcolor.Name = "tbSWLSpotcolor"
        Me.tbSWLSpotcolor.Size = New System.Drawing.Size(67, 23)
        Me.tbSWLSpotcolor.TabIndex = 188
        Me.tbSWLSpotcolor.Text = "-10329502"
        Me.tbSWLSpotcolor.Visible = False
        '
        'cbEnableUDP
        '
        Me.cbEnableUDP.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbEnableUDP.AutoSize = True
        Me.cbEnableUDP.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbEnableUDP.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbEnableUDP.Location = New System.Drawing.Point(19, 32)
        Me.cbEnableUDP.Name = "cbEnableUDP"
        Me.cbEnableUDP.Size = New System.Drawing.Size(151, 21)
        Me.cbEnableUDP.TabIndex = 147
        Me.cbEnableUDP.Text = "enable UDP-Output"
        Me.cbEnableUDP.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label7.Location = New System.Drawing.Point(16, 64)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(43, 13)
        Me.Label7.TabIndex = 144
        Me.Label7.Text = "UDP IP"
        '
        'Label12
        '
        Me.Label12.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label12.Location = New System.Drawing.Point(16, 89)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(52, 13)
        Me.Label12.TabIndex = 145
        Me.Label12.Text = "UDP-Port"
        '
        'tbUDPIP
        '
        Me.tbUDPIP.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbUDPIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbUDPIP.Location = New System.Drawing.Point(71, 59)
        Me.tbUDPIP.Name = "tbUDPIP"
        Me.tbUDPIP.Size = New System.Drawing.Size(100, 21)
        Me.tbUDPIP.TabIndex = 148
        '
        'Label31
        '
        Me.Label31.AutoSize = True
        Me.Label31.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label31.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label31.ForeColor = System.Drawing.Color.PaleTurquoise
        Me.Label31.Location = New System.Drawing.Point(398, 120)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(14, 19)
        Me.Label31.TabIndex = 196
        Me.Label31.Text = "i"
        '
        'Label30
        '
        Me.Label30.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label30.AutoSize = True
        Me.Label30.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label30.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label30.Location = New System.Drawing.Point(30, 122)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(230, 13)
        Me.Label30.TabIndex = 195
        Me.Label30.Text = "Send spots from connected clients to dx-cluster"
        '
        'cbTelnetSpotForwardTo
        '
        Me.cbTelnetSpotForwardTo.FormattingEnabled = True
        Me.cbTelnetSpotForwardTo.Location = New System.Drawing.Point(266, 117)
        Me.cbTelnetSpotForwardTo.Name = "cbTelnetSpotForwardTo"
        Me.cbTelnetSpotForwardTo.Size = New System.Drawing.Size(126, 24)
        Me.cbTelnetSpotForwardTo.TabIndex = 194
        '
        'Label29
        '
        Me.Label29.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label29.AutoSize = True
        Me.Label29.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label29.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label29.Location = New System.Drawing.Point(29, 93)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(59, 13)
        Me.Label29.TabIndex = 193
        Me.Label29.Text = "Telnet Port"
        '
        'Label28
        '
        Me.Label28.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label28.AutoSize = True
        Me.Label28.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label28.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label28.Location = New System.Drawing.Point(29, 65)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(50, 13)
        Me.Label28.TabIndex = 192
        Me.Label28.Text = "Telnet IP"
        '
        'tbTelnetOutputIP
        '
        Me.tbTelnetOutputIP.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbTelnetOutputIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbTelnetOutputIP.Location = New System.Drawing.Point(107, 60)
        Me.tbTelnetOutputIP.Name = "tbTelnetOutputIP"
        Me.tbTelnetOutputIP.Size = New System.Drawing.Size(80, 21)
        Me.tbTelnetOutputIP.TabIndex = 191
        Me.tbTelnetOutputIP.Text = "127.0.0.1"
        '
        'nupTelnetOutputPort
        '
        Me.nupTelnetOutputPort.Location = New System.Drawing.Point(107, 87)
        Me.nupTelnetOutputPort.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nupTelnetOutputPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nupTelnetOutputPort.Name = "nupTelnetOutputPort"
        Me.nupTelnetOutputPort.Size = New System.Drawing.Size(79, 23)
        Me.nupTelnetOutputPort.TabIndex = 190
        Me.nupTelnetOutputPort.Value = New Decimal(New Integer() {7300, 0, 0, 0})
        '
        'cbEnableTelnetOutput
        '
        Me.cbEnableTelnetOutput.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbEnableTelnetOutput.AutoSize = True
        Me.cbEnableTelnetOutput.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbEnableTelnetOutput.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbEnableTelnetOutput.Location = New System.Drawing.Point(29, 33)
        Me.cbEnableTelnetOutput.Name = "cbEnableTelnetOutput"
        Me.cbEnableTelnetOutput.Size = New System.Drawing.Size(155, 21)
        Me.cbEnableTelnetOutput.TabIndex = 189
        Me.cbEnableTelnetOutput.Text = "Telnet output/server"
        Me.cbEnableTelnetOutput.UseVisualStyleBackColor = True
        '
        'btnapply
        '
        Me.btnapply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnapply.BackColor = System.Drawing.Color.Silver
        Me.btnapply.FlatAppearance.BorderSize = 0
        Me.btnapply.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnapply.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnapply.ForeColor = System.Drawing.Color.Black
        Me.btnapply.Location = New System.Drawing.Point(1247, 583)
        Me.btnapply.Name = "btnapply"
        Me.btnapply.Size = New System.Drawing.Size(110, 28)
        Me.btnapply.TabIndex = 165
        Me.btnapply.Text = "apply"
        Me.btnapply.UseVisualStyleBackColor = False
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.BackColor = System.Drawing.Color.Silver
        Me.btnClose.FlatAppearance.BorderSize = 0
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.ForeColor = System.Drawing.Color.Black
        Me.btnClose.Location = New System.Drawing.Point(1125, 583)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(110, 28)
        Me.btnClose.TabIndex = 166
        Me.btnClose.Text = "cancel"
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.cbDisSpotterAF)
        Me.Panel1.Controls.Add(Me.cbDisSpotterOC)
        Me.Panel1.Controls.Add(Me.cbDisSpotterAS)
        Me.Panel1.Controls.Add(Me.cbDisSpotterSA)
        Me.Panel1.Controls.Add(Me.cbDisSpotterNA)
        Me.Panel1.Controls.Add(Me.cbDisSpotterEU)
        Me.Panel1.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Panel1.Location = New System.Drawing.Point(6, 19)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(260, 58)
        Me.Panel1.TabIndex = 127
        '
        'cbDisSpotterAF
        '
        Me.cbDisSpotterAF.AutoSize = True
        Me.cbDisSpotterAF.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisSpotterAF.Location = New System.Drawing.Point(160, 38)
        Me.cbDisSpotterAF.Name = "cbDisSpotterAF"
        Me.cbDisSpotterAF.Size = New System.Drawing.Size(63, 21)
        Me.cbDisSpotterAF.TabIndex = 6
        Me.cbDisSpotterAF.Text = "Africa"
        Me.cbDisSpotterAF.UseVisualStyleBackColor = True
        '
        'cbDisSpotterOC
        '
        Me.cbDisSpotterOC.AutoSize = True
        Me.cbDisSpotterOC.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisSpotterOC.Location = New System.Drawing.Point(160, 21)
        Me.cbDisSpotterOC.Name = "cbDisSpotterOC"
        Me.cbDisSpotterOC.Size = New System.Drawing.Size(80, 21)
        Me.cbDisSpotterOC.TabIndex = 5
        Me.cbDisSpotterOC.Text = "Oceania"
        Me.cbDisSpotterOC.UseVisualStyleBackColor = True
        '
        'cbDisSpotterAS
        '
        Me.cbDisSpotterAS.AutoSize = True
        Me.cbDisSpotterAS.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisSpotterAS.Location = New System.Drawing.Point(160, 4)
        Me.cbDisSpotterAS.Name = "cbDisSpotterAS"
        Me.cbDisSpotterAS.Size = New System.Drawing.Size(54, 21)
        Me.cbDisSpotterAS.TabIndex = 4
        Me.cbDisSpotterAS.Text = "Asia"
        Me.cbDisSpotterAS.UseVisualStyleBackColor = True
        '
        'cbDisSpotterSA
        '
        Me.cbDisSpotterSA.AutoSize = True
        Me.cbDisSpotterSA.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisSpotterSA.Location = New System.Drawing.Point(29, 38)
        Me.cbDisSpotterSA.Name = "cbDisSpotterSA"
        Me.cbDisSpotterSA.Size = New System.Drawing.Size(119, 21)
        Me.cbDisSpotterSA.TabIndex = 3
        Me.cbDisSpotterSA.Text = "South America"
        Me.cbDisSpotterSA.UseVisualStyleBackColor = True
        '
        'cbDisSpotterNA
        '
        Me.cbDisSpotterNA.AutoSize = True
        Me.cbDisSpotterNA.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisSpotterNA.Location = New System.Drawing.Point(29, 21)
        Me.cbDisSpotterNA.Name = "cbDisSpotterNA"
        Me.cbDisSpotterNA.Size = New System.Drawing.Size(117, 21)
        Me.cbDisSpotterNA.TabIndex = 2
        Me.cbDisSpotterNA.Text = "North America"
        Me.cbDisSpotterNA.UseVisualStyleBackColor = True
        '
        'cbDisSpotterEU
        '
        Me.cbDisSpotterEU.AutoSize = True
        Me.cbDisSpotterEU.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisSpotterEU.Location = New System.Drawing.Point(29, 4)
        Me.cbDisSpotterEU.Name = "cbDisSpotterEU"
        Me.cbDisSpotterEU.Size = New System.Drawing.Size(73, 21)
        Me.cbDisSpotterEU.TabIndex = 1
        Me.cbDisSpotterEU.Text = "Europe"
        Me.cbDisSpotterEU.UseVisualStyleBackColor = True
        '
        'cbShowSpotterCountry
        '
        Me.cbShowSpotterCountry.AutoSize = True
        Me.cbShowSpotterCountry.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbShowSpotterCountry.ForeColor = System.Drawing.Color.Gainsboro
        Me.cbShowSpotterCountry.Location = New System.Drawing.Point(18, 28)
        Me.cbShowSpotterCountry.Name = "cbShowSpotterCountry"
        Me.cbShowSpotterCountry.Size = New System.Drawing.Size(186, 20)
        Me.cbShowSpotterCountry.TabIndex = 168
        Me.cbShowSpotterCountry.Text = "show spotter country in grid"
        Me.cbShowSpotterCountry.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.cbDisDXAF)
        Me.Panel2.Controls.Add(Me.cbDisDXOC)
        Me.Panel2.Controls.Add(Me.cbDisDXAS)
        Me.Panel2.Controls.Add(Me.cbDisDXSA)
        Me.Panel2.Controls.Add(Me.cbDisDXNA)
        Me.Panel2.Controls.Add(Me.cbDisDXEU)
        Me.Panel2.ForeColor = System.Drawing.Color.WhiteSmoke
        Me.Panel2.Location = New System.Drawing.Point(6, 19)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(260, 66)
        Me.Panel2.TabIndex = 128
        '
        'cbDisDXAF
        '
        Me.cbDisDXAF.AutoSize = True
        Me.cbDisDXAF.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisDXAF.Location = New System.Drawing.Point(160, 39)
        Me.cbDisDXAF.Name = "cbDisDXAF"
        Me.cbDisDXAF.Size = New System.Drawing.Size(63, 21)
        Me.cbDisDXAF.TabIndex = 6
        Me.cbDisDXAF.Text = "Africa"
        Me.cbDisDXAF.UseVisualStyleBackColor = True
        '
        'cbDisDXOC
        '
        Me.cbDisDXOC.AutoSize = True
        Me.cbDisDXOC.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisDXOC.Location = New System.Drawing.Point(160, 22)
        Me.cbDisDXOC.Name = "cbDisDXOC"
        Me.cbDisDXOC.Size = New System.Drawing.Size(80, 21)
        Me.cbDisDXOC.TabIndex = 5
        Me.cbDisDXOC.Text = "Oceania"
        Me.cbDisDXOC.UseVisualStyleBackColor = True
        '
        'cbDisDXAS
        '
        Me.cbDisDXAS.AutoSize = True
        Me.cbDisDXAS.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisDXAS.Location = New System.Drawing.Point(160, 5)
        Me.cbDisDXAS.Name = "cbDisDXAS"
        Me.cbDisDXAS.Size = New System.Drawing.Size(54, 21)
        Me.cbDisDXAS.TabIndex = 4
        Me.cbDisDXAS.Text = "Asia"
        Me.cbDisDXAS.UseVisualStyleBackColor = True
        '
        'cbDisDXSA
        '
        Me.cbDisDXSA.AutoSize = True
        Me.cbDisDXSA.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisDXSA.Location = New System.Drawing.Point(29, 39)
        Me.cbDisDXSA.Name = "cbDisDXSA"
        Me.cbDisDXSA.Size = New System.Drawing.Size(119, 21)
        Me.cbDisDXSA.TabIndex = 3
        Me.cbDisDXSA.Text = "South America"
        Me.cbDisDXSA.UseVisualStyleBackColor = True
        '
        'cbDisDXNA
        '
        Me.cbDisDXNA.AutoSize = True
        Me.cbDisDXNA.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisDXNA.Location = New System.Drawing.Point(29, 22)
        Me.cbDisDXNA.Name = "cbDisDXNA"
        Me.cbDisDXNA.Size = New System.Drawing.Size(117, 21)
        Me.cbDisDXNA.TabIndex = 2
        Me.cbDisDXNA.Text = "North America"
        Me.cbDisDXNA.UseVisualStyleBackColor = True
        '
        'cbDisDXEU
        '
        Me.cbDisDXEU.AutoSize = True
        Me.cbDisDXEU.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbDisDXEU.Location = New System.Drawing.Point(29, 5)
        Me.cbDisDXEU.Name = "cbDisDXEU"
        Me.cbDisDXEU.Size = New System.Drawing.Size(73, 21)
        Me.cbDisDXEU.TabIndex = 1
        Me.cbDisDXEU.Text = "Europe"
        Me.cbDisDXEU.UseVisualStyleBackColor = True
        '
        'tbWebIP
        '
        Me.tbWebIP.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbWebIP.ForeColor = System.Drawing.Color.Black
        Me.tbWebIP.Location = New System.Drawing.Point(131, 61)
        Me.tbWebIP.Name = "tbWebIP"
        Me.tbWebIP.Size = New System.Drawing.Size(100, 22)
        Me.tbWebIP.TabIndex = 174
        Me.tbWebIP.Text = "localhost"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label14.Location = New System.Drawing.Point(42, 95)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(31, 16)
        Me.Label14.TabIndex = 173
        Me.Label14.Text = "Port"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Gainsboro
        Me.Label15.Location = New System.Drawing.Point(42, 64)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(82, 16)
        Me.Label15.TabIndex = 172
        Me.InitializeComponentPart2()
        Me.InitializeComponentPart3()
        Me.InitializeComponentPart4()
        Me.InitializeComponentPart5()
    End Sub

End Class
