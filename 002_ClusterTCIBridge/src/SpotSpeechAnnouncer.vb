' Speaks announcements of notable cluster spots through the Windows SAPI voice COM object, one at
' a time on a background task. Two public entry points filter each request by the shared settings,
' drop repeats of the same key within a time window, and compose a sentence with the callsign
' spelled in the NATO alphabet and the frequency in words. They then try to add it to a bounded
' queue. The worker task drains that queue, waits to keep a minimum gap between announcements,
' reapplies the chosen output device and volume, and speaks each item. Failures in device
' enumeration, voice selection and speaking are logged rather than thrown.
Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Holds only shared members; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class SpotSpeechAnnouncer
    Private Sub New()
    End Sub

    ''' <summary>
    ''' An entry for an output-device picker: ToString returns Name so a list control shows the
    ''' description, and an empty Id means the default device, since ApplyAudioOutput returns early
    ''' on a blank id.
    ''' </summary>
    Public Class SpeechAudioDevice
        Public Property Id As String
        Public Property Name As String

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Private Class SpeechItem
        Public Property Text As String
        Public Property Key As String
    End Class

    ''' <summary>
    ''' Capacity is 20, and callers use TryAdd with no timeout, so a full queue makes them return at
    ''' once and the announcement is dropped instead of blocking the caller.
    ''' </summary>
    Private Shared ReadOnly _queue As New BlockingCollection(Of SpeechItem)(New ConcurrentQueue(Of SpeechItem), 20)
    ''' <summary>
    ''' Maps each announcement key to the UTC time it was last accepted; a later call with the same
    ''' key inside DuplicateSuppressSeconds is ignored.
    ''' </summary>
    Private Shared ReadOnly _recent As New ConcurrentDictionary(Of String, DateTime)
    ''' <summary>
    ''' A shared initializer, so the worker starts during type initialization, before the first
    ''' announcement can be queued.
    ''' </summary>
    Private Shared ReadOnly _worker As Task = Task.Run(AddressOf WorkerLoop)
    ''' <summary>
    ''' Only WorkerLoop reads and writes this, all on its own thread, so it acts as a single value;
    ''' 0 means nothing has been spoken yet and no wait is applied.
    ''' </summary>
    Private Shared ReadOnly _lastSpeakTicks As New ThreadLocal(Of Long)(Function() 0L)

    ''' <summary>
    ''' The list always starts with the default entry (empty Id), so a failed SAPI enumeration still
    ''' yields a usable one-item list.
    ''' </summary>
    Public Shared Function GetAudioOutputDevices() As List(Of SpeechAudioDevice)
        Dim ret As New List(Of SpeechAudioDevice) From {
            New SpeechAudioDevice() With {.Id = "", .Name = "Default audio device"}
        }

        Try
            Dim voice = CreateObject("SAPI.SpVoice")
            Dim outputs = voice.GetAudioOutputs()
            For i As Integer = 0 To outputs.Count - 1
                Dim output = outputs.Item(i)
                Dim id As String = output.Id
                Dim name As String = output.GetDescription
                ret.Add(New SpeechAudioDevice() With {.Id = id, .Name = name})
            Next
        Catch ex As Exception
            Logger.WriteDebug($"SpotSpeechAnnouncer: audio device enumeration failed. ex={ex.Message}", LogLevel.Warn)
        End Try

        Return ret
    End Function

    Public Shared Sub AnnounceInterestingSpot(adifState As String, callsign As String, frequencyKhz As Double, band As String, mode As String, country As String)
        If Not Enabled Then Return
        If String.IsNullOrWhiteSpace(adifState) OrElse String.IsNullOrWhiteSpace(callsign) Then Return

        ' The state is normalized before matching, so " New One " selects the same case as "new
        ' one"; the lowercase form is also what BuildAnnouncement expects.
        Dim state As String = adifState.Trim().ToLowerInvariant()
        Select Case state
            Case "new one"
                If Not AnnounceNewDxcc Then Return
            Case "new band"
                If Not AnnounceNewBand Then Return
            Case "new mode on band"
                If Not AnnounceNewBandMode Then Return
            Case Else
                Return
        End Select

        ' For example "new one|DL1ABC|20m|CW". Only state and callsign are normalized, so band or
        ' mode differing only in case give different keys.
        Dim key As String = $"{state}|{callsign.Trim().ToUpperInvariant()}|{band}|{mode}"
        Dim now As DateTime = DateTime.UtcNow
        Dim previous As DateTime
        ' With the default 180 seconds, a repeat 100 s later returns here and one 200 s later
        ' proceeds. The timestamp is stored before queuing, so a spot dropped by a full queue
        ' still suppresses its repeats.
        If _recent.TryGetValue(key, previous) AndAlso (now - previous).TotalSeconds < DuplicateSuppressSeconds Then Return
        _recent(key) = now

        Dim text As String = BuildAnnouncement(state, callsign, frequencyKhz, band, mode, country)
        If String.IsNullOrWhiteSpace(text) Then Return

        If Not _queue.TryAdd(New SpeechItem() With {.Text = text, .Key = key}) Then
            Logger.WriteDebug($"SpotSpeechAnnouncer: queue full, announcement skipped key={key}", LogLevel.Warn)
        End If
    End Sub

    ''' <summary>
    ''' Unlike AnnounceInterestingSpot, the key includes the frequency rounded to 0.1 kHz, so the
    ''' same callsign on a different frequency is announced again within the suppression window.
    ''' </summary>
    Public Shared Sub AnnounceSpecialCallsign(callsign As String, frequencyKhz As Double, mode As String)
        If Not Enabled OrElse Not AnnounceSpecialCallsignFilter OrElse String.IsNullOrWhiteSpace(callsign) Then Return

        ' Example: 14025.04 rounds to 14025 and 14025.06 to 14025.1, so these two form different
        ' keys.
        Dim key As String = $"special|{callsign.Trim().ToUpperInvariant()}|{Math.Round(frequencyKhz, 1).ToString(Globalization.CultureInfo.InvariantCulture)}|{mode}"
        Dim now As DateTime = DateTime.UtcNow
        Dim previous As DateTime
        If _recent.TryGetValue(key, previous) AndAlso (now - previous).TotalSeconds < DuplicateSuppressSeconds Then Return
        _recent(key) = now

        Dim parts As New List(Of String) From {"Special callsign", CallsignToNato(callsign)}
        Dim frequencyText As String = FormatFrequency(frequencyKhz)
        If Not String.IsNullOrWhiteSpace(frequencyText) Then parts.Add("on " & frequencyText)
        If Not String.IsNullOrWhiteSpace(mode) Then parts.Add(mode.Trim())

        ' For DL1ABC on 14025 CW this gives "Special callsign. Delta Lima One Alpha Bravo Charlie.
        ' on fourteen thousand twenty five kilohertz. CW."
        Dim text As String = String.Join(". ", parts) & "."

        If Not _queue.TryAdd(New SpeechItem() With {.Text = text, .Key = key}) Then
            Logger.WriteDebug($"SpotSpeechAnnouncer: queue full, special callsign announcement skipped key={key}", LogLevel.Warn)
        End If
    End Sub

    ''' <summary>
    ''' Expects the trimmed lowercase state from AnnounceInterestingSpot. For DL1ABC, 14025, CW and
    ''' "new one" it returns "New one. Delta Lima One Alpha Bravo Charlie. fourteen thousand twenty
    ''' five kilohertz. CW."; band and country are not spoken.
    ''' </summary>
    Private Shared Function BuildAnnouncement(adifState As String, callsign As String, frequencyKhz As Double, band As String, mode As String, country As String) As String
        Dim prefix As String
        Select Case adifState
            Case "new one"
                prefix = "New one"
            Case "new band"
                prefix = "New band"
            Case "new mode on band"
                prefix = "New mode"
            Case Else
                Return String.Empty
        End Select

        Dim parts As New List(Of String) From {prefix, CallsignToNato(callsign)}
        Dim frequencyText As String = FormatFrequency(frequencyKhz)

        If Not String.IsNullOrWhiteSpace(frequencyText) Then parts.Add(frequencyText)
        If Not String.IsNullOrWhiteSpace(mode) Then parts.Add(mode.Trim())

        Return String.Join(". ", parts) & "."
    End Function

    ''' <summary>
    ''' A zero or negative frequency yields an empty string, which both callers treat as "leave the
    ''' frequency out".
    ''' </summary>
    Private Shared Function FormatFrequency(frequencyKhz As Double) As String
        If frequencyKhz <= 0 Then Return String.Empty

        ' Example: 7074.5 becomes "7074.50", split into "7074" and "50"; trimming gives decimals
        ' "5", so the result is "seven thousand seventy four point five kilohertz".
        Dim frequencyText As String = Math.Round(frequencyKhz, 2).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        Dim parts() As String = frequencyText.Split("."c)
        If parts.Length <> 2 Then Return frequencyText & " kilohertz"

        Dim wholeKilohertz As Integer
        ' A whole part beyond Integer range cannot be parsed, so the numeric text is spoken as is.
        If Not Integer.TryParse(parts(0), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, wholeKilohertz) Then
            Return frequencyText & " kilohertz"
        End If

        ' Trailing zeros are dropped so 14025.00 reads with no "point", and 7074.50 reads "point
        ' five".
        Dim decimals As String = parts(1).TrimEnd("0"c)
        If decimals.Length = 0 Then
            Return $"{NumberToWords(wholeKilohertz)} kilohertz"
        End If

        Return $"{NumberToWords(wholeKilohertz)} point {DigitsToWords(decimals)} kilohertz"
    End Function

    ''' <summary>
    ''' Builds words recursively: below 31 from the table, then tens and ones, hundreds, and
    ''' thousands by recursing on both halves, e.g. 21074 becomes "twenty one thousand seventy
    ''' four".
    ''' </summary>
    Private Shared Function NumberToWords(value As Integer) As String
        If value < 0 Then Return "minus " & NumberToWords(Math.Abs(value))
        If value < 31 Then Return SmallNumberToWords(value)
        If value < 100 Then
            ' Example: 47 gives tens 40 and ones 7, so "forty seven"; 31 gives "thirty one".
            Dim tens As Integer = (value \ 10) * 10
            Dim ones As Integer = value Mod 10
            If ones = 0 Then Return TensToWords(tens)
            Return TensToWords(tens) & " " & SmallNumberToWords(ones)
        End If
        If value < 1000 Then
            Dim hundreds As Integer = value \ 100
            Dim remainder As Integer = value Mod 100
            If remainder = 0 Then Return SmallNumberToWords(hundreds) & " hundred"
            Return SmallNumberToWords(hundreds) & " hundred " & NumberToWords(remainder)
        End If
        Dim thousands As Integer = value \ 1000
        Dim restThousand As Integer = value Mod 1000
        If restThousand = 0 Then Return NumberToWords(thousands) & " thousand"
        Return NumberToWords(thousands) & " thousand " & NumberToWords(restThousand)
    End Function

    ''' <summary>
    ''' Covers 0 to 30; any other value falls back to its digits.
    ''' </summary>
    Private Shared Function SmallNumberToWords(value As Integer) As String
        Select Case value
            Case 0 : Return "zero"
            Case 1 : Return "one"
            Case 2 : Return "two"
            Case 3 : Return "three"
            Case 4 : Return "four"
            Case 5 : Return "five"
            Case 6 : Return "six"
            Case 7 : Return "seven"
            Case 8 : Return "eight"
            Case 9 : Return "nine"
            Case 10 : Return "ten"
            Case 11 : Return "eleven"
            Case 12 : Return "twelve"
            Case 13 : Return "thirteen"
            Case 14 : Return "fourteen"
            Case 15 : Return "fifteen"
            Case 16 : Return "sixteen"
            Case 17 : Return "seventeen"
            Case 18 : Return "eighteen"
            Case 19 : Return "nineteen"
            Case 20 : Return "twenty"
            Case 21 : Return "twenty one"
            Case 22 : Return "twenty two"
            Case 23 : Return "twenty three"
            Case 24 : Return "twenty four"
            Case 25 : Return "twenty five"
            Case 26 : Return "twenty six"
            Case 27 : Return "twenty seven"
            Case 28 : Return "twenty eight"
            Case 29 : Return "twenty nine"
            Case 30 : Return "thirty"
            Case Else : Return value.ToString(Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' NumberToWords only passes multiples of ten from 30 to 90 here; anything else goes through
    ''' the small-number table.
    ''' </summary>
    Private Shared Function TensToWords(value As Integer) As String
        Select Case value
            Case 30 : Return "thirty"
            Case 40 : Return "forty"
            Case 50 : Return "fifty"
            Case 60 : Return "sixty"
            Case 70 : Return "seventy"
            Case 80 : Return "eighty"
            Case 90 : Return "ninety"
            Case Else : Return SmallNumberToWords(value)
        End Select
    End Function

    ''' <summary>
    ''' Reads each digit separately, so decimals "25" become "two five"; characters other than
    ''' digits are skipped.
    ''' </summary>
    Private Shared Function DigitsToWords(value As String) As String
        Dim words As New List(Of String)
        For Each ch As Char In value
            Select Case ch
                Case "0"c : words.Add("zero")
                Case "1"c : words.Add("one")
                Case "2"c : words.Add("two")
                Case "3"c : words.Add("three")
                Case "4"c : words.Add("four")
                Case "5"c : words.Add("five")
                Case "6"c : words.Add("six")
                Case "7"c : words.Add("seven")
                Case "8"c : words.Add("eight")
                Case "9"c : words.Add("nine")
            End Select
        Next
        Return String.Join(" ", words)
    End Function

    ''' <summary>
    ''' Letters and digits map to spoken words, "/" to "portable" and "-" to "dash"; other
    ''' characters are dropped. If nothing maps, the callsign is returned as given so something is
    ''' still spoken.
    ''' </summary>
    Private Shared Function CallsignToNato(callsign As String) As String
        Dim words As New List(Of String)
        For Each ch As Char In callsign.Trim().ToUpperInvariant()
            Select Case ch
                Case "A"c : words.Add("Alpha")
                Case "B"c : words.Add("Bravo")
                Case "C"c : words.Add("Charlie")
                Case "D"c : words.Add("Delta")
                Case "E"c : words.Add("Echo")
                Case "F"c : words.Add("Foxtrot")
                Case "G"c : words.Add("Golf")
                Case "H"c : words.Add("Hotel")
                Case "I"c : words.Add("India")
                Case "J"c : words.Add("Juliett")
                Case "K"c : words.Add("Kilo")
                Case "L"c : words.Add("Lima")
                Case "M"c : words.Add("Mike")
                Case "N"c : words.Add("November")
                Case "O"c : words.Add("Oscar")
                Case "P"c : words.Add("Papa")
                Case "Q"c : words.Add("Quebec")
                Case "R"c : words.Add("Romeo")
                Case "S"c : words.Add("Sierra")
                Case "T"c : words.Add("Tango")
                Case "U"c : words.Add("Uniform")
                Case "V"c : words.Add("Victor")
                Case "W"c : words.Add("Whiskey")
                Case "X"c : words.Add("X-ray")
                Case "Y"c : words.Add("Yankee")
                Case "Z"c : words.Add("Zulu")
                Case "0"c : words.Add("Zero")
                Case "1"c : words.Add("One")
                Case "2"c : words.Add("Two")
                Case "3"c : words.Add("Three")
                Case "4"c : words.Add("Four")
                Case "5"c : words.Add("Five")
                Case "6"c : words.Add("Six")
                Case "7"c : words.Add("Seven")
                Case "8"c : words.Add("Eight")
                Case "9"c : words.Add("Nine")
                Case "/"c : words.Add("portable")
                Case "-"c : words.Add("dash")
            End Select
        Next

        If words.Count = 0 Then Return callsign
        Return String.Join(" ", words)
    End Function

    ''' <summary>
    ''' One SAPI voice is created on the worker thread and reused for every item.
    ''' GetConsumingEnumerable blocks until an item arrives, so items are spoken in queue order.
    ''' </summary>
    Private Shared Sub WorkerLoop()
        Try
            ' If creating the voice fails, the outer catch ends the worker; nothing then drains
            ' the queue, so once 20 items wait every further TryAdd reports queue full.
            Dim voice = CreateObject("SAPI.SpVoice")
            SelectEnglishVoice(voice)

            For Each item As SpeechItem In _queue.GetConsumingEnumerable()
                Try
                    Dim lastTicks As Long = _lastSpeakTicks.Value
                    If lastTicks > 0 Then
                        Dim elapsed As TimeSpan = DateTime.UtcNow - New DateTime(lastTicks, DateTimeKind.Utc)
                        ' Example: with a 6 second minimum and the last speech ending 2.5 s ago,
                        ' the worker sleeps 3500 ms; after more than 6 s the wait is 0.
                        Dim waitMs As Integer = CInt(Math.Max(0, (MinimumSecondsBetweenAnnouncements - elapsed.TotalSeconds) * 1000))
                        If waitMs > 0 Then System.Threading.Thread.Sleep(waitMs)
                    End If

                    ' Output device and volume are applied per item, so changes to AudioOutputId
                    ' and Volume take effect on the next announcement.
                    ApplyAudioOutput(voice)
                    voice.Volume = Math.Max(0, Math.Min(100, Volume))
                    voice.Rate = -1 ' slightly slower for clarity
                    Logger.WriteDebug($"SpotSpeechAnnouncer: speaking {item.Text}", LogLevel.Info)
                    ' Flag 0 makes Speak synchronous, so the timestamp below marks the end of
                    ' speech and the gap is measured from there.
                    voice.Speak(item.Text, 0)
                    _lastSpeakTicks.Value = DateTime.UtcNow.Ticks
                Catch ex As Exception
                    Logger.WriteDebug($"SpotSpeechAnnouncer: speak failed. ex={ex.Message}", LogLevel.Warn)
                End Try
            Next
        Catch ex As Exception
            Logger.WriteDebug($"SpotSpeechAnnouncer: worker failed. ex={ex.ToString()}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the voices' Language attribute, a hexadecimal language-id string. A voice reporting
    ''' "809" does not contain "409" but ends with "09", so it is kept as the fallback if no US
    ''' English voice follows. With neither, the voice's default is left unchanged.
    ''' </summary>
    Private Shared Sub SelectEnglishVoice(voice As Object)
        Try
            Dim voices = voice.GetVoices()
            Dim enUs = Nothing
            Dim englishAny = Nothing

            For i As Integer = 0 To voices.Count - 1
                Dim candidate = voices.Item(i)
                Dim language As String = CStr(candidate.GetAttribute("Language")).ToLowerInvariant()

                ' 0x0409 = en-US
                If language.Contains("409") Then
                    enUs = candidate
                    Exit For
                End If

                ' 0x0009 = English
                If englishAny Is Nothing AndAlso language.EndsWith("09", StringComparison.OrdinalIgnoreCase) Then
                    englishAny = candidate
                End If
            Next

            If enUs Is Nothing Then enUs = englishAny
            If enUs IsNot Nothing Then
                voice.Voice = enUs
                Logger.WriteDebug($"SpotSpeechAnnouncer: selected English voice '{enUs.GetDescription}'", LogLevel.Info)
            Else
                Logger.WriteDebug($"SpotSpeechAnnouncer: no English SAPI voice installed, using default Windows voice", LogLevel.Warn)
            End If
        Catch ex As Exception
            Logger.WriteDebug($"SpotSpeechAnnouncer: selecting English voice failed. ex={ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' A blank AudioOutputId skips device selection entirely. Otherwise ids are compared
    ''' case-insensitively, and the first match wins.
    ''' </summary>
    Private Shared Sub ApplyAudioOutput(voice As Object)
        If String.IsNullOrWhiteSpace(AudioOutputId) Then Return

        Try
            Dim outputs = voice.GetAudioOutputs()
            For i As Integer = 0 To outputs.Count - 1
                Dim candidate = outputs.Item(i)
                If String.Equals(candidate.Id, AudioOutputId, StringComparison.OrdinalIgnoreCase) Then
                    voice.AudioOutput = candidate
                    Return
                End If
            Next

            ' Reached on each announcement while the configured device is absent, so this warning
            ' repeats per item.
            Logger.WriteDebug("SpotSpeechAnnouncer: configured audio device not found, using default", LogLevel.Warn)
        Catch ex As Exception
            Logger.WriteDebug($"SpotSpeechAnnouncer: setting audio device failed. ex={ex.Message}", LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Settings read on each call or per spoken item without locking; changes apply to the next
    ''' announcement.
    ''' </summary>
    Public Shared Property Enabled As Boolean = True
    Public Shared Property MinimumSecondsBetweenAnnouncements As Integer = 6
    ''' <summary>
    ''' Window per announcement key, in seconds, used by both entry points.
    ''' </summary>
    Public Shared Property DuplicateSuppressSeconds As Integer = 180
    ''' <summary>
    ''' Clamped to 0 to 100 when applied, so out-of-range values are accepted here.
    ''' </summary>
    Public Shared Property Volume As Integer = 100
    ''' <summary>
    ''' Empty means the default device; otherwise a SAPI token Id as returned in
    ''' GetAudioOutputDevices.
    ''' </summary>
    Public Shared Property AudioOutputId As String = ""
    Public Shared Property AnnounceNewDxcc As Boolean = True
    Public Shared Property AnnounceNewBand As Boolean = True
    Public Shared Property AnnounceNewBandMode As Boolean = True
    Public Shared Property AnnounceSpecialCallsignFilter As Boolean = True
End Class
