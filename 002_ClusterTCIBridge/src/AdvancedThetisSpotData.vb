' Holds extra details for one spot and turns them into a JSON string through GetAdvancedSpotData,
' with the key names set by Newtonsoft.Json attributes. The ShouldSerialize methods follow
' Newtonsoft's naming convention: blank strings, a Heading of 999, and a missing or non-positive
' Distance are left out of the output. All other properties are always written.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System

Public Class AdvancedThetisSpotData

    <JsonProperty("spotter")>
    Public Property Spotter As String
    <JsonProperty("comment")>
    Public Property Comment As String
    <JsonProperty("heading")>
    Public Property Heading As Integer
    <JsonProperty("distance")>
    Public Property Distance As Integer?
    <JsonProperty("continent")>
    Public Property Continent As String
    <JsonProperty("country")>
    Public Property Country As String
    <JsonProperty("flag")>
    Public Property Flag As String
    <JsonProperty("spottercountry")>
    Public Property SpotterCountry As String
    <JsonProperty("flagspotter")>
    Public Property SpotterFlag As String
    <JsonProperty("onair")>
    Public Property OnAir As String
    <JsonProperty("utctime")>
    Public Property UTCtime As DateTime
    <JsonProperty("textcolor")>
    Public Property TextColor As String
    <JsonProperty("SWLSecondsToLive")>
    Public Property SWLSecondsToLive As Integer
    <JsonProperty("IsSWL")>
    Public Property IsSWL As Boolean

    Public Function ShouldSerializeHeading() As Boolean
        Return Heading <> 999
    End Function

    Public Function ShouldSerializeDistance() As Boolean
        ' A null Distance counts as 0 here, so null, zero and negative distances are all dropped.
        Return Distance.GetValueOrDefault() > 0
    End Function
    Public Function ShouldSerializeFlag() As Boolean
        Return Not String.IsNullOrWhiteSpace(Flag)
    End Function
    Public Function ShouldSerializeSpotterCountry() As Boolean
        Return Not String.IsNullOrWhiteSpace(SpotterCountry)
    End Function
    Public Function ShouldSerializeSpotterFlag() As Boolean
        Return Not String.IsNullOrWhiteSpace(SpotterFlag)
    End Function
    Public Function ShouldSerializeOnAir() As Boolean
        Return Not String.IsNullOrWhiteSpace(OnAir)
    End Function
    Public Function ShouldSerializeTextColor() As Boolean
        Return Not String.IsNullOrWhiteSpace(TextColor)
    End Function
    Public Function GetAdvancedSpotData() As String
        Dim settings As New JsonSerializerSettings()
        ' T and Z are not format specifiers, so each is written as a literal character around the
        ' time, which is given to the second.
        settings.Converters.Add(New IsoDateTimeConverter() With {
            .DateTimeFormat = "yyyy-MM-ddTHH:mm:ssZ"
        })

        Return JsonConvert.SerializeObject(Me, settings)
    End Function
End Class
