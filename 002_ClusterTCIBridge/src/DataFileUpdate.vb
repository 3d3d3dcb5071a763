Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Threading

' Freshness protocol for the small data files:
' download a temporary copy first, hash the content with line endings and
' the UTF-8 BOM normalised away (so cosmetic-only server edits do not
' rewrite the file), and let the caller atomically install the temporary
' copy only when the hash actually differs. The original is never touched
' unless the new download parses correctly, and the temporary is always
' removed afterwards.
Public NotInheritable Class DataFileUpdate
    Implements IDisposable

    Private ReadOnly targetPath As String
    Private ReadOnly temporaryPath As String
    Private ReadOnly originalHash As String

    Public ReadOnly Property HasChanges As Boolean

    Private Sub New(target As String, temporary As String, previousHash As String)
        targetPath = target
        temporaryPath = temporary
        originalHash = previousHash
        ' Compare before Install(): Install() moves/replaces the temporary
        ' file, after which ContentHash(temporary) would no longer be readable.
        HasChanges = previousHash <> ContentHash(temporary)
    End Sub

    ' Hash of the file content that actually matters: carriage returns and a
    ' leading UTF-8 BOM are dropped before hashing.
    Public Shared Function ContentHash(filePath As String) As String
        ' A missing file hashes to Nothing, so an absent target always counts as changed.
        If Not File.Exists(filePath) Then Return Nothing

        Dim bytes = File.ReadAllBytes(filePath)
        Dim start = If(bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso
                       bytes(1) = &HBB AndAlso bytes(2) = &HBF, 3, 0)

        Using stream As New MemoryStream()
            Using sha As SHA256 = SHA256.Create()
                For index = start To bytes.Length - 1
                    Dim current = bytes(index)
                    ' Only byte 13 (CR) is dropped, so "a\r\nb" and "a\nb" hash the same.
                    If current <> 13 Then stream.WriteByte(current)
                Next
                Return Convert.ToBase64String(sha.ComputeHash(stream.ToArray()))
            End Using
        End Using
    End Function

    Public Sub Install()
        ' The earlier content hash decides whether the file is replaced. This
        ' re-check catches a local file changing while that download runs.
        If ContentHash(targetPath) <> originalHash Then
            Throw New IOException("The local file changed during the update check. It has been preserved; please restart CTB to check again.")
        End If

        ' File.Replace needs an existing destination, so a first install uses Move instead. No
        ' backup copy is kept.
        If File.Exists(targetPath) Then
            File.Replace(temporaryPath, targetPath, Nothing)
        Else
            File.Move(temporaryPath, targetPath)
        End If
    End Sub

    ' Throws unless the file parses as the EiBi station CSV: the kHz header,
    ' and at least one data row carrying every column the bridge reads.
    Public Shared Sub ValidateSwlCsv(filePath As String)
        Dim lines = File.ReadAllLines(filePath)
        If lines.Length < 2 OrElse
            Not lines(0).TrimStart(ChrW(&HFEFF)).StartsWith("kHz", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("The response is not an EiBi station CSV file.")
        End If

        Dim acceptableRows = 0
        For Each line In lines.Skip(1)
            If String.IsNullOrWhiteSpace(line) Then Continue For

            Dim columns = line.Split(";"c)
            Dim frequency As Double
            ' The frequency is parsed with the invariant culture, so "6070.5" reads the same on
            ' every locale. Zero or negative values are rejected.
            If columns.Length >= 11 AndAlso
                Double.TryParse(columns(0), Globalization.NumberStyles.Float,
                                Globalization.CultureInfo.InvariantCulture, frequency) AndAlso
                frequency > 0 Then
                acceptableRows += 1
            End If
        Next

        If acceptableRows = 0 Then
            Throw New InvalidDataException("The EiBi response contains no usable stations.")
        End If
    End Sub

    Private Shared Sub DeleteTemporary(filePath As String)
        Try
            ' Failures are logged rather than thrown, so cleanup never hides the outcome of
            ' Dispose or Finally.
            If File.Exists(filePath) Then File.Delete(filePath)
        Catch ex As Exception
            Logger.WriteDebug("DataFileUpdate: temporary file cleanup failed: " & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteTemporary(temporaryPath)
    End Sub

    ''' <summary>
    ''' Tries the URLs in order and returns the first copy that downloads and validates, or Nothing
    ''' if every URL fails. The caller owns the result and must dispose it so that an uninstalled
    ''' temporary file is deleted.
    ''' </summary>
    Public Shared Async Function PrepareAsync(target As String, urls As IEnumerable(Of String),
                                               validate As Action(Of String)) As Task(Of DataFileUpdate)
        ' The hash is taken once, before any download, so Install can detect local edits made at
        ' any point during the whole check.
        Dim originalHash = ContentHash(target)

        Using client As New HttpClient()
            client.Timeout = TimeSpan.FromSeconds(15)

            For Each url In urls
                ' A unique name next to the target keeps the temporary file on the same volume,
                ' which File.Replace and File.Move need.
                Dim temporaryPath = target & "." & Guid.NewGuid().ToString("N") & ".download"
                Dim installed = False

                Try
                    Logger.WriteDebug("DataFileUpdate: checking " & url, LogLevel.Info)
                    Dim content = Await client.GetByteArrayAsync(url)
                    File.WriteAllBytes(temporaryPath, content)

                    validate(temporaryPath)
                    Dim result As New DataFileUpdate(target, temporaryPath, originalHash)
                    ' Finally also runs on Return, so this flag hands the temporary file over to
                    ' the result instead of deleting it.
                    installed = True
                    Logger.WriteDebug("DataFileUpdate: " & Path.GetFileName(target) &
                                      " changed=" & result.HasChanges.ToString(), LogLevel.Info)
                    Return result
                Catch ex As Exception
                    Logger.WriteDebug("DataFileUpdate: check failed for " & url & ": " & ex.Message, LogLevel.Warn)
                Finally
                    If Not installed Then DeleteTemporary(temporaryPath)
                End Try
            Next
        End Using

        Return Nothing
    End Function
End Class
