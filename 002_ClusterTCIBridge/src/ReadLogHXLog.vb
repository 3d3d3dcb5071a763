' Loads a logbook database through the ACE OLEDB provider on a background task and builds two
' lookups: one from each callsign and one from each country to the set of (band, mode) pairs
' worked. Rows come from one fixed table in a single pass. Each call, band and mode is trimmed and
' upper-cased. The country is taken from the shared country dictionary, by exact key or else by
' the longest matching prefix. Failures are logged, not thrown, so a missing file or failed query
' leaves both dictionaries as they were.
Imports System.Data.OleDb

Public Class ReadLogHXLog
    ''' <summary>
    ''' Keys are upper-cased callsigns; the HashSet means repeated contacts on the same band and
    ''' mode add nothing.
    ''' </summary>
    Public Property WorkedCallsigns As New Dictionary(Of String, HashSet(Of (band As String, mode As String)))
    Public Property WorkedCountries As New Dictionary(Of String, HashSet(Of (band As String, mode As String)))
    Public Async Function LoadAsync(ByVal filePath As String) As Task
        ' The country dictionary reference is taken on the calling thread before the background
        ' task starts.
        Dim countryDict = Form1.countryDictionary
        ' The dictionaries are filled inside this task, so callers should read them only after
        ' awaiting LoadAsync.
        Await Task.Run(Sub()
                           Logger.WriteDebug("ReadLogHXLog LoadAsync: Task started", LogLevel.DebugLevel)
                           Try
                               If Not System.IO.File.Exists(filePath) Then
                                   Logger.WriteDebug($"ReadLogHXLog LoadAsync: File '{filePath}' does not exist", LogLevel.Error)
                                   ' Return only ends the lambda; LoadAsync still completes
                                   ' normally.
                                   Return
                               Else
                                   Logger.WriteDebug($"ReadLogHXLog LoadAsync: File '{filePath}' found. All ok so far", LogLevel.Info)
                               End If

                               Dim readStart = DateTime.UtcNow
                               Dim conStr = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={filePath};Persist Security Info=False;"

                               Using con = New OleDbConnection(conStr)
                                   con.Open()
                                   Dim cmd As New OleDbCommand("SELECT CALL, BANDADIF, MODE FROM N0CALL", con)

                                   Using reader = cmd.ExecuteReader()
                                       Dim qsoCount = 0
                                       While reader.Read()
                                           qsoCount += 1
                                           ' Logs progress every 10000 rows.
                                           If qsoCount Mod 10000 = 0 Then Logger.WriteDebug($"ReadLogHXLog LoadAsync: {qsoCount} QSOs processed...", LogLevel.Info)
                                           Dim call_db = reader("CALL").ToString().Trim().ToUpperInvariant()
                                           Dim band_db = reader("BANDADIF").ToString().Trim().ToUpperInvariant()
                                           ' A band like "20M" becomes "20 M"; values not ending
                                           ' in M pass through unchanged.
                                           Dim bandWithSpace As String = If(band_db.EndsWith("M"), band_db.Insert(band_db.Length - 1, " "), band_db)
                                           Dim mode_db = reader("MODE").ToString().Trim().ToUpperInvariant()

                                           ' Rows with a blank field are skipped but were already
                                           ' counted in qsoCount.
                                           If String.IsNullOrWhiteSpace(call_db) OrElse String.IsNullOrWhiteSpace(bandWithSpace) OrElse String.IsNullOrWhiteSpace(mode_db) Then Continue While

                                           Try
                                               Dim country_db As String = Nothing
                                               If countryDict.ContainsKey(call_db) Then
                                                   country_db = countryDict(call_db).Country.ToUpperInvariant()
                                               Else
                                                   Dim matchLength As Integer = 0
                                                   ' Scans every key and keeps the longest prefix: for
                                                   ' "DL1ABC" with keys "D" and "DL", "DL" wins because
                                                   ' 2 > 1. On equal lengths the first match found
                                                   ' stays, since the test is strictly greater.
                                                   For Each prefix In countryDict.Keys
                                                       If call_db.StartsWith(prefix) AndAlso prefix.Length > matchLength Then
                                                           country_db = countryDict(prefix).Country.ToUpperInvariant()
                                                           matchLength = prefix.Length
                                                       End If
                                                   Next
                                               End If
                                               If Not WorkedCallsigns.ContainsKey(call_db) Then WorkedCallsigns(call_db) = New HashSet(Of (band As String, mode As String))
                                               WorkedCallsigns(call_db).Add((bandWithSpace, mode_db))
                                               ' A callsign is still recorded when no country
                                               ' matched; only the country map is skipped.
                                               If country_db IsNot Nothing Then
                                                   If Not WorkedCountries.ContainsKey(country_db) Then WorkedCountries(country_db) = New HashSet(Of (band As String, mode As String))
                                                   WorkedCountries(country_db).Add((bandWithSpace, mode_db))
                                               End If
                                           Catch ex As Exception
                                               ' A failing row is logged and reading moves on to
                                               ' the next row.
                                               Logger.WriteDebug($"ReadLogHXLog LoadAsync: Error on {call_db}: {ex.Message}", LogLevel.Error)
                                           End Try


                                       End While

                                       Dim readEnd = DateTime.UtcNow
                                       ' Covers the time from before the connection opened to the
                                       ' end of the read loop.
                                       Dim readDurationSec = (readEnd - readStart).TotalSeconds
                                       Logger.WriteDebug($"ReadLogHXLog LoadAsync: Country-matched DB read complete. QSO count = {qsoCount}", LogLevel.Info)
                                       Logger.WriteDebug($"ReadLogHXLog LoadAsync: Took {readDurationSec:F1} seconds (excluding dictionary insert)", LogLevel.Info)
                                   End Using
                               End Using
                           Catch e As Exception
                               ' Catches open, query and read failures; anything added before the
                               ' failure stays in the dictionaries.
                               Logger.WriteDebug("ReadLogHXLog LoadAsync: failed: " & e.ToString, LogLevel.Error)
                           End Try
                       End Sub)
    End Function


End Class
