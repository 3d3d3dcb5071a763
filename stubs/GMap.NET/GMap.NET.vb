' Stand-in for the GMap.NET library (not served here): core types (PointLatLng, GMaps settings, enums),
' the tile cache holder and the map provider objects. No tiles are downloaded or cached (no network).
Namespace GMap.NET

    Public Structure PointLatLng
        Public Property Lat As Double
        Public Property Lng As Double
        Public Sub New(lat As Double, lng As Double)
            Me.Lat = lat : Me.Lng = lng
        End Sub
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{{Lat={0}, Lng={1}}}", Lat, Lng)
        End Function
    End Structure

    Public Enum AccessMode
        ServerOnly
        ServerAndCache
        CacheOnly
    End Enum

    Public Enum MouseWheelZoomType
        MousePositionAndCenter
        MousePositionWithoutCenter
        ViewCenter
    End Enum

    ''' <summary>Process-wide map settings; kept, but without tiles they change nothing.</summary>
    Public Class GMaps
        Public Shared ReadOnly Property Instance As New GMaps()
        Public Property Mode As AccessMode = AccessMode.ServerAndCache
        Public Property BoostCacheEngine As Boolean
        Public Property PrimaryCache As Object
    End Class

End Namespace

Namespace GMap.NET.CacheProviders
    Public Class SQLitePureImageCache
        Public Property CacheLocation As String
    End Class
End Namespace

Namespace GMap.NET.MapProviders

    Public Class GMapProvider
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public NotInheritable Class GMapProviders
        Public Shared ReadOnly EmptyProvider As New GMapProvider("None")
        Public Shared ReadOnly ArcGIS_World_Topo_Map As New GMapProvider("ArcGIS_World_Topo_Map")
    End Class

End Namespace
