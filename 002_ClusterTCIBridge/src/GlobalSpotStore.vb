Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Linq

Public Class GlobalSpotStore
    ' Central storage for active spots
    Private Shared ReadOnly _spots As New System.Collections.Concurrent.ConcurrentDictionary(Of String, SpotData)()

    ' --------------------------------------------------------------------------------------------
    ' ClearAllSpots:
    '   Removes ALL spots
    ' --------------------------------------------------------------------------------------------
    Public Shared Sub ClearAllSpots()
        _spots.Clear()
    End Sub

    ' Adds or updates a spot in the storage
    ' Now includes logic for handling time/frequency tolerance in skimmer mode
    Public Shared Function AddOrUpdateSpot(dx As String, freq As Double, time As String, spotter As String, timeDT As Date, Optional useSkimmerMode As Boolean = False, Optional freqToleranceHz As Integer = 0, Optional timeToleranceMinutes As Integer = 0, Optional ignoreSpotter As Boolean = False) As Boolean

        Dim newSpot = New SpotData(dx, freq, time, spotter, timeDT)
        Dim key As String

        ' Rounding applies only in skimmer mode with at least one tolerance above zero. Otherwise
        ' the key uses the raw frequency and time text.
        If useSkimmerMode AndAlso (freqToleranceHz > 0 OrElse timeToleranceMinutes > 0) Then
            ' Round TIMESTAMP based on time tolerance
            Dim roundedTime As Date = If(timeDT = Nothing, Date.UtcNow, timeDT.ToUniversalTime())
            Dim roundedFreq As Double = freq
            Dim freqToleranceKHz = freqToleranceHz / 1000.0

            ' Round frequency to 3 decimals
            freq = Math.Round(freq, 3, MidpointRounding.AwayFromZero)
            ' Round FREQ based on the configured tolerance in kHz
            If freqToleranceHz > 0 Then
                ' Default Math.Round rounds half to even. Example: 500 Hz gives 0.5 kHz, so
                ' 14025.3 becomes 28050.6, rounds to 28051, and gives 14025.5.
                roundedFreq = Math.Round(freq / freqToleranceKHz) * freqToleranceKHz
            Else
                roundedFreq = freq
            End If

            If timeToleranceMinutes > 0 Then
                ' Round TIME based on the configured tolerance in minutes
                Dim roundedMinute As Integer = Math.Round(roundedTime.Minute / timeToleranceMinutes) * timeToleranceMinutes
                ' Sixty minutes rolls over to the next hour. AddHours carries the change across
                ' day boundaries.
                If roundedMinute >= 60 Then
                    roundedTime = New DateTime(roundedTime.Year, roundedTime.Month, roundedTime.Day, roundedTime.Hour, 0, 0, DateTimeKind.Utc).AddHours(1)
                Else
                    roundedTime = New DateTime(roundedTime.Year, roundedTime.Month, roundedTime.Day, roundedTime.Hour, roundedMinute, 0, DateTimeKind.Utc)
                End If
            End If

            ' Build key using the rounded time/freq
            If ignoreSpotter Then
                ' Without the spotter in the key, reports of the same station from different
                ' spotters merge into one entry.
                key = $"{dx}-{roundedFreq:F3}-{roundedTime:yyyyMMddHHmm}"
            Else
                key = $"{dx}-{roundedFreq:F3}-{roundedTime:yyyyMMddHHmm}--{spotter}"
            End If
        Else
            ' Normal key for regular cluster mode
            key = $"{dx}-{freq}-{time}--{spotter}"
        End If

        ' Add the new SpotData
        Dim result As Boolean = _spots.TryAdd(key, newSpot)
        ' An existing key is overwritten by the new spot, which refreshes its Timestamp. False
        ' tells the caller the spot was a merge, not a new entry.
        If Not result Then
            ' The Key already exists - replace it with the new spot
            _spots.AddOrUpdate(key, newSpot, Function(k, existing) newSpot)
        End If

        ' Remove old spots if the store is too large
        RemoveOldestSpots()

        Return result
    End Function

    ' Removes old spots from the store if the number of spots exceeds a certain threshold
    Private Shared Sub RemoveOldestSpots()
        Try
            ' Eviction keeps the 500 most recently added or updated spots, ordered by Timestamp
            ' rather than by the spot's own time.
            If _spots.Count <= 500 Then Exit Sub

            Dim countToRemove As Integer = _spots.Count - 500
            Dim oldestSpots = _spots.
            OrderBy(Function(kvp) kvp.Value.Timestamp).
            Take(countToRemove).
            ToList()

            For Each kvp In oldestSpots
                Dim dummy As SpotData = Nothing
                _spots.TryRemove(kvp.Key, dummy)
            Next

        Catch ex As Exception
            Logger.WriteDebug($"GlobalSpotStore.RemoveOldestSpots() error: {ex.Message}", LogLevel.Error)
        End Try
    End Sub

    Public Shared ReadOnly Property Spots As IReadOnlyDictionary(Of String, SpotData)
        Get
            ' Returns a copy of the store, so later additions or evictions do not show in it.
            Return _spots.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
        End Get
    End Property

    Public Shared ReadOnly Property Count As Integer
        Get
            Return _spots.Count
        End Get
    End Property

End Class

' Represents a single spot, now containing 'TimeDT' for exact date and time handling.
Public Class SpotData
    Public Property Dx As String          ' DX station
    Public Property Freq As Double         ' Frequency in kHz
    Public Property Time As String           ' Time in format HH:mm (UTC)
    Public Property TimeDT As Date          ' Datetime field for accurate date/time handling
    Public Property Spotter As String        ' Spotter station (who reported this spot)
    Public Property Timestamp As DateTime    ' Timestamp of the spot, for sorting and removing old spots

    Public Sub New(dx As String, freq As Double, time As String, spotter As String, timeDT As Date)
        Me.Dx = dx
        Me.Freq = freq
        Me.Time = time
        ' A Nothing date falls back to the current UTC time. Any other date is converted to UTC.
        Me.TimeDT = If(timeDT = Nothing, Date.UtcNow, timeDT.ToUniversalTime())
        Me.Spotter = spotter
        Me.Timestamp = Date.UtcNow ' Set timestamp to the date and time the spot was added or updated
    End Sub
End Class
