' The Map form keeps the map's controls and the shared state its drawing, zoom, spot, ISS, beam,
' propagation and aurora features work from. Each toggle property acts only when its value
' changes: it writes "1" or "0" under the "Map" section of Form1.inifile and then either redraws
' or keeps the ISS flags in step with each other. The three ISS detail flags decide the master ISS
' flag, while setting the master flag sets all three. The constructor loads the marble map
' resource and records its size before InitializeComponent runs.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports Cluster_TCI_Bridge.Map
Imports Cluster_TCI_Bridge.MUF
Imports Microsoft.VisualBasic.Logging
Imports Newtonsoft.Json
Imports System.Drawing.Drawing2D
Partial Public Class Map
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets the form's methods attach to these controls' events through Handles clauses.
    ''' </summary>
    Friend WithEvents TSMenuISSVisibility As ToolStripMenuItem
    Friend WithEvents TSMenuBeam As ToolStripMenuItem
    Friend WithEvents TSMenuCQ As ToolStripMenuItem
    Friend WithEvents TSMenuITU As ToolStripMenuItem
    Friend WithEvents numAzimuth As NumericUpDown
    Friend WithEvents TSMenuMaps As ToolStripMenuItem
    Friend WithEvents TSMenuSetup As ToolStripMenuItem
    Friend WithEvents pnlProp As Panel
    Friend WithEvents cbPropBand As ComboBox
    Friend WithEvents numPropMinutesBack As NumericUpDown
    Friend WithEvents rbPropModeDigi As RadioButton
    Friend WithEvents rbPropModeCW As RadioButton
    Friend WithEvents rbPropModePhone As RadioButton
    Friend WithEvents Label4 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TSMenuProp As ToolStripMenuItem
    Friend WithEvents TSMenuAurora As ToolStripMenuItem
    Friend WithEvents TSMenuOverlays As ToolStripMenuItem
    Friend WithEvents TSMenuTimezones As ToolStripMenuItem
    Friend WithEvents TSMenuCities As ToolStripMenuItem
    Friend WithEvents lblDigiColor As Label
    Friend WithEvents lblCWColor As Label
    Friend WithEvents lblPhoneColor As Label
    Friend WithEvents numAlphaDigi As NumericUpDown
    Friend WithEvents numAlphaCW As NumericUpDown
    Friend WithEvents numAlphaPhone As NumericUpDown
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents lblPropSpots As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents numPropWidth As NumericUpDown
    Friend WithEvents lblloading As Label
    Friend WithEvents cbFollowRadio As CheckBox

    Public greyline As Boolean = False
    ''' <summary>
    ''' This is the Windows Forms Timer, so its Tick runs on the UI thread and can touch controls
    ''' without marshalling.
    ''' </summary>
    Private WithEvents clockTimer As New Timer()
    Private MapFormIsLoading As Boolean = False
    Private propagationBuildRunning As Integer = 0
    Public processedSpotPositions As New Dictionary(Of Point, Integer)()
    Public processedSpots As New Dictionary(Of String, SpotInfo)()
    Private processedSpotsCallsignFreq As New Dictionary(Of String, Boolean)()
    Private isISSTaskRunning As Boolean = False

    Private _showISS As Boolean
    Private _showISSLocation As Boolean
    Private _showISSCourse As Boolean
    Private _showISSVisibility As Boolean
    Private WithEvents propagationTimer As New Timer()

    Public Property ShowISS As Boolean
        Get
            Return _showISS
        End Get
        Set(value As Boolean)
            If _showISS <> value Then
                _showISS = value
                INI_WriteValueToFile("Map", "ISS", If(value, "1", "0"), Form1.inifile)
                ' Each of these setters writes its own key and then rewrites the ISS key through
                ' UpdateISSVisibilityState. Turning ShowISS off with all three detail flags on
                ' therefore first records the master flag as true, because two flags are still on,
                ' and only ends at false and "0" once the third flag is cleared. Any detail flag
                ' that already matches the new value is left alone.
                ShowISSLocation = value
                ShowISSCourse = value
                ShowISSVisibility = value
            End If
        End Set
    End Property

    Public Property ShowISSLocation As Boolean
        Get
            Return _showISSLocation
        End Get
        Set(value As Boolean)
            If _showISSLocation <> value Then
                _showISSLocation = value
                INI_WriteValueToFile("Map", "ISSLocation", If(value, "1", "0"), Form1.inifile)
                UpdateISSVisibilityState()
            End If
        End Set
    End Property

    Public Property ShowISSCourse As Boolean
        Get
            Return _showISSCourse
        End Get
        Set(value As Boolean)
            If _showISSCourse <> value Then
                _showISSCourse = value
                INI_WriteValueToFile("Map", "ISSCourse", If(value, "1", "0"), Form1.inifile)
                UpdateISSVisibilityState()
            End If
        End Set
    End Property

    Public Property ShowISSVisibility As Boolean
        Get
            Return _showISSVisibility
        End Get
        Set(value As Boolean)
            If _showISSVisibility <> value Then
                _showISSVisibility = value
                INI_WriteValueToFile("Map", "ISSVisibility", If(value, "1", "0"), Form1.inifile)
                UpdateISSVisibilityState()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The master flag is recomputed as the OR of the three detail flags. It is written to the
    ''' backing field rather than through ShowISS, because that setter would push its value back
    ''' onto all three flags and undo a single change. For example, clearing only ShowISSCourse
    ''' while the location flag is on leaves the master flag true.
    ''' </summary>
    Private Sub UpdateISSVisibilityState()
        _showISS = _showISSLocation OrElse _showISSCourse OrElse _showISSVisibility
        INI_WriteValueToFile("Map", "ISS", If(_showISS, "1", "0"), Form1.inifile)
        UpdateISSMenuText()
    End Sub

    Private _showBeam As Boolean

    Public Property ShowBeam As Boolean
        Get
            Return _showBeam
        End Get
        Set(value As Boolean)
            If _showBeam <> value Then
                _showBeam = value
                INI_WriteValueToFile("Map", "Beam", If(value, "1", "0"), Form1.inifile)
                ' Invalidate only queues a repaint, so the beam appears or disappears on the next
                ' Paint.
                Me.Invalidate()
            End If
        End Set
    End Property


    Private _autostart As Boolean

    ''' <summary>
    ''' Unlike the map toggles, this setter only stores the value: it has no change check, writes
    ''' nothing to the INI file and requests no repaint.
    ''' </summary>
    Public Property autostart As Boolean
        Get
            Return _autostart
        End Get
        Set(value As Boolean)
            _autostart = value
        End Set
    End Property

    Private mapImage As Image
    ''' <summary>
    ''' Zoom factors are relative to originalImageSize, so both the current factor and the minimum
    ''' start at 1.0, the unscaled size.
    ''' </summary>
    Public imageZoomFactor As Double = 1.0R
    Private minZoomFactor As Double = 1.0R
    Private isDragging As Boolean = False
    Public originalImageSize As Size
    Private customRenderer As CustomMenuRenderer = New CustomMenuRenderer()
    Private ReadOnly webRenderService As MapWebRenderService = New MapWebRenderService()
    Private ReadOnly auroraData As New AuroraData()
    Private ReadOnly auroraOverlayLock As New Object()
    ''' <summary>
    ''' The value starts at Date.MinValue, earlier than any real build time.
    ''' </summary>
    Private auroraOverlayLastBuildUtc As Date = Date.MinValue
    Private auroraOverlayBuildRunning As Integer = 0

    Private isZooming As Boolean = False
    ''' <summary>
    ''' These are plain lock objects, separate from the data they guard, for code that shares
    ''' mapImage across threads.
    ''' </summary>
    Private ReadOnly mapImageLock As New Object
    Private activeCircleDetailForm As CircleDetailData = Nothing
    Private activeCirclePosition As Point? = Nothing
    Private hoverPosition As Point? = Nothing
    Private moonScreenBounds As Rectangle = Rectangle.Empty
    Private moonDrawCenter As Point = Point.Empty
    Private debugRects As New List(Of Rectangle)()
    Private previousTooltipText As String = ""
    Private drawnClusters As New Dictionary(Of Point, Cluster)()
    Private originalClusterPositionsXY As New Dictionary(Of Point, Point)()
    Private spotsBufferedCount As Integer = 0
    Private currentMousePosition As Point = Point.Empty
    Private sunImg As Image = My.Resources.sun
    Private moonImg As Image = My.Resources.moon

    Private beamSteps As Integer = 1400
    Private beamDistance As Integer = 20000
    Private beamAngle As Integer = 30
    Private beamAzimuth As Integer = 300
    ''' <summary>
    ''' Field initializers run when the form is constructed, so these copy Form1's home coordinates
    ''' at that moment. Later changes in Form1 do not reach them unless they are assigned again.
    ''' </summary>
    Private beamHomeLat As Double = Form1.homelocatorLat
    Private beamHomeLon As Double = Form1.homelocatorLon

    ''' <summary>
    ''' Each mode and band pair keeps its own bitmap, and its build time is stored under the same
    ''' tuple key in propagationCacheTimes. The tuple element names are for readability only; key
    ''' equality compares the two strings, case-sensitively.
    ''' </summary>
    Private propagationCaches As New Dictionary(Of (mode As String, band As String), Bitmap)()
    Private propagationCacheTimes As New Dictionary(Of (mode As String, band As String), DateTime)()
    ''' <summary>
    ''' The refresh interval is fixed at five seconds.
    ''' </summary>
    Private ReadOnly propagationCacheInterval As TimeSpan = TimeSpan.FromSeconds(5)
    Private ReadOnly propagationLock As New Object()
    ' Performance: merkt sich, ob bereits ein Repaint geplant ist
    Private paintPending As Boolean = False

    ' Add a flag to indicate when to show the loading overlay
    Private showLoadingOverlay As Boolean = False

    ' Add a variable to store the loading text
    Private loadingText As String = ""

    Private isUpdatingBand As Boolean = False
    Private isUpdatingMode As Boolean = False

    Public Sub New()
        mapImage = My.Resources.map_marble
        ' The unzoomed image size is taken from the resource before any zoom is applied. It is the
        ' base that imageZoomFactor scales, starting at 1.0. Set before InitializeComponent, whose
        ' ClientSize already raises Map_Resize.
        originalImageSize = mapImage.Size
        InitializeComponent()
    End Sub

End Class
