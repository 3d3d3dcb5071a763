' Tracks the International Space Station from two-line orbital element (TLE) data. It loads the
' element lines from today's ini cache or from the web sources, propagates them with an SGP4
' library into the current ground point once per second, and keeps that point plus a bounded track
' history for the form. Each timer tick first runs TryRefreshTLEDataAsync, which limits downloads
' with a retry schedule that lengthens after failures, then UpdateISSPositionFromTle, which raises
' the events and writes status text. Callers can also request pass predictions, which are cached
' for a few seconds per parameter set, speed and altitude derived from mean motion, and a ring of
' ground points around the station. The isUpdating and isUpdatingTLE flags keep ticks and
' downloads from overlapping.
Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Public Class ISSDataManager

    ''' <summary>
    ''' Raised on every successful position calculation and again when updates stop, so listeners
    ''' must read GetISSPosition and treat (999, 999) as "no position".
    ''' </summary>
    Public Event ISSPositionUpdated()
    ''' <summary>
    ''' Raised only for the first valid position after start or after going offline, and once more
    ''' on stop.
    ''' </summary>
    Public Event ISSDataReceived()

    ''' <summary>
    ''' (999, 999) is the "no position" marker, since no real latitude or longitude can reach it;
    ''' UpdateISSPositionFromTle and StopISSUpdates both test or restore it.
    ''' </summary>
    Private issPositionCache As (Double, Double) = (999.0, 999.0)
    Private issUpdateTimer As New Timer() ' Timer zum automatischen Aktualisieren der ISS-Position
    ''' <summary>
    ''' Guards both issPositionCache and issPositionHistory, so readers never see the two out of
    ''' step.
    ''' </summary>
    Private cacheLock As New Object() ' Lock für Thread-Sicherheit
    Private issPositionHistory As New List(Of (Lat As Double, Lon As Double))()
    ''' <summary>
    ''' Shared by every instance; the short timeout keeps a stalled source from blocking its turn
    ''' for long before the next URL is tried.
    ''' </summary>
    Private Shared ReadOnly clientHttp As New HttpClient With {.Timeout = TimeSpan.FromSeconds(3)}
    ''' <summary>
    ''' At one point per second this holds roughly the last 50 minutes of track.
    ''' </summary>
    Private ReadOnly maxHistoryPoints As Integer = 3000  ' max iss path points
    Private tleLine1 As String = ""
    Private tleLine2 As String = ""
    Private tleLastUpdated As DateTime = DateTime.MinValue
    Private inifile As String = ""
    Public TLEDataAvailable As Boolean = False
    Public LastTleStatusMessage As String = "ISS TLE data not loaded yet."
    Private isUpdatingTLE As Boolean = False
    Private lastTLERetryAttemptUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Consecutive failed download attempts; it indexes tleRetrySchedule and is reset to zero on
    ''' any success.
    ''' </summary>
    Private tleFailureCount As Integer = 0
    ''' <summary>
    ''' Waiting times between download attempts, chosen by GetCurrentTLERetryInterval; the last
    ''' entry repeats once the failures run past the end.
    ''' </summary>
    Private Shared ReadOnly tleRetrySchedule As TimeSpan() = {
        TimeSpan.FromMinutes(1),
        TimeSpan.FromMinutes(5),
        TimeSpan.FromMinutes(15),
        TimeSpan.FromMinutes(60),
        TimeSpan.FromHours(12)
    }
    Private ReadOnly predictionCacheLock As New Object()
    ''' <summary>
    ''' Keyed by "duration|step", so different prediction requests keep separate entries; each entry
    ''' also records the TLE and observer it was computed for.
    ''' </summary>
    Private ReadOnly predictionCaches As New Dictionary(Of String, PredictionCacheEntry)()
    Private Shared ReadOnly predictionCacheLifetime As TimeSpan = TimeSpan.FromSeconds(5)
    Private ReadOnly tleUrls As String() = {
        "https://celestrak.org/NORAD/elements/gp.php?CATNR=25544&FORMAT=TLE",
        "https://celestrak.org/NORAD/elements/gp.php?GROUP=stations&FORMAT=tle"
    }

    Private Class PredictionCacheEntry
        Public GeneratedUtc As DateTime
        Public TleSignature As String
        Public ObserverLatitude As Double
        Public ObserverLongitude As Double
        Public Positions As List(Of (Lat As Double, Lon As Double, Time As DateTime, Visible As Boolean, SatAz As Double, SatEl As Double, SatDist As Double))
    End Class

    Public ISSOnline As Boolean = False
    Private ReadOnly formReference As Form1
    Private isUpdating As Boolean = False ' Flag zur Überprüfung, ob eine Aktualisierung läuft

    Public Sub New(formInstance As Form1)
        formReference = formInstance
        ' Runs at construction, before the timer or any prediction can call into the SGP4 types.
        helper.LoadEmbeddedSGP4Dll()
    End Sub

    ' Gibt die aktuell gecachte ISS-Position zurück
    Public Function GetISSPosition() As (Latitude As Double, Longitude As Double)
        SyncLock cacheLock
            Return issPositionCache
        End SyncLock
    End Function

    ' Startet den Timer zur kontinuierlichen Aktualisierung der ISS-Position
    Public Function StartISSUpdatesAsync() As Task
        Logger.WriteDebug("ISSDataManager: starting one-second TLE/SGP4 position updates", LogLevel.Info)
        ' Removing the handler first means that calling start twice does not attach it twice,
        ' which would run two updates per tick.
        RemoveHandler issUpdateTimer.Tick, AddressOf UpdateISSPosition
        AddHandler issUpdateTimer.Tick, AddressOf UpdateISSPosition
        issUpdateTimer.Interval = 1000 ' update every second
        issUpdateTimer.Start()

        If TLEDataAvailable Then
            UpdateISSPositionFromTle()
        Else
            ' The download runs as a fire-and-forget Async Sub, so this method returns at once and
            ' the first position appears later through the events.
            StartInitialTLELoadAsync()
        End If
        Return Task.CompletedTask
    End Function

    Private Async Sub StartInitialTLELoadAsync()
        ' isUpdatingTLE is shared with TryRefreshTLEDataAsync, so the initial load and a
        ' tick-driven refresh never download at the same time.
        If TLEDataAvailable OrElse isUpdatingTLE Then
            Return
        End If

        isUpdatingTLE = True
        ' Stamping the attempt time makes the next tick-driven refresh wait out the retry interval
        ' instead of retrying at once.
        lastTLERetryAttemptUtc = DateTime.UtcNow

        Try
            Logger.WriteDebug("ISSDataManager: starting background TLE download", LogLevel.Info)
            TLEDataAvailable = Await UpdateTLEDataAsync()

            If TLEDataAvailable Then
                tleFailureCount = 0
                Logger.WriteDebug("ISSDataManager: background TLE download succeeded", LogLevel.Info)
                UpdateISSPositionFromTle()
            Else
                tleFailureCount += 1
                Logger.WriteDebug("ISSDataManager: background TLE download did not return usable data", LogLevel.Warn)
            End If
        Catch ex As Exception
            tleFailureCount += 1
            Logger.WriteDebug("ISSDataManager: background TLE download failed. ex=" & ex.Message, LogLevel.Warn)
        Finally
            isUpdatingTLE = False
        End Try
    End Sub

    Private Async Function TryRefreshTLEDataAsync() As Task
        ' No refresh is needed once usable data carries today's UTC date; a new download is tried
        ' only after the UTC day changes or while there is no data.
        If isUpdatingTLE OrElse (TLEDataAvailable AndAlso tleLastUpdated <> DateTime.MinValue AndAlso tleLastUpdated.Date >= DateTime.UtcNow.Date) Then
            Return
        End If

        Dim retryInterval As TimeSpan = GetCurrentTLERetryInterval()
        ' Throttles retries. For example, after 2 failures the interval is 5 minutes, so a tick 3
        ' minutes after the last attempt returns here.
        If lastTLERetryAttemptUtc <> DateTime.MinValue AndAlso DateTime.UtcNow - lastTLERetryAttemptUtc < retryInterval Then
            Return
        End If

        isUpdatingTLE = True
        lastTLERetryAttemptUtc = DateTime.UtcNow

        Try
            Logger.WriteDebug($"ISSDataManager - TryRefreshTLEDataAsync: retrying TLE download after {retryInterval.TotalMinutes:0} minutes", LogLevel.Info)
            Dim hadUsableTleData As Boolean = TLEDataAvailable
            Dim refreshed As Boolean = Await UpdateTLEDataAsync()
            ' A failed refresh keeps the old element set usable, so an outage does not blank a
            ' position that was already working.
            TLEDataAvailable = refreshed OrElse hadUsableTleData

            If refreshed Then
                tleFailureCount = 0
                Logger.WriteDebug("ISSDataManager - TryRefreshTLEDataAsync: fresh TLE data available", LogLevel.Info)
                UpdateIssUiState()
            Else
                tleFailureCount += 1
                Logger.WriteDebug($"ISSDataManager - TryRefreshTLEDataAsync: fresh TLE unavailable; keeping last usable data. Next retry in {GetCurrentTLERetryInterval().TotalMinutes:0} minutes", LogLevel.Warn)
            End If
        Catch ex As Exception
            tleFailureCount += 1
            Logger.WriteDebug("ISSDataManager - TryRefreshTLEDataAsync: unexpected error. ex=" & ex.Message, LogLevel.Error)
        Finally
            isUpdatingTLE = False
        End Try
    End Function

    Private Function GetCurrentTLERetryInterval() As TimeSpan
        ' Maps the failure count to a schedule slot: 0 or 1 failures give 1 minute, 2 give 5, 3
        ' give 15, 4 give 60, and 5 or more stay at 12 hours.
        Dim scheduleIndex As Integer = Math.Max(0, tleFailureCount - 1)
        scheduleIndex = Math.Min(scheduleIndex, tleRetrySchedule.Length - 1)
        Return tleRetrySchedule(scheduleIndex)
    End Function

    ' Stoppt den Timer zur Aktualisierung der ISS-Position
    Public Sub StopISSUpdates()
        RemoveHandler issUpdateTimer.Tick, AddressOf UpdateISSPosition
        ' The downloaded TLE lines stay in memory, so a later start can compute a position
        ' immediately.
        issUpdateTimer.Stop()

        ' Setze die Position auf ungültige Werte (999, 999)
        SyncLock cacheLock
            ' Restoring the marker lets listeners, which are notified just below, see that no
            ' position is valid.
            issPositionCache = (999.0, 999.0)
        End SyncLock
        ISSOnline = False
        WriteStatusToUI("idle", "ISS: query data stopped")
        RaiseEvent ISSPositionUpdated()
        RaiseEvent ISSDataReceived()

        Logger.WriteDebug("ISSDataManager: Updates stopped", LogLevel.DebugLevel)
    End Sub

    Public Function GetPositionHistory() As List(Of (Lat As Double, Lon As Double))
        SyncLock cacheLock
            ' Returns a copy taken under the lock, so callers can iterate it while the timer keeps
            ' appending.
            Return New List(Of (Double, Double))(issPositionHistory) ' Rückgabe einer Kopie
        End SyncLock
    End Function

    ' Berechnet die aktuelle ISS-Position aus den TLE-Daten
    Private Function UpdateISSPositionFromTle() As Boolean
        If String.IsNullOrWhiteSpace(tleLine1) OrElse String.IsNullOrWhiteSpace(tleLine2) Then
            Return False
        End If

        Try
            Dim now As DateTime = DateTime.UtcNow
            ' The TLE is parsed again on every call, so a refresh that swaps tleLine1 and tleLine2
            ' takes effect on the next tick without any other reset.
            Dim issTle As One_Sgp4.Tle = One_Sgp4.ParserTLE.parseTle(tleLine1, tleLine2, "ISS")
            Dim currentEpoch As New One_Sgp4.EpochTime(now)
            Dim satData As One_Sgp4.Sgp4Data = One_Sgp4.SatFunctions.getSatPositionAtTime(issTle, currentEpoch, One_Sgp4.Sgp4.wgsConstant.WGS_84)
            Dim coord As One_Sgp4.Coordinate = One_Sgp4.SatFunctions.calcSatSubPoint(currentEpoch, satData, One_Sgp4.Sgp4.wgsConstant.WGS_84)
            Dim issLat As Double = coord.getLatitude()
            Dim issLon As Double = coord.getLongitude()

            ' Rejects non-finite values and anything outside ±90° latitude or ±180° longitude, so
            ' the marker and valid positions never mix.
            If Double.IsNaN(issLat) OrElse Double.IsInfinity(issLat) OrElse Double.IsNaN(issLon) OrElse Double.IsInfinity(issLon) OrElse Math.Abs(issLat) > 90 OrElse Math.Abs(issLon) > 180 Then
                Logger.WriteDebug("ISSDataManager - UpdateISSPositionFromTle: invalid calculated coordinates", LogLevel.Warn)
                Return False
            End If

            Dim isFirstPosition As Boolean
            SyncLock cacheLock
                ' A position counts as first when the cache still holds the marker or the manager
                ' was offline, which drives the one-time status and ISSDataReceived below.
                isFirstPosition = (issPositionCache.Item1 = 999.0 AndAlso issPositionCache.Item2 = 999.0) OrElse Not ISSOnline
                issPositionCache = (issLat, issLon)
                issPositionHistory.Add((issLat, issLon))
                ' Drops the oldest point so the history works as a sliding window of at most
                ' maxHistoryPoints entries.
                If issPositionHistory.Count > maxHistoryPoints Then
                    issPositionHistory.RemoveAt(0)
                End If
            End SyncLock

            ISSOnline = True
            formReference?.RecordUiSubsystemActivityExternal("ISS", "TLE/SGP4 lat=" & issLat.ToString(Globalization.CultureInfo.InvariantCulture) & " lon=" & issLon.ToString(Globalization.CultureInfo.InvariantCulture))
            ' Events are raised outside the lock, so handlers that call GetISSPosition or
            ' GetPositionHistory do not run while it is held.
            RaiseEvent ISSPositionUpdated()

            If isFirstPosition Then
                Logger.WriteDebug("ISSDataManager: first valid TLE/SGP4 position available", LogLevel.Info)
                UpdateIssUiState()
                RaiseEvent ISSDataReceived()
            End If
            Return True
        Catch ex As Exception
            Logger.WriteDebug("ISSDataManager - UpdateISSPositionFromTle: error calculating current position. ex=" & ex.Message, LogLevel.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Timer Tick handler. Because it is Async, a slow download can still be running when the next
    ''' tick arrives, and the isUpdating flag makes that tick return early instead of starting a
    ''' second update.
    ''' </summary>
    Private Async Sub UpdateISSPosition(sender As Object, e As EventArgs)
        formReference?.RecordUiSubsystemActivityExternal("ISS", "tick TLE/SGP4")
        If isUpdating Then
            Logger.WriteDebug("ISSDataManager - UpdateISSPosition: update already running!", LogLevel.DebugLevel)
            formReference?.RecordUiSubsystemActivityExternal("ISS", "skipped already running")
            Return
        End If
        isUpdating = True
        Try
            Await TryRefreshTLEDataAsync()

            If TLEDataAvailable Then
                If Not UpdateISSPositionFromTle() Then
                    ' Throwing sends a failed calculation into the shared error path below, which
                    ' logs it, sets the error status and marks the manager offline.
                    Throw New InvalidOperationException("No valid position returned by the TLE/SGP4 calculation.")
                End If
            Else
                ISSOnline = False
                UpdateIssUiState()
            End If
        Catch ex1 As Exception
            Logger.WriteDebug("ISSDataManager - UpdateISSPosition: TLE/SGP4 calculation failed. ex=" & ex1.Message, LogLevel.Error)
            formReference?.RecordUiSubsystemActivityExternal("ISS", "TLE/SGP4 error")
            WriteStatusToUI("error", "ISS: Position calculation failed")
            ISSOnline = False
        Finally
            formReference?.RecordUiSubsystemActivityExternal("ISS", "exit")
            isUpdating = False
        End Try
    End Sub

    Private Sub WriteStatusToUI(state, txt)
        ' Status is dropped when the form is gone or has no window handle yet, because Invoke and
        ' BeginInvoke need a live handle.
        If formReference IsNot Nothing AndAlso Not formReference.IsDisposed AndAlso formReference.IsHandleCreated Then
            If formReference.InvokeRequired Then
                ' BeginInvoke queues the write on the form's UI thread without waiting, so a
                ' caller on another thread never blocks on the UI.
                formReference.BeginInvoke(Sub() formReference.writeConnStatus(state, txt, "ISS"))
            Else
                formReference.writeConnStatus(state, txt, "ISS")
            End If
        End If
    End Sub

    Private Sub UpdateIssUiState()
        ' Writes nothing while offline, so an error or idle status set elsewhere is not
        ' overwritten.
        If Not ISSOnline Then
            Return
        End If

        If TLEDataAvailable Then
            WriteStatusToUI("running", "ISS data up & running")
        Else
            WriteStatusToUI("idle", GetIssNoTleStatusText())
        End If
    End Sub

    ''' <summary>
    ''' Appends the last download status, such as the exception type name, so the user sees why no
    ''' position is shown.
    ''' </summary>
    Public Function GetIssNoTleStatusText() As String
        If String.IsNullOrWhiteSpace(LastTleStatusMessage) Then
            Return "ISS position unavailable because no TLE/orbit data is loaded."
        End If
        Return "ISS position unavailable. " & LastTleStatusMessage
    End Function

    Public Function PredictFuturePositions(durationMinutes As Integer, stepMinutes As Double) As List(Of (Lat As Double, Lon As Double, Time As DateTime, Visible As Boolean, SatAz As Double, SatEl As Double, SatDist As Double))
        ' Liste zur Speicherung der prognostizierten Koordinaten
        Dim predictions As New List(Of (Lat As Double, Lon As Double, Time As DateTime, Visible As Boolean, SatAz As Double, SatEl As Double, SatDist As Double))
        Try

            ' With no TLE loaded, an empty list is returned rather than an error, so callers must
            ' handle zero predictions.
            If String.IsNullOrEmpty(tleLine1) OrElse String.IsNullOrEmpty(tleLine2) Then
                Logger.WriteDebug("ISSDataManager - PredictFuturePositions: No valid TLE data available", LogLevel.Warn)
                Return predictions
            End If

            ' Hole die aktuelle Zeit (in UTC)
            Dim now As DateTime = DateTime.UtcNow
            Dim observerLat As Double = formReference.homelocatorLat
            Dim observerLon As Double = formReference.homelocatorLon
            ' The "R" round-trip format keeps distinct step values as distinct keys; for example,
            ' 0.25 gives the key "90|0.25" when the duration is 90.
            Dim cacheKey As String = durationMinutes.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & stepMinutes.ToString("R", Globalization.CultureInfo.InvariantCulture)
            Dim tleSignature As String = tleLine1 & vbLf & tleLine2

            SyncLock predictionCacheLock
                Dim cachedEntry As PredictionCacheEntry = Nothing
                ' A cached entry is reused only if it is under 5 seconds old and was built from
                ' the same TLE and the same home location; a change in any of these forces a new
                ' run.
                If predictionCaches.TryGetValue(cacheKey, cachedEntry) AndAlso
                   now - cachedEntry.GeneratedUtc < predictionCacheLifetime AndAlso
                   cachedEntry.TleSignature = tleSignature AndAlso
                   cachedEntry.ObserverLatitude = observerLat AndAlso
                   cachedEntry.ObserverLongitude = observerLon Then
                    ' Hands out a copy, so a caller that changes its list cannot alter the cached
                    ' positions.
                    Return New List(Of (Lat As Double, Lon As Double, Time As DateTime, Visible As Boolean, SatAz As Double, SatEl As Double, SatDist As Double))(cachedEntry.Positions)
                End If
            End SyncLock

            ' Erstelle ein Tle-Objekt aus den TLE-Daten (als ISS definiert)
            Dim issTle As One_Sgp4.Tle = One_Sgp4.ParserTLE.parseTle(tleLine1, tleLine2, "ISS")
            ' Erzeuge ein Sgp4-Objekt mit WGS_84
            Dim sgp4 = New One_Sgp4.Sgp4(issTle, One_Sgp4.Sgp4.wgsConstant.WGS_84)

            ' Definiere Start- und Endzeit für die Berechnung
            Dim startEpoch As New One_Sgp4.EpochTime(now)
            ' The window runs from now to now plus durationMinutes; the results come from a single
            ' propagation over that span instead of one call per point.
            Dim endEpoch As New One_Sgp4.EpochTime(now.AddMinutes(durationMinutes))
            ' Step in Minuten (z. B. 15 Sekunden = 15/60 = 0.25 Minuten)
            sgp4.runSgp4Cal(startEpoch, endEpoch, stepMinutes)
            ' Hole die Berechnungsergebnisse
            Dim results As List(Of One_Sgp4.Sgp4Data) = sgp4.getResults()

            ' The observer is placed at the home locator at zero height, and this point is used
            ' for both the visibility test and the look angles.
            Dim observerCoord As New One_Sgp4.Coordinate(observerLat, observerLon, 0)

            ' Für jeden berechneten Zeitpunkt erstellen wir einen EpochTime-Objekt, 
            ' rechnen die Position aus und speichern die Koordinaten.
            For i As Integer = 0 To results.Count - 1
                Dim SatData = results(i)
                ' Each result's time is rebuilt as now plus i steps, which assumes result i
                ' belongs to the i-th step from the start; with a step of 0.25, result 4 is one
                ' minute ahead.
                Dim futureTime As DateTime = now.AddMinutes(i * stepMinutes)
                Dim futureEpoch As New One_Sgp4.EpochTime(futureTime)

                ' Rufe die subpoint-Berechnung auf
                Dim coord As One_Sgp4.Coordinate = One_Sgp4.SatFunctions.calcSatSubPoint(futureEpoch, SatData, One_Sgp4.Sgp4.wgsConstant.WGS_84)

                Dim issLat_future As Double = coord.getLatitude() ' Breitengrad in Grad
                Dim issLon_future As Double = coord.getLongitude() ' Längengrad in Grad

                Dim issVisible As Boolean = One_Sgp4.SatFunctions.isSatVisible(observerCoord, 0.0, futureEpoch, SatData)
                Dim issDirection = One_Sgp4.SatFunctions.calcSphericalCoordinate(observerCoord, futureEpoch, SatData)
                ' The look angles come as range (km), azimuth and elevation (degrees).
                Dim SatAz = Math.Round(issDirection.y, 0)
                ' Azimuth is rounded to whole degrees, while elevation and range keep one decimal
                ' place.
                Dim SatEl = Math.Round(issDirection.z, 1)
                Dim SatDist = Math.Round(issDirection.x, 1)

                predictions.Add((issLat_future, issLon_future, futureTime, issVisible, SatAz, SatEl, SatDist))
            Next
            SyncLock predictionCacheLock
                ' The cache stores its own copy of the list, separate from the one returned below.
                predictionCaches(cacheKey) = New PredictionCacheEntry() With {
                    .GeneratedUtc = now,
                    .TleSignature = tleSignature,
                    .ObserverLatitude = observerLat,
                    .ObserverLongitude = observerLon,
                    .Positions = New List(Of (Lat As Double, Lon As Double, Time As DateTime, Visible As Boolean, SatAz As Double, SatEl As Double, SatDist As Double))(predictions)
                }
            End SyncLock
        Catch ex As Exception
            ' After an error the list built so far is still returned, so a failure partway through
            ' yields a shorter list rather than none.
            Logger.WriteDebug("ISSDataManager - PredictFuturePositions: Error on calculating ISS predicted data. ex=" & ex.Message, LogLevel.Error)
        End Try
        Return predictions

    End Function

    Public Function CalculateVelocityFromTle() As (Velocity As Integer, Altitude As Double)
        Try
            If String.IsNullOrWhiteSpace(tleLine2) OrElse tleLine2.Length < 63 Then
                Logger.WriteDebug("ISSDataManager - CalculateVelocityFromTle: no valid TLE line 2 available", LogLevel.Warn)
                Return (0, 0.0)
            End If

            Dim meanMotionText As String = tleLine2.Substring(52, 11).Trim()

            Dim meanMotion As Double
            ' Invariant culture ensures the decimal point is read as such on systems whose culture
            ' uses a comma.
            If Not Double.TryParse(meanMotionText, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, meanMotion) Then
                Logger.WriteDebug("ISSDataManager - CalculateVelocityFromTle: invalid mean motion in TLE line 2", LogLevel.Warn)
                Return (0, 0.0)
            End If

            Dim altKm As Double = CalculateAltitudeFromMeanMotion(meanMotion)

            ' Example: 15.5 revolutions per day gives 15.5 × 2π / 86400 ≈ 0.0011272 rad/s.
            Dim n_rad As Double = (meanMotion * 2.0 * Math.PI) / 86400.0 ' Radiant pro Sekunde

            ' Semi-Major Axis berechnen.
            ' Die Gravitationskonstante GM beträgt ca. 398600.4418 km^3/s^2.
            Const mu As Double = 398600.4418
            ' Kepler's third law, a = (μ/n²)^(1/3): with n ≈ 0.0011272 this gives a ≈ 6795 km.
            Dim a As Double = (mu / (n_rad ^ 2)) ^ (1 / 3) ' in km

            ' Mittlerer Erdradius (km)
            Const R As Double = 6371.0
            ' Abstand vom Erdmittelpunkt = Erdradius + Höhe
            Dim rAlt As Double = R + altKm

            ' Nutze die Umlaufgeschwindigkeit (Vis-Viva-Formel v = sqrt(μ*(2/r - 1/a))) und rechne sie in Stundenkilometer um (1 Stunde = 3600 Sekunden)
            Dim velocity_kms As Double = Math.Sqrt(mu * (2.0 / rAlt - 1.0 / a))
            ' Because altKm is a − R, rAlt equals a and the formula reduces to the circular speed
            ' √(μ/a), about 7.66 km/s, or ≈ 27,570 km/h for 15.5 revolutions per day. The
            ' assignment to Integer rounds this to whole km/h.
            Dim velocity As Integer = velocity_kms * 3600

            Return (velocity, altKm)

        Catch ex As Exception
            Logger.WriteDebug("ISSDataManager - CalculateVelocityFromTle: error calculating values from TLE. ex=" & ex.Message, LogLevel.Error)
            Return (0, 0.0)
        End Try
    End Function

    Private Function CalculateAltitudeFromMeanMotion(meanMotion As Double) As Double
        Const R As Double = 6371.0  'Erdradius in km
        ' Berechne die Winkelgeschwindigkeit in rad/s:
        Dim n_rad As Double = (meanMotion * 2.0 * Math.PI) / 86400.0
        ' Semi-Major Axis (in km) berechnen
        Dim a As Double = (398600.4418 / (n_rad ^ 2)) ^ (1 / 3)
        ' Height over a spherical Earth of mean radius; for 15.5 revolutions per day this gives
        ' about 6795 − 6371 ≈ 424 km.
        Return a - R
    End Function

    ''' <summary>
    ''' Builds a ring of pointsCount ground points at distanceKm great-circle distance around the
    ''' given position; a count of 0 returns an empty list, and a distance of 0 puts every point on
    ''' the position itself.
    ''' </summary>
    Public Function GetISSVisibilityPoints(distanceKm As Double, ISS_Lat As Double, ISS_Lon As Double, pointsCount As Integer) As List(Of (Latitude As Double, Longitude As Double))
        Dim ISSVisibilityPoints As New List(Of (Latitude As Double, Longitude As Double))

        For i As Integer = 0 To pointsCount - 1
            ' Bearings are evenly spaced clockwise from north; for example, with 4 points they are
            ' 0, π/2, π and 3π/2, which is north, east, south and west.
            Dim bearing As Double = (2 * Math.PI * i) / pointsCount ' Winkel in Radianten
            Dim lat1 As Double = ISS_Lat * Math.PI / 180 ' ISS-Latitude in Radianten
            Dim lon1 As Double = ISS_Lon * Math.PI / 180 ' ISS-Longitude in Radianten

            ' Neues Koordinatenpaar berechnen
            Dim lat2 As Double = Math.Asin(Math.Sin(lat1) * Math.Cos(distanceKm / 6371) +
                                       Math.Cos(lat1) * Math.Sin(distanceKm / 6371) *
                                       Math.Cos(bearing))
            ' Spherical destination-point formula: distanceKm/6371 is the angular distance, and
            ' Atan2 gives the longitude change for that bearing.
            Dim lon2 As Double = lon1 + Math.Atan2(Math.Sin(bearing) * Math.Sin(distanceKm / 6371) *
                                                   Math.Cos(lat1),
                                                   Math.Cos(distanceKm / 6371) - Math.Sin(lat1) *
                                                   Math.Sin(lat2))

            ' Ergebnis in Grad umrechnen und zur Liste hinzufügen
            lat2 = lat2 * 180 / Math.PI
            lon2 = lon2 * 180 / Math.PI
            ' Example: 190° becomes (370 Mod 360) − 180 = −170°. Mod keeps the sign, so −190° is
            ' brought into 0..360 before the shift and becomes 170°.
            lon2 = ((lon2 + 180) Mod 360 + 360) Mod 360 - 180 ' Longitude normalisieren
            ISSVisibilityPoints.Add((lat2, lon2))
        Next
        Return ISSVisibilityPoints

    End Function

    Public Async Function UpdateTLEDataAsync() As Task(Of Boolean)
        Try
            Logger.WriteDebug("ISSDataManager - UpdateTLEData: init", LogLevel.Info)
            ' Loading from the ini file first means a restart on the same UTC day reuses the
            ' stored lines without a network request.
            Dim loadedText As String = INI_ReadValueFromFile("Misc", "TLELastUpdated", "", Form1.inifile)
            Dim DateOfData As Date
            If Date.TryParse(loadedText, DateOfData) Then
                ' The stored date is compared with today's UTC date, matching the UTC "yyyy-MM-dd
                ' HH:mm:ss" value written below.
                If DateOfData.Date = DateTime.UtcNow.Date Then
                    ' Use TLE data stored today in the ini file
                    tleLine1 = INI_ReadValueFromFile("Misc", "TLELine1", "", Form1.inifile)
                    tleLine2 = INI_ReadValueFromFile("Misc", "TLELine2", "", Form1.inifile)
                    If Not String.IsNullOrWhiteSpace(tleLine1) AndAlso Not String.IsNullOrWhiteSpace(tleLine2) Then
                        tleLastUpdated = DateOfData
                        Logger.WriteDebug("ISSDataManager - UpdateTLEData: TLE data from today, using values from ini", LogLevel.Info)
                        LastTleStatusMessage = "Using cached TLE data."
                        Return True
                    Else
                        Logger.WriteDebug("ISSDataManager - UpdateTLEData: no TLE data in ini", LogLevel.DebugLevel)
                    End If
                End If
            End If

            ' Sources are tried in order, and the first usable answer ends the method; a failure
            ' at one URL is caught inside the loop so the next URL is still tried.
            For Each url As String In tleUrls
                Try
                    Logger.WriteDebug("ISSDataManager - UpdateTLEData: querying " & url, LogLevel.Info)
                    Dim response As String = Await clientHttp.GetStringAsync(url)
                    ' Empty entries are removed so that blank lines do not shift the indexes used
                    ' by the checks below.
                    Dim lines As String() = response.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

                    ' First accepted format is a bare two-line set, where the response starts
                    ' directly with line "1 " followed by line "2 ".
                    If lines.Length >= 2 AndAlso lines(0).StartsWith("1 ") AndAlso lines(1).StartsWith("2 ") Then
                        tleLine1 = lines(0).Trim()
                        tleLine2 = lines(1).Trim()
                        tleLastUpdated = DateTime.UtcNow
                        INI_WriteValueToFile("Misc", "TLELine1", tleLine1, formReference.inifile)
                        INI_WriteValueToFile("Misc", "TLELine2", tleLine2, formReference.inifile)
                        ' The timestamp is written in a sortable invariant form that Date.TryParse
                        ' reads back on the next startup.
                        INI_WriteValueToFile("Misc", "TLELastUpdated", tleLastUpdated.ToString("yyyy-MM-dd HH:mm:ss"), formReference.inifile)
                        Logger.WriteDebug("ISSDataManager - UpdateTLEData: direct ISS TLE received and saved from " & url, LogLevel.Info)
                        LastTleStatusMessage = "TLE data loaded successfully."
                        Return True
                    End If

                    For i As Integer = 0 To lines.Length - 1
                        If lines(i).Contains("ISS (ZARYA)") Then
                            If i + 2 >= lines.Length Then
                                Logger.WriteDebug("ISSDataManager - UpdateTLEData: ISS entry found but TLE lines are incomplete from " & url, LogLevel.Warn)
                                Exit For
                            End If
                            tleLine1 = lines(i + 1)
                            tleLine2 = lines(i + 2)
                            tleLastUpdated = DateTime.UtcNow

                            ' save TLE in ini file
                            INI_WriteValueToFile("Misc", "TLELine1", tleLine1, formReference.inifile)
                            INI_WriteValueToFile("Misc", "TLELine2", tleLine2, formReference.inifile)
                            INI_WriteValueToFile("Misc", "TLELastUpdated", tleLastUpdated.ToString("yyyy-MM-dd HH:mm:ss"), formReference.inifile)

                            Logger.WriteDebug("ISSDataManager - UpdateTLEData: TLE data received and saved from " & url, LogLevel.Info)
                            LastTleStatusMessage = "TLE data loaded successfully."
                            Return True
                        End If
                    Next

                    Logger.WriteDebug("ISSDataManager - UpdateTLEData: no usable ISS TLE found at " & url, LogLevel.Warn)
                Catch exUrl As Exception
                    ' Records the exception type for GetIssNoTleStatusText, though the generic
                    ' message below replaces it once every source has failed.
                    LastTleStatusMessage = "Problem with TLE data from celestrak.org (" & exUrl.GetType().Name & ")."
                    Logger.WriteDebug("ISSDataManager - UpdateTLEData: error getting data from " & url & ". ex=" & exUrl.Message, LogLevel.Warn)
                End Try
            Next
        Catch ex As Exception
            LastTleStatusMessage = "Problem with TLE data from celestrak.org (" & ex.GetType().Name & ")."
            Logger.WriteDebug("ISSDataManager - UpdateTLEData: error getting data. ex=" & ex.Message, LogLevel.Error)
        End Try
        ' Reached when the ini cache was not from today and no source returned usable lines; any
        ' TLE lines already held are left unchanged.
        LastTleStatusMessage = "Problem with TLE data from celestrak.org."
        Return False
    End Function
End Class
