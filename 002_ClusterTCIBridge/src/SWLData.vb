''' <summary>
''' One line of the SWL station list (swl.csv / swl-user.csv), filled by Form1.LoadSWLDataAsync.
''' Times are UTC time of day, frequency in kHz.
''' </summary>
Public Class SWLData
    Public Property Frequency As Double
    Public Property Starttime As TimeSpan
    Public Property Endtime As TimeSpan
    Public Property Days As String
    Public Property ITUCountry As String
    Public Property Station As String
    Public Property LanguageCode As String
    Public Property Target As String
    Public Property Remarks As String
    Public Property Persistence As Integer
    Public Property Start As String
    Public Property Stopp As String
    Public Property GUID As Guid
    Public Property LastHeardDate As DateTime?
    Public Property StartDate As DateTime?
    Public Property EndDate As DateTime?
    Public Property Country As String
    Public Property Language As String
    Public Property Band As String

    ''' <summary>
    ''' Entries of Form1.SWLDataList on air at the UTC time of day now, each with the seconds left
    ''' until its end time. A window whose end is before its start runs over midnight. Entries
    ''' outside their StartDate/EndDate, or whose Days digits (1 = Monday … 7 = Sunday) leave out
    ''' today, do not match.
    ''' </summary>
    Public Shared Function GetMatchingEntries(now As TimeSpan) As List(Of (SWLData, Integer))
        Dim result As New List(Of (SWLData, Integer))
        If Form1.SWLDataList Is Nothing Then Return result
        Dim today As Date = DateTime.UtcNow.Date
        Dim dayDigit As Char = CChar(CStr((CInt(today.DayOfWeek) + 6) Mod 7 + 1))
        For Each entry In Form1.SWLDataList.ToList()
            If entry.StartDate.HasValue AndAlso today < entry.StartDate.Value.Date Then Continue For
            If entry.EndDate.HasValue AndAlso today > entry.EndDate.Value.Date Then Continue For
            Dim d As String = If(entry.Days, "").Trim()
            If d <> "" AndAlso d.All(Function(c) Char.IsDigit(c)) AndAlso Not d.Contains(dayDigit) Then Continue For
            Dim onAir As Boolean = If(entry.Starttime <= entry.Endtime,
                                      now >= entry.Starttime AndAlso now < entry.Endtime,
                                      now >= entry.Starttime OrElse now < entry.Endtime)
            If Not onAir Then Continue For
            Dim left As TimeSpan = entry.Endtime - now
            If left < TimeSpan.Zero Then left += TimeSpan.FromDays(1)
            result.Add((entry, CInt(left.TotalSeconds)))
        Next
        Return result
    End Function
End Class

''' <summary>
''' Form1.SWLSpotsSent: time of the last SWL spot run and the number of spots it sent.
''' </summary>
Public Delegate Sub SWLSpotsSentEventHandler(sentTime As DateTime, sentCount As Integer)
