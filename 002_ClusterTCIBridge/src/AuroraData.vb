' Downloads the NOAA aurora forecast, parses it into a cached list of latitude, longitude and
' probability points, and serves copies of that cache. EnsureLoadedAsync has to run before the
' getters return anything. It fetches again only when the cache is empty or older than the given
' age. It then swaps in the new points and records the fetch time along with the feed's
' observation and forecast times. GetPoints and GetFilteredPoints build new AuroraPoint objects,
' so callers can change what they get without touching the cache.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Net.Http
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq

Public Class AuroraData

    Private Const NoaaUrl As String = "https://services.swpc.noaa.gov/json/ovation_aurora_latest.json"

    Private ReadOnly _points As New List(Of AuroraPoint)()
    ''' <summary>
    ''' DateTime.MinValue means no load has finished yet, and EnsureLoadedAsync treats that as a
    ''' cache miss.
    ''' </summary>
    Private _lastUpdatedUtc As DateTime = DateTime.MinValue
    Private _observationTimeUtc As DateTime = DateTime.MinValue
    Private _forecastTimeUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' One client is shared by every instance so loads reuse connections; a request taking over 15
    ''' seconds makes GetStringAsync throw out of EnsureLoadedAsync.
    ''' </summary>
    Private Shared ReadOnly SharedHttpClient As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}

    Public ReadOnly Property LastUpdatedUtc As DateTime
        Get
            Return _lastUpdatedUtc
        End Get
    End Property

    Public ReadOnly Property ObservationTimeUtc As DateTime
        Get
            Return _observationTimeUtc
        End Get
    End Property

    Public ReadOnly Property ForecastTimeUtc As DateTime
        Get
            Return _forecastTimeUtc
        End Get
    End Property

    ' Return aurora points filtered by probability threshold. Values below the minimum are discarded.
    Public Function GetFilteredPoints(Optional minimumProbability As Integer = 20) As List(Of AuroraPoint)
        ' The threshold is inclusive: with the default of 20, a point at 20 is kept and one at 19
        ' is dropped.
        Return _points.Where(Function(point) point IsNot Nothing AndAlso point.Probability >= minimumProbability).
                      Select(Function(point) New AuroraPoint With {
                          .Latitude = point.Latitude,
                          .Longitude = point.Longitude,
                          .Probability = point.Probability
                      }).
                      ToList()
    End Function

    Public Function GetPoints() As List(Of AuroraPoint)
        Return _points.Select(Function(point) New AuroraPoint With {
                                  .Latitude = point.Latitude,
                                  .Longitude = point.Longitude,
                                  .Probability = point.Probability
                              }).
                              ToList()
    End Function

    Public Async Function EnsureLoadedAsync(Optional maxAgeMinutes As Integer = 5) As Task
        ' A cache hit needs points, a recorded load time and an age below maxAgeMinutes; data
        ' loaded 3.2 minutes ago with the default of 5 is a hit. A load that found no points, or a
        ' maxAgeMinutes of zero or less, forces a fetch on every call.
        If _points.Count > 0 AndAlso _lastUpdatedUtc <> DateTime.MinValue Then
            If DateTime.UtcNow.Subtract(_lastUpdatedUtc).TotalMinutes < maxAgeMinutes Then
                Logger.WriteDebug($"AuroraData: cache hit ageMin={DateTime.UtcNow.Subtract(_lastUpdatedUtc).TotalMinutes.ToString("0.00", CultureInfo.InvariantCulture)} points={_points.Count.ToString(CultureInfo.InvariantCulture)}", LogLevel.DebugLevel)
                Exit Function
            End If
        End If
        Logger.WriteDebug($"AuroraData: loading NOAA aurora data from {NoaaUrl} thread={Threading.Thread.CurrentThread.ManagedThreadId.ToString(CultureInfo.InvariantCulture)}", LogLevel.DebugLevel)

        ' If the download or parse throws, the exception reaches the caller before the cache is
        ' touched, so the previous points and timestamps stay.
        Dim json As String = Await SharedHttpClient.GetStringAsync(NoaaUrl).ConfigureAwait(False)
        Dim root As JToken = JToken.Parse(json)

        Dim coordinatesToken As JToken = Nothing
        Dim observationTime As DateTime = DateTime.MinValue
        Dim forecastTime As DateTime = DateTime.MinValue

        ' Accepts either an object holding a coordinates array and time strings, or a bare array
        ' of coordinate entries; a bare array leaves both times at MinValue.
        If root.Type = JTokenType.Object Then
            coordinatesToken = root("coordinates")

            Dim observationRaw As String = Convert.ToString(root("Observation Time"), CultureInfo.InvariantCulture)
            Dim forecastRaw As String = Convert.ToString(root("Forecast Time"), CultureInfo.InvariantCulture)

            If Not String.IsNullOrWhiteSpace(observationRaw) Then
                ' AssumeUniversal reads a time without an offset as UTC, and AdjustToUniversal
                ' converts any offset to UTC; a failed parse leaves MinValue.
                DateTime.TryParse(observationRaw, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, observationTime)
            End If

            If Not String.IsNullOrWhiteSpace(forecastRaw) Then
                DateTime.TryParse(forecastRaw, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, forecastTime)
            End If
        ElseIf root.Type = JTokenType.Array Then
            coordinatesToken = root
        End If

        Dim newPoints As New List(Of AuroraPoint)()

        If coordinatesToken IsNot Nothing Then
            For Each coord As JToken In coordinatesToken
                ' Entries are read as longitude, latitude and probability; any elements after the
                ' third are ignored.
                If coord Is Nothing OrElse coord.Type <> JTokenType.Array OrElse coord.Count() < 3 Then Continue For

                Dim lon As Double
                Dim lat As Double
                Dim probability As Integer

                ' Values go through invariant-culture strings so a decimal point parses the same
                ' in every locale; a probability such as 12.5 fails Integer.TryParse and drops the
                ' entry.
                If Double.TryParse(Convert.ToString(coord(0), CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, lon) AndAlso
                   Double.TryParse(Convert.ToString(coord(1), CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, lat) AndAlso
                   Integer.TryParse(Convert.ToString(coord(2), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, probability) Then

                    ' Discard invalid coordinates
                    If Math.Abs(lat) > 90 OrElse lon < 0 OrElse lon > 360 Then Continue For

                    ' Longitude must lie between 0 and 360, so an entry of 350, 65, 40 is kept
                    ' while one of -10, 65, 40 was skipped above.
                    newPoints.Add(New AuroraPoint With {
                        .Latitude = lat,
                        .Longitude = lon,
                        .Probability = probability
                    })
                End If
            Next
        End If

        ' Replace cached data with the latest NOAA data; remove entries no longer present
        _points.Clear()
        _points.AddRange(newPoints)
        _lastUpdatedUtc = DateTime.UtcNow
        _observationTimeUtc = observationTime
        _forecastTimeUtc = forecastTime

        Logger.WriteDebug($"AuroraData: load complete points={_points.Count.ToString(CultureInfo.InvariantCulture)} observationUtc={(If(_observationTimeUtc = DateTime.MinValue, "n/a", _observationTimeUtc.ToString("o", CultureInfo.InvariantCulture)))} forecastUtc={(If(_forecastTimeUtc = DateTime.MinValue, "n/a", _forecastTimeUtc.ToString("o", CultureInfo.InvariantCulture)))}", LogLevel.DebugLevel)
    End Function

End Class
