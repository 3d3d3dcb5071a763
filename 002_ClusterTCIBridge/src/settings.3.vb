' Builds the settings form's "Text to speech" tab in code and a hidden text box that overlays the
' Hamlib port combo box. Text-to-speech options are stored in the INI file's "TTS" section as
' "1"/"0" flags plus a device id and a volume. Loading and saving both end by copying the
' on-screen values into the shared SpotSpeechAnnouncer, so speech follows the form. The Hamlib
' helpers read the selected rig's port hint and read or write the endpoint through the port combo
' box or its overlay. The load, save and apply routines use the TTS controls without null checks,
' so they need the controls the constructor creates.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2
Imports GMap.NET.WindowsForms
Imports static_data

Partial Public Class settings
    Inherits System.Windows.Forms.Form

    Public TelnetUser As String = ""

#Region "Declarations"
    Private isLoading As Boolean = True
    Private ReadOnly FreqMan As New FrequencyManager()
    Private previewGreyline As New GreylineDrawer()
    Private isMapReady As Boolean = False
    Private selectedN1MMWindowSignature As String = String.Empty
    Private selectedN1MMWindowClass As String = String.Empty
    Private selectedN1MMEditClass As String = String.Empty
    Private passwordVisible As Boolean = False
    Private isDragging As Boolean = False

    ''' <summary>
    ''' InitializeComponent has to run first, because the helpers after it read designer controls
    ''' such as TabControl1, cbHamlibPort and gbHamlib.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        CreateCheckBoxesMode()
        CreateCheckBoxesBands()
        InitializeDataGridViewCallsignColor()
        InitializeHamlibEndpointEditor()
        InitializeTextToSpeechSettings()
    End Sub

    ''' <summary>
    ''' Creates the tab page first so EnsureTextToSpeechTab can position it, then builds the group
    ''' box and its children. It fills the device list last, so a later load can select a saved
    ''' device id.
    ''' </summary>
    Private Sub InitializeTextToSpeechSettings()
        tabTextToSpeech = New TabPage() With {
            .Name = "tabTextToSpeech",
            .Text = "Text to speech",
            .BackColor = Color.Black
        }
        EnsureTextToSpeechTab()

        gbTextToSpeech = New GroupBox() With {
            .Name = "gbTextToSpeech",
            .Text = "Text To Speech",
            .Font = New Font("Microsoft Sans Serif", 10.0!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte)),
            .ForeColor = Color.Wheat,
            .Location = New Point(15, 15),
            .Size = New Size(720, 245),
            .TabStop = False
        }

        cbTtsEnabled = New CheckBox() With {
            .Name = "cbTtsEnabled",
            .Text = "enable voice announcements",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(15, 24)
        }

        cbTtsNewDxcc = New CheckBox() With {
            .Name = "cbTtsNewDxcc",
            .Text = "new DXCC",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(35, 55)
        }

        cbTtsNewBand = New CheckBox() With {
            .Name = "cbTtsNewBand",
            .Text = "new Band",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(35, 82)
        }

        cbTtsNewBandMode = New CheckBox() With {
            .Name = "cbTtsNewBandMode",
            .Text = "new Band/Mode",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(35, 109)
        }

        cbTtsSpecialCallsignFilter = New CheckBox() With {
            .Name = "cbTtsSpecialCallsignFilter",
            .Text = "special callsign filter",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(35, 136)
        }

        Dim lblDev As New Label() With {
            .Text = "Sound device",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(260, 55)
        }

        ' SelectedValue returns each device's Id, which is what gets saved and passed to the
        ' announcer. The list shows each device's Name.
        cbTtsAudioDevice = New ComboBox() With {
            .Name = "cbTtsAudioDevice",
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .ForeColor = Color.Black,
            .Location = New Point(365, 51),
            .Size = New Size(330, 24),
            .DisplayMember = "Name",
            .ValueMember = "Id"
        }

        Dim lblLvl As New Label() With {
            .Text = "Level",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(260, 91)
        }

        ' The start value of 100 matches the label's hand-set "100%", because ValueChanged does
        ' not fire for the initial value.
        trkTtsLevel = New TrackBar() With {
            .Name = "trkTtsLevel",
            .Minimum = 0,
            .Maximum = 100,
            .TickFrequency = 10,
            .Value = 100,
            .Location = New Point(365, 77),
            .Size = New Size(280, 42)
        }

        lblTtsLevelValue = New Label() With {
            .Name = "lblTtsLevelValue",
            .Text = "100%",
            .AutoSize = True,
            .ForeColor = Color.Gainsboro,
            .Location = New Point(650, 91)
        }

        ' Keeps the percentage label in step with the slider. For example, moving it to 40 shows
        ' "40%".
        AddHandler trkTtsLevel.ValueChanged, AddressOf trkTtsLevel_ValueChanged

        gbTextToSpeech.Controls.Add(cbTtsEnabled)
        gbTextToSpeech.Controls.Add(cbTtsNewDxcc)
        gbTextToSpeech.Controls.Add(cbTtsNewBand)
        gbTextToSpeech.Controls.Add(cbTtsNewBandMode)
        gbTextToSpeech.Controls.Add(cbTtsSpecialCallsignFilter)
        gbTextToSpeech.Controls.Add(lblDev)
        gbTextToSpeech.Controls.Add(cbTtsAudioDevice)
        gbTextToSpeech.Controls.Add(lblLvl)
        gbTextToSpeech.Controls.Add(trkTtsLevel)
        gbTextToSpeech.Controls.Add(lblTtsLevelValue)

        tabTextToSpeech.Controls.Add(gbTextToSpeech)
        ' Puts the group box on top of any other controls already on the tab page.
        gbTextToSpeech.BringToFront()

        LoadTextToSpeechAudioDevices()
    End Sub

    ''' <summary>
    ''' Keeps the tab at index 1. With no pages, Math.Min(1, 0) inserts it at 0. With five pages it
    ''' goes in at 1. If it already sits at index 3, it is removed and put back at 1. If it is the
    ''' only page, it stays at 0.
    ''' </summary>
    Private Sub EnsureTextToSpeechTab()
        If TabControl1 Is Nothing OrElse tabTextToSpeech Is Nothing Then Exit Sub

        If Not TabControl1.TabPages.Contains(tabTextToSpeech) Then
            TabControl1.TabPages.Insert(Math.Min(1, TabControl1.TabPages.Count), tabTextToSpeech)
            Exit Sub
        End If

        If TabControl1.TabPages.IndexOf(tabTextToSpeech) <> 1 AndAlso TabControl1.TabPages.Count > 1 Then
            TabControl1.TabPages.Remove(tabTextToSpeech)
            TabControl1.TabPages.Insert(1, tabTextToSpeech)
        End If
    End Sub

    ''' <summary>
    ''' Binding replaces the list's items with the devices the announcer reports.
    ''' </summary>
    Private Sub LoadTextToSpeechAudioDevices()
        Dim devices = SpotSpeechAnnouncer.GetAudioOutputDevices()
        cbTtsAudioDevice.DataSource = devices
    End Sub

    Private Sub trkTtsLevel_ValueChanged(sender As Object, e As EventArgs)
        If lblTtsLevelValue IsNot Nothing Then
            lblTtsLevelValue.Text = trkTtsLevel.Value.ToString() & "%"
        End If
    End Sub

    ''' <summary>
    ''' Only the exact text "1" turns a flag on. Voice output is off by default, while each
    ''' announcement type is on by default.
    ''' </summary>
    Private Sub LoadTextToSpeechSettings()
        cbTtsEnabled.Checked = (helper.INI_ReadValueFromFile("TTS", "Enabled", "0", Form1.inifile) = "1")
        cbTtsNewDxcc.Checked = (helper.INI_ReadValueFromFile("TTS", "NewDXCC", "1", Form1.inifile) = "1")
        cbTtsNewBand.Checked = (helper.INI_ReadValueFromFile("TTS", "NewBand", "1", Form1.inifile) = "1")
        cbTtsNewBandMode.Checked = (helper.INI_ReadValueFromFile("TTS", "NewBandMode", "1", Form1.inifile) = "1")
        cbTtsSpecialCallsignFilter.Checked = (helper.INI_ReadValueFromFile("TTS", "SpecialCallsignFilter", "1", Form1.inifile) = "1")

        Dim deviceId As String = helper.INI_ReadValueFromFile("TTS", "AudioOutputId", "", Form1.inifile)
        If Not cbTtsAudioDevice Is Nothing Then
            ' A saved id that matches no device leaves SelectedIndex at -1. The next step then
            ' falls back to the first device, if there is one.
            cbTtsAudioDevice.SelectedValue = deviceId
            If cbTtsAudioDevice.SelectedIndex < 0 AndAlso cbTtsAudioDevice.Items.Count > 0 Then
                cbTtsAudioDevice.SelectedIndex = 0
            End If
        End If

        Dim level As Integer
        ' Text that is not a number falls back to 100. The clamp then limits the result to 0–100;
        ' for example, "150" becomes 100 and "-5" becomes 0. The clamp matters because assigning
        ' an out-of-range Value to a TrackBar throws.
        If Not Integer.TryParse(helper.INI_ReadValueFromFile("TTS", "Volume", "100", Form1.inifile), level) Then
            level = 100
        End If
        level = Math.Max(trkTtsLevel.Minimum, Math.Min(trkTtsLevel.Maximum, level))
        trkTtsLevel.Value = level

        ' Pushes the loaded values into the announcer, so speech matches the form without waiting
        ' for a save.
        ApplyTextToSpeechSettingsToRuntime()
    End Sub

    ''' <summary>
    ''' Writes each flag with the same "1"/"0" encoding the load routine reads. If no device is
    ''' selected, it stores an empty id.
    ''' </summary>
    Private Sub SaveTextToSpeechSettings()
        Dim selectedAudioId As String = ""
        If Not cbTtsAudioDevice Is Nothing AndAlso Not cbTtsAudioDevice.SelectedValue Is Nothing Then
            selectedAudioId = cbTtsAudioDevice.SelectedValue.ToString()
        End If

        helper.INI_WriteValueToFile("TTS", "Enabled", If(cbTtsEnabled.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("TTS", "NewDXCC", If(cbTtsNewDxcc.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("TTS", "NewBand", If(cbTtsNewBand.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("TTS", "NewBandMode", If(cbTtsNewBandMode.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("TTS", "SpecialCallsignFilter", If(cbTtsSpecialCallsignFilter.Checked, "1", "0"), Form1.inifile)
        helper.INI_WriteValueToFile("TTS", "AudioOutputId", selectedAudioId, Form1.inifile)
        helper.INI_WriteValueToFile("TTS", "Volume", trkTtsLevel.Value.ToString(), Form1.inifile)

        ApplyTextToSpeechSettingsToRuntime()
    End Sub

    ''' <summary>
    ''' Copies the current control state into SpotSpeechAnnouncer. Volume is passed as the slider's
    ''' 0–100 value.
    ''' </summary>
    Private Sub ApplyTextToSpeechSettingsToRuntime()
        SpotSpeechAnnouncer.Enabled = cbTtsEnabled.Checked
        SpotSpeechAnnouncer.AnnounceNewDxcc = cbTtsNewDxcc.Checked
        SpotSpeechAnnouncer.AnnounceNewBand = cbTtsNewBand.Checked
        SpotSpeechAnnouncer.AnnounceNewBandMode = cbTtsNewBandMode.Checked
        SpotSpeechAnnouncer.AnnounceSpecialCallsignFilter = cbTtsSpecialCallsignFilter.Checked
        SpotSpeechAnnouncer.Volume = trkTtsLevel.Value

        ' With no selected device, the announcer gets an empty id, the same as the empty value the
        ' save routine writes.
        If Not cbTtsAudioDevice Is Nothing AndAlso Not cbTtsAudioDevice.SelectedValue Is Nothing Then
            SpotSpeechAnnouncer.AudioOutputId = cbTtsAudioDevice.SelectedValue.ToString()
        Else
            SpotSpeechAnnouncer.AudioOutputId = ""
        End If
    End Sub

    ''' <summary>
    ''' The text box copies the port combo box's font, position, size, anchor, colours and tab
    ''' order, so showing it covers the combo box in the same place. It starts hidden.
    ''' </summary>
    Private Sub InitializeHamlibEndpointEditor()
        hamlibEndpointTextBox = New TextBox() With {
            .Name = "tbHamlibEndpoint",
            .Visible = False,
            .Font = cbHamlibPort.Font,
            .Location = cbHamlibPort.Location,
            .Size = cbHamlibPort.Size,
            .Anchor = cbHamlibPort.Anchor,
            .ForeColor = cbHamlibPort.ForeColor,
            .BackColor = cbHamlibPort.BackColor,
            .TabIndex = cbHamlibPort.TabIndex
        }

        gbHamlib.Controls.Add(hamlibEndpointTextBox)
        ' Without BringToFront, the combo box could stay on top and hide the text box when it is
        ' shown.
        hamlibEndpointTextBox.BringToFront()
    End Sub

    Private Function GetSelectedHamlibRigInfo() As HamlibRigInfo
        ' Returns Nothing when no rig is selected or when the selected item is not a
        ' HamlibRigInfo.
        Return TryCast(cbHamlibRadio.SelectedItem, HamlibRigInfo)
    End Function

    ''' <summary>
    ''' A missing rig counts as serial. The hint is trimmed and lower-cased, so an empty hint or "
    ''' Serial " gives True, while "network" gives False.
    ''' </summary>
    Private Function HamlibRigUsesSerialPort(info As HamlibRigInfo) As Boolean
        If info Is Nothing Then
            Return True
        End If

        Dim portTypeHint = If(info.PortTypeHint, String.Empty).Trim().ToLowerInvariant()
        Return portTypeHint.Length = 0 OrElse portTypeHint = "serial"
    End Function

    ''' <summary>
    ''' Reads from whichever control is showing: the overlay text box when visible, otherwise the
    ''' combo box text.
    ''' </summary>
    Private Function GetHamlibEndpointText() As String
        If Not hamlibEndpointTextBox Is Nothing AndAlso hamlibEndpointTextBox.Visible Then
            Return hamlibEndpointTextBox.Text
        End If

        Return cbHamlibPort.Text
    End Function

    ''' <summary>
    ''' Writes the value to both controls, so the endpoint survives a switch between the serial and
    ''' endpoint views.
    ''' </summary>
    Private Sub SetHamlibEndpointText(value As String)
        cbHamlibPort.Text = value
        If Not hamlibEndpointTextBox Is Nothing Then
            hamlibEndpointTextBox.Text = value
        End If
    End Sub
#End Region

End Class
