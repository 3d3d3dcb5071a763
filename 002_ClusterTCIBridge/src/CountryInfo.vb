''' <summary>
''' Holds one country's name, continent, prefix list, coordinates, CQ and ITU zones and ADIF number,
''' filled by a single constructor and kept as settable public properties.
''' </summary>
Public Class CountryInfo
    ' Classe per memorizzare le informazioni di ogni nazione

    ' Nazione
    Public Property Country As String

    ' Continente
    Public Property Continent As String

    ' Prefissi
    Public Property Prefixes As List(Of String)

    ' Longitudine
    Public Property Longitude As Double

    ' Latitudine
    Public Property Latitude As Double
    Public Property CQZone As Integer
    Public Property ITUZone As Integer
    Public Property ADIF As Integer

    ' Costruttore
    Public Sub New(country As String, continent As String, prefixes As List(Of String), latitude As Double, longitude As Double,
                   cqzone As Integer, ituzone As Integer, adif As Integer)
        Me.Country = country
        Me.Continent = continent
        ' Only the reference is stored, so later changes to the caller's list show up here.
        Me.Prefixes = prefixes
        ' The constructor takes latitude before longitude.
        Me.Latitude = latitude
        Me.Longitude = longitude
        Me.CQZone = cqzone
        Me.ITUZone = ituzone
        Me.ADIF = adif
    End Sub
End Class
