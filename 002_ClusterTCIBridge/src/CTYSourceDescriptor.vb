''' <summary>
''' Supplies the lines of a cty.dat source together with a path label and a value used to tell
''' versions apart. FromFile records the file's last-write time in UTC ticks and gives ReadLines a
''' lambda that reads the file again each time it is called. FromEmbedded copies the manifest
''' resource into a byte array once and throws FileNotFoundException if the resource is absent. It
''' stores the byte count in SourceLastWriteUtcTicks, and ReadLines decodes those same bytes line by
''' line with a StreamReader on each enumeration.
''' </summary>
Class CTYSourceDescriptor
    Public Property SourcePath As String
    Public Property SourceLastWriteUtcTicks As Long
    Public Property ReadLines As Func(Of IEnumerable(Of String))

    Public Shared Function FromFile(ByVal filePath As String) As CTYSourceDescriptor
        Dim fi As New IO.FileInfo(filePath)
        Return New CTYSourceDescriptor() With {
            .SourcePath = filePath,
            .SourceLastWriteUtcTicks = fi.LastWriteTimeUtc.Ticks,
            .ReadLines = Function() IO.File.ReadLines(filePath)
        }
    End Function

    Public Shared Function FromEmbedded() As CTYSourceDescriptor
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceNameForReflection As String = "Cluster_TCI_Bridge.cty.dat"
        Dim resourceBytes() As Byte

        Using stream As IO.Stream = asm.GetManifestResourceStream(resourceNameForReflection)
            If stream Is Nothing Then
                Throw New IO.FileNotFoundException("Embedded cty.dat resource not found.", resourceNameForReflection)
            End If
            Using mem As New IO.MemoryStream()
                stream.CopyTo(mem)
                resourceBytes = mem.ToArray()
            End Using
        End Using

        Return New CTYSourceDescriptor() With {
            .SourcePath = "embedded:cty.dat",
            .SourceLastWriteUtcTicks = resourceBytes.Length,
            .ReadLines = Function() ReadLinesFromBytes(resourceBytes)
        }
    End Function

    Private Shared Iterator Function ReadLinesFromBytes(ByVal resourceBytes() As Byte) As IEnumerable(Of String)
        Using mem As New IO.MemoryStream(resourceBytes)
            Using reader As New IO.StreamReader(mem)
                Do Until reader.EndOfStream
                    Yield reader.ReadLine()
                Loop
            End Using
        End Using
    End Function
End Class
