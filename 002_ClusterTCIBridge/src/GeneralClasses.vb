''' <summary>
''' Plain data holders for map rendering. MapRenderRequest carries everything one render needs:
''' size, style key, layer toggles, view centre and zoom, home point, beam geometry, brightness and
''' contrast, colours, propagation settings and a spot table. MapStyleConfig and MapStyleDef hold
''' per-style colour and brightness values. The only computed member is the greyline colour in
''' MapStyleConfig.
''' </summary>
Public Class MapRenderRequest
    Public Property Width As Integer
    Public Property Height As Integer
    Public Property MapStyle As String

    Public Property ShowGreyline As Boolean
    Public Property ShowTwilightLines As Boolean
    Public Property ShowGreylineLegend As Boolean
    Public Property ShowSpots As Boolean
    Public Property ShowBlobs As Boolean
    Public Property ShowISS As Boolean
    Public Property ShowBeam As Boolean
    Public Property ShowPropagation As Boolean
    Public Property ShowAurora As Boolean
    Public Property ShowCQZones As Boolean
    Public Property ShowITUZones As Boolean

    Public Property Lat As Double
    Public Property Lon As Double
    Public Property Zoom As Double

    Public Property HomeLat As Double
    Public Property HomeLon As Double

    Public Property BeamAzimuth As Double
    Public Property BeamWidth As Double
    ''' <summary>
    ''' Beam distance and step count start at 20000 and 1400; every other beam value starts at zero.
    ''' </summary>
    Public Property BeamDistance As Double = 20000
    Public Property BeamSteps As Integer = 1400

    Public Property Brightness As Integer
    Public Property Contrast As Integer

    ''' <summary>
    ''' These colours are stored as Integer, unlike the Color properties of the style classes.
    ''' </summary>
    Public Property GreylineColor As Integer
    Public Property BeamColor As Integer
    Public Property BeamCenterColor As Integer

    Public Property PropBand As String
    Public Property PropMode As String
    Public Property PropWidth As Integer
    Public Property PropMinutes As Integer

    Public Property SpotTable As DataTable
End Class

Public Class MapStyleConfig
    Public Property Key As String
    Public Property DisplayName As String
    Public Property Brightness As Integer = 100
    Public Property Contrast As Integer = 100
    Public Property BeamColor As Color = Color.Gray
    Public Property BeamCenterColor As Color = Color.Green
    Public Property GreylineAlpha As Integer = 100
    Public Property GreylineColor As Color = Color.White
    Public ReadOnly Property GreylineColorARGB As Color
        Get
            ' Keeps the RGB of GreylineColor but swaps in GreylineAlpha, so the defaults give
            ' (100, 255, 255, 255). It is recomputed on each read, and FromArgb throws if the
            ' alpha is outside 0–255.
            Return Color.FromArgb(GreylineAlpha, GreylineColor)
        End Get
    End Property

End Class

Public Class MapStyleDef
    Public Property Key As String
    Public Property DisplayName As String
    Public Property DefaultBrightness As Integer = 100
    Public Property DefaultContrast As Integer = 100
    Public Property DefaultBeamColor As Color = Color.Gray
    Public Property DefaultBeamCenterColor As Color = Color.Green
    Public Property DefaultCircleColor As Color = Color.Yellow
    Public Property DefaultGreylineAlpha As Integer = 100
    Public Property DefaultGreylineColor As Color = Color.White
    Public Property DefaultImage As Image

    ''' <summary>
    ''' Only the key, display name and image are set here; all Default values keep their
    ''' initializers.
    ''' </summary>
    Public Sub New(key As String, display As String, resourceImage As Image)
        Me.Key = key
        Me.DisplayName = display
        Me.DefaultImage = resourceImage
    End Sub
End Class
