' Keeps two in-memory callsign sets, one built from the LoTW user-activity list and one from the
' eQSL member list, and answers membership lookups against them. LoadAsync fills both sets at
' once, reading each list from a local cache file when that file is under 24 hours old and
' downloading it otherwise. The IsLotwUser and IsEqslUser lookups only find callsigns after
' loading has run, and the IsLotwLoaded and IsEqslLoaded flags report which lists succeeded.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Http
Imports System.Threading.Tasks

Public Class LOTWandEQSLUsers
    ''' <summary>
    ''' Both sets ignore case, and entries are also stored uppercased.
    ''' </summary>
    Private ReadOnly lotwUsers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly eqslUsers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Each flag turns True only after its whole list has been parsed, so a failed load leaves it
    ''' False.
    ''' </summary>
    Private _isLotwLoaded As Boolean = False
    Private _isEqslLoaded As Boolean = False

    Public ReadOnly Property IsLotwLoaded As Boolean
        Get
            Return _isLotwLoaded
        End Get
    End Property

    Public ReadOnly Property IsEqslLoaded As Boolean
        Get
            Return _isEqslLoaded
        End Get
    End Property

    Private ReadOnly cacheFolder As String
    Private ReadOnly lotwCacheFile As String
    Private ReadOnly eqslCacheFile As String

    Private Shared ReadOnly lotwUrl As String = "https://lotw.arrl.org/lotw-user-activity.csv"
    Private Shared ReadOnly eqslUrl As String = "https://www.eqsl.cc/qslcard/DownloadedFiles/AGMemberList.txt"

    Public Sub New()
        ' The folder sits beside the executable and is created here, so the loaders can write
        ' cache files without checking for it.
        cacheFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cache-hash")
        If Not Directory.Exists(cacheFolder) Then Directory.CreateDirectory(cacheFolder)

        lotwCacheFile = Path.Combine(cacheFolder, "lotw-users.csv")
        eqslCacheFile = Path.Combine(cacheFolder, "eqsl-users.txt")
    End Sub

    Public Function IsLotwUser(callsign As String) As Boolean
        ' This returns False until the LoTW load has run, and a Nothing callsign throws when
        ' ToUpperInvariant is called on it.
        Return lotwUsers.Contains(callsign.ToUpperInvariant())
    End Function

    Public Function IsEqslUser(callsign As String) As Boolean
        Return eqslUsers.Contains(callsign.ToUpperInvariant())
    End Function

    ''' <summary>
    ''' Both loads start before the await, so they run concurrently. Each one catches its own
    ''' exceptions, which means this task completes even if a download fails.
    ''' </summary>
    Public Async Function LoadAsync() As Task
        Dim taskLotw = LoadLotwAsync()
        Dim taskEqsl = LoadEqslAsync()
        Await Task.WhenAll(taskLotw, taskEqsl)
    End Function

    Private Async Function LoadLotwAsync() As Task
        Try
            Dim content As String = Nothing

            ' For example, a cache written 23 hours ago is read from disk, while one written 25
            ' hours ago is downloaded again.
            If File.Exists(lotwCacheFile) AndAlso
           (DateTime.UtcNow - File.GetLastWriteTimeUtc(lotwCacheFile)) < TimeSpan.FromHours(24) Then

                content = File.ReadAllText(lotwCacheFile)
                Logger.WriteDebug("Loaded LOTW list from cache", LogLevel.DebugLevel)
            Else
                Using client As New Net.Http.HttpClient()
                    content = Await client.GetStringAsync(lotwUrl)
                    ' Overwriting the cache lets the next load within 24 hours skip the network.
                    File.WriteAllText(lotwCacheFile, content)
                    Logger.WriteDebug("Downloaded LOTW list from server", LogLevel.DebugLevel)
                End Using
            End If

            ' Blank lines are dropped here, so "A,1\r\n\nB,2\n" yields the two lines "A,1" and
            ' "B,2".
            For Each line In content.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts = line.Split(","c)
                ' Only the first comma-separated field of each line is kept as the callsign.
                If parts.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(parts(0)) Then
                    lotwUsers.Add(parts(0).Trim().ToUpperInvariant())
                End If
            Next

            _isLotwLoaded = True
            Logger.WriteDebug($"LOTW list ready: {lotwUsers.Count} callsigns", LogLevel.Info)

        Catch ex As Exception
            ' After a failure, the set keeps whatever was added before the exception.
            Logger.WriteDebug("LOTW load failed: " & ex.Message, LogLevel.Warn)
        End Try
    End Function

    Private Async Function LoadEqslAsync() As Task
        Try
            Dim content As String = Nothing

            If File.Exists(eqslCacheFile) AndAlso
           (DateTime.UtcNow - File.GetLastWriteTimeUtc(eqslCacheFile)) < TimeSpan.FromHours(24) Then

                content = File.ReadAllText(eqslCacheFile)
                Logger.WriteDebug("Loaded EQSL list from cache", LogLevel.DebugLevel)
            Else
                Using client As New Net.Http.HttpClient()
                    content = Await client.GetStringAsync(eqslUrl)
                    File.WriteAllText(eqslCacheFile, content)
                    Logger.WriteDebug("Downloaded EQSL list from server", LogLevel.DebugLevel)
                End Using
            End If

            ' The first non-blank line is skipped as a header, and each later line is stored whole
            ' as one callsign.
            Dim skipHeader = True
            For Each line In content.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                If skipHeader Then
                    skipHeader = False
                    Continue For
                End If
                eqslUsers.Add(line.Trim().ToUpperInvariant())
            Next

            _isEqslLoaded = True
            Logger.WriteDebug($"EQSL list ready: {eqslUsers.Count} callsigns", LogLevel.Info)

        Catch ex As Exception
            Logger.WriteDebug("EQSL load failed: " & ex.Message, LogLevel.Warn)
        End Try
    End Function
End Class
