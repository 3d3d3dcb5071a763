' Stands in for the Windows SAPI SpVoice COM object ("SAPI.SpVoice"), which does not exist here. It speaks with
' Debian's espeak-ng (apt-get install espeak-ng), whose audio goes to the default PulseAudio/ALSA output.
' Under Mono, VB's CreateObject("SAPI.SpVoice") looks through the *.dll/*.exe files in the program's folder for a
' class whose ProgId attribute (or, without one, full name) is "SAPI.SpVoice" and creates it: that is this class.
' Only the members SpotSpeechAnnouncer calls are here.
Namespace SAPI
    <Runtime.InteropServices.ProgId("SAPI.SpVoice")>
    Public Class SpVoice
        ''' <summary>SAPI rate -10..10; 0 is espeak-ng's normal 175 words per minute, each step a factor 3^(1/10).</summary>
        Public Property Rate As Integer
        ''' <summary>SAPI volume 0..100, passed as espeak-ng's amplitude (-a, 100 is its normal level).</summary>
        Public Property Volume As Integer = 100
        ''' <summary>A token from GetVoices; Nothing leaves espeak-ng's default voice.</summary>
        Public Property Voice As SpObjectToken
        ''' <summary>A token from GetAudioOutputs (an ALSA card); Nothing leaves the default output.</summary>
        Public Property AudioOutput As SpObjectToken
        Private _proc As Process

        ''' <summary>espeak-ng's voices; Id is the voice name given to -v, Language the hex LCID as SAPI gives it.</summary>
        Public Function GetVoices(Optional RequiredAttributes As String = "", Optional OptionalAttributes As String = "") As List(Of SpObjectToken)
            Dim p As New ProcessStartInfo("espeak-ng", "--voices") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Dim ret As New List(Of SpObjectToken)
            For Each line In Process.Start(p).StandardOutput.ReadToEnd().Split(ChrW(10)).Skip(1)
                Dim f = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If f.Length < 4 Then Continue For
                Dim lcid = ""
                Try
                    lcid = New Globalization.CultureInfo(f(1)).LCID.ToString("X3")
                Catch
                End Try
                ret.Add(New SpObjectToken With {.Id = f(1), .Description = f(3).Replace("_", " "), .Language = lcid})
            Next
            Return ret
        End Function

        ''' <summary>The ALSA sound cards (/proc/asound/cards); Id is the card's id, used as ALSA_CARD for espeak-ng.</summary>
        Public Function GetAudioOutputs(Optional RequiredAttributes As String = "", Optional OptionalAttributes As String = "") As List(Of SpObjectToken)
            Dim ret As New List(Of SpObjectToken)
            If Not IO.File.Exists("/proc/asound/cards") Then Return ret
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(IO.File.ReadAllText("/proc/asound/cards"), "^\s*\d+\s+\[(\S+)\s*\]:\s*(.*)$", Text.RegularExpressions.RegexOptions.Multiline)
                ret.Add(New SpObjectToken With {.Id = m.Groups(1).Value, .Description = m.Groups(2).Value.Trim()})
            Next
            Return ret
        End Function

        ''' <summary>Flags as SAPI: 1 (SVSFlagsAsync) returns at once, else Speak returns when the text has been spoken;
        ''' 2 (SVSFPurgeBeforeSpeak) cuts off what is still being spoken, else the text waits for it.</summary>
        Public Function Speak(Text As String, Optional Flags As Integer = 0) As Integer
            If _proc IsNot Nothing AndAlso Not _proc.HasExited Then
                If (Flags And 2) <> 0 Then _proc.Kill()
                _proc.WaitForExit()
            End If
            Dim wpm = CInt(Math.Max(80, Math.Min(450, 175 * Math.Pow(3, Math.Max(-10, Math.Min(10, Rate)) / 10))))
            Dim args = $"-s {wpm} -a {Math.Max(0, Math.Min(100, Volume))}" & If(Voice Is Nothing, "", " -v " & Voice.Id) & " --stdin"
            Dim sync = (Flags And 1) = 0
            Dim p As New ProcessStartInfo("espeak-ng", args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = sync}
            If AudioOutput IsNot Nothing Then p.EnvironmentVariables("ALSA_CARD") = AudioOutput.Id
            _proc = Process.Start(p)
            _proc.StandardInput.Write(Text)
            _proc.StandardInput.Close()
            If sync Then
                ' espeak-ng exits 0 even when no audio output could be opened; it says so on stderr.
                Dim err = _proc.StandardError.ReadToEnd().Trim()
                _proc.WaitForExit()
                If _proc.ExitCode <> 0 OrElse err <> "" Then Throw New InvalidOperationException("espeak-ng: " & err)
            End If
            Return 1
        End Function
    End Class

    ''' <summary>Stands in for SAPI's ISpeechObjectToken (a voice or an audio output).</summary>
    Public Class SpObjectToken
        Public Property Id As String
        Friend Description As String
        Friend Language As String = ""

        Public Function GetDescription(Optional Locale As Integer = 0) As String
            Return Description
        End Function

        Public Function GetAttribute(AttributeName As String) As String
            Return If(String.Equals(AttributeName, "Language", StringComparison.OrdinalIgnoreCase), Language, "")
        End Function
    End Class
End Namespace
