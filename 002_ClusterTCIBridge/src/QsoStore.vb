''' <summary>
''' Holds the worked tables and counters filled by the importers, keyed by callsign or country, each
''' with a set of band/mode pairs. ClearAll resets everything and also calls ClearAllCaches on each
''' importer reached through Form1, so a reset drops their in-memory QSO keys too.
''' </summary>
Public Class QSOStore

    ''' <summary>
    ''' The constructor arguments only presize the dictionaries; they grow past these sizes as
    ''' needed.
    ''' </summary>
    Public Property WorkedCallsigns As Dictionary(Of String, HashSet(Of (Band As String, Mode As String))) = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))(50000)
    Public Property WorkedCountries As Dictionary(Of String, HashSet(Of (Band As String, Mode As String))) = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))(500)
    Public Property WorkedCountriesModegroup As Dictionary(Of String, HashSet(Of (Band As String, Mode As String))) = New Dictionary(Of String, HashSet(Of (Band As String, Mode As String)))(500)
    Public Property CurrentCount As Long = 0
    Public Property QSOCount As Long = 0
    Public Property WorkedCountriesCount As Long = 0
    Public Property WorkedCallsignsCount As Long = 0
    Public Property WorkedCountriesModegroupCount As Long = 0
    Public Property LoadFinished As Boolean = False

    Public Sub ClearAll()
        WorkedCallsigns.Clear()
        WorkedCountries.Clear()
        WorkedCountriesModegroup.Clear()
        CurrentCount = 0
        QSOCount = 0
        WorkedCountriesCount = 0
        WorkedCallsignsCount = 0
        WorkedCountriesModegroupCount = 0

        ' Importer keys are cleared together with the tables, because a key without its table
        ' entry would cause that QSO to be skipped on the next import.
        Form1.AdifData.ClearAllCaches()
        Form1.Log4OMData.ClearAllCaches()
        Form1.LogHXData.ClearAllCaches()
        Form1.N1MMData.ClearAllCaches()
        Form1.RUMLogNGData.ClearAllCaches()
        Form1.SwisslogData.ClearAllCaches()
        Form1.DXLogData.ClearAllCaches()
        Form1.TwiggerData.ClearAllCaches()
        Form1.QLogData.ClearAllCaches()
        Form1.DXLabData.ClearAllCaches()
        LoadFinished = False
    End Sub
End Class
