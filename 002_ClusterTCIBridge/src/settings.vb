' Declares the controls and working fields of a Windows Forms settings dialog, a partial class
' whose designer-built controls are wired through WithEvents. Alongside them it holds strings,
' flags, a data set and table, GMap.NET map objects, text-to-speech controls and several panels.
' Option Strict Off lets code in this file use late binding and implicit narrowing conversions.
Option Strict Off

Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.Net.Http
Imports Microsoft.Web.WebView2.Core
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsForms
Imports GMap.NET.WindowsForms.Markers
Imports Newtonsoft.Json.Linq

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class settings
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these are WithEvents, any method with a matching Handles clause is attached as soon
    ''' as a control is assigned to the field, and is detached from the old control when the field
    ''' is reassigned.
    ''' </summary>
    Friend WithEvents Button17 As Button
    Friend WithEvents Label83 As Label
    Friend WithEvents cbPropagationDisabled As CheckBox
    Friend WithEvents gbQLogSettings As GroupBox
    Friend WithEvents TableLayoutPanel11 As TableLayoutPanel
    Friend WithEvents tbQLogPath As TextBox
    Friend WithEvents Button18 As Button
    Friend WithEvents Label84 As Label
    Friend WithEvents cbShowOnlyCurrentModegroup As CheckBox
    Friend WithEvents cbClearOnModeGroupChange As CheckBox
    Friend WithEvents numMapSpotRectWidthScale As NumericUpDown
    Friend WithEvents Label86 As Label
    Friend WithEvents numMapSpotFontScale As NumericUpDown
    Friend WithEvents Label85 As Label
    Friend WithEvents Label89 As Label
    Friend WithEvents Label88 As Label
    Friend WithEvents numMapSpotRectHeightScale As NumericUpDown
    Friend WithEvents Label87 As Label
    Friend WithEvents cbNoModeHamlib As CheckBox
    Friend WithEvents cbNoModeTCI As CheckBox
    Friend WithEvents cbNoModeTCISpotInfo As CheckBox
    Friend WithEvents gbDXLabSettings As GroupBox
    Friend WithEvents TableLayoutPanel12 As TableLayoutPanel
    Friend WithEvents tbDXLabPath As TextBox
    Friend WithEvents Button19 As Button
    Friend WithEvents Label90 As Label
    Friend WithEvents cbUDPSendAll As CheckBox
    Friend WithEvents lblDefautlSpotTextColor As Label
    Friend WithEvents Label91 As Label
    Friend WithEvents tbDefaultSpotTextColor As TextBox
    Friend WithEvents cbHideCountryFlag As CheckBox
    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents Label40 As Label
    Friend WithEvents numTickerSpeed As NumericUpDown
    Friend WithEvents cbSpotToN1MM As CheckBox
    Friend WithEvents btnPickN1MMWindow As Button
    Friend WithEvents lblN1MMWindowTarget As Label

    ''' <summary>
    ''' These String fields start as Nothing; in VB an equality test with = treats Nothing and an
    ''' empty string as equal, so the two cannot be told apart that way.
    ''' </summary>
    Dim oldTCIIP As String
    Dim oldTCIPort As String
    Dim oldRadioType As String
    Dim oldHamlibRadio As String
    Dim oldHamlibPort As String
    Dim oldHamlibBaud As String
    Dim oldTelnetData As DataTable
    Dim oldgbHideTCI As Boolean
    Dim oldgbHideTelnet As Boolean
    Dim oldgbHideRaw As Boolean
    Dim NeedLogCacheClean As String
    Dim oldTelnetOutputEnabled As Boolean
    Dim oldTelnetOutputPort As String
    Dim oldTelnetOutputIP As String
    ''' <summary>
    ''' A GMap.NET marker is drawn only after it is added to an overlay's Markers and that overlay
    ''' is in the map control's Overlays collection.
    ''' </summary>
    Private pickerMap As GMapControl
    Private overlay As GMapOverlay
    Private pickMarker As GMarkerGoogle
    Private hamlibEndpointTextBox As TextBox
    ''' <summary>
    ''' These text-to-speech controls are not WithEvents, so their events must be attached with
    ''' AddHandler rather than a Handles clause.
    ''' </summary>
    Private tabTextToSpeech As TabPage
    Private gbTextToSpeech As GroupBox
    Private cbTtsEnabled As CheckBox
    Private cbTtsNewDxcc As CheckBox
    Private cbTtsNewBand As CheckBox
    Private cbTtsNewBandMode As CheckBox
    Private cbTtsSpecialCallsignFilter As CheckBox
    Private cbTtsAudioDevice As ComboBox
    Private trkTtsLevel As TrackBar
    Private lblTtsLevelValue As Label

    Private lastMapKey As String                 ' ID of last loaded map
    ''' <summary>
    ''' Integer fields start at zero and Color fields at Color.Empty until assigned.
    ''' </summary>
    Private lastBrightness As Integer
    Private lastContrast As Integer
    Private lastBeamColor As Color
    Private lastBeamCenterColor As Color
    Private lastGreylineAlpha As Integer
    Private lastGreylineColor As Color
    ''' <summary>
    ''' A DataTable can belong to only one DataSet at a time, so adding dtTelnet to dsTelnet throws
    ''' if it is already in another set.
    ''' </summary>
    Dim dsTelnet As DataSet
    Dim dtTelnet As DataTable
    Private dragStart As Point

    Private overlayDisableNotifySettings As xPanel
    Private overlayDisableCustomSoundSettings As xPanel
    Private overlayDisableAlarmSettings As xPanel

    ''' <summary>
    ''' Starts as False, like any Boolean field, until it is set.
    ''' </summary>
    Private InitHamlibDone As Boolean
End Class
