' Loads a semicolon-separated band plan from an embedded resource into a list of frequency ranges
' once, when the object is constructed. Range lookups scan that list in load order and return the
' first matching entry, so overlapping ranges resolve to the earliest line. GetModeForFrequency
' and GetModeDetail check mode hints before falling back to the ranges, while GetModeGroup never
' reads the list.
Imports System.Reflection
Public Class FrequencyMode
    Public Property FrequencyFrom As Decimal
    Public Property FrequencyTo As Decimal
    Public Property Mode As String
    Public Property ModeDetail As String
End Class

Public Class FrequencyManager
    Private frequencyModes As New List(Of FrequencyMode)

    Public Sub New()
        InitializeData()
    End Sub

    Private Sub InitializeData()
        Dim assembly As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceName As String = "Cluster_TCI_Bridge.BandPlan.txt"

        Using stream As IO.Stream = assembly.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Throw New Exception("Resource not found.")
            End If

            Using reader As New IO.StreamReader(stream)
                Dim content As String = reader.ReadToEnd()
                ' Blank lines are dropped by RemoveEmptyEntries, and lines with fewer than six
                ' fields are skipped silently. A bound that fails to parse aborts construction
                ' with a FormatException.
                Dim lines As String() = content.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

                For Each line As String In lines
                    Dim parts As String() = line.Split(";"c)
                    If parts.Length >= 6 Then
                        Dim frequencyFrom As Decimal
                        Dim frequencyTo As Decimal

                        ' Fields 2 and 3 are the range bounds, field 4 is the mode and field 5 is
                        ' the detail, while fields 0 and 1 are never read. Invariant culture makes
                        ' "7.074" parse the same way under any locale.
                        If Not Decimal.TryParse(parts(2), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, frequencyFrom) Then
                            Throw New FormatException($"Invalid FrequencyFrom: '{parts(2)}'")
                        End If

                        If Not Decimal.TryParse(parts(3), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, frequencyTo) Then
                            Throw New FormatException($"Invalid FrequencyTo: '{parts(3)}'")
                        End If

                        Dim frequencyMode As New FrequencyMode() With {
                    .FrequencyFrom = frequencyFrom,
                    .FrequencyTo = frequencyTo,
                    .Mode = parts(4),
                    .ModeDetail = parts(5)
                }
                        frequencyModes.Add(frequencyMode)
                    End If
                Next
            End Using
        End Using
    End Sub



    Public Shared Function GetModeGroup(mode As String) As String
        ' Null becomes empty, and input is trimmed and upper-cased, so " usb " gives PHONE.
        ' Anything unrecognised, including empty input, falls through to DIGI.
        Select Case (If(mode, String.Empty)).Trim().ToUpperInvariant()
            Case "CW", "CWU", "CWL", "CW-U", "CW-L"
                Return "CW"
            Case "PHONE", "USB", "LSB", "SSB", "AM", "FM", "SAM"
                Return "PHONE"
            Case "DIGI", "DIG", "DATA"
                Return "DIGI"
            Case Else
                Return "DIGI"
        End Select
    End Function

    Public Function GetModeDetail(mode As String, frequency As Decimal)
        Select Case mode
            Case "FT8", "FT4", "JT65"
                Return "DIGU"
        End Select

        For Each freqMode As FrequencyMode In frequencyModes
            ' Both bounds are inclusive, and an empty string comes back when no range contains the
            ' frequency.
            If frequency >= freqMode.FrequencyFrom AndAlso frequency <= freqMode.FrequencyTo Then
                Return freqMode.ModeDetail
            End If
        Next
        Return ""
    End Function

    Public Function GetModeForFrequency(frequency As Decimal, comment As String) As String


        ' Comment hints win over the band plan. "ft8" and "ft4" match case-insensitively anywhere
        ' in the comment, RTTY only as a case-sensitive prefix, and CW only when "CW " is followed
        ' by a digit. For example, "CW 22 dB" gives CW, but "CW test" falls through to the range
        ' lookup or "Unknown".
        If LCase(comment).Contains("ft8") Then
            Return "FT8"
        ElseIf LCase(comment).Contains("ft4") Then
            Return "FT4"
        ElseIf comment.StartsWith("RTTY") Then
            Return "RTTY"
        ElseIf comment.StartsWith("CW ") AndAlso comment.Length > 3 AndAlso Char.IsDigit(comment(3)) Then
            Return "CW"
        Else
            For Each freqMode As FrequencyMode In frequencyModes
                If frequency >= freqMode.FrequencyFrom AndAlso frequency <= freqMode.FrequencyTo Then
                    Return freqMode.Mode
                End If
            Next
            Return "Unknown"
        End If

    End Function

    Public Function GetAllModes() As List(Of String)
        Return frequencyModes.Select(Function(fm) fm.Mode).Distinct().ToList()
    End Function
End Class
