''' <summary>
''' No timestamp is kept, unlike the cty.dat descriptor.
''' </summary>
Class LegacyCountriesSourceDescriptor
    Public Property SourcePath As String
    ''' <summary>
    ''' Deferred reader: no source is opened or read until a caller invokes this delegate, and each
    ''' invocation reads again from the start.
    ''' </summary>
    Public Property ReadLines As Func(Of IEnumerable(Of String))

    Public Shared Function FromFile(ByVal filePath As String) As LegacyCountriesSourceDescriptor
        ' The path is captured in the lambda, so the file is opened only when ReadLines is
        ' invoked, and its lines are streamed as they are enumerated.
        Return New LegacyCountriesSourceDescriptor() With {
            .SourcePath = filePath,
            .ReadLines = Function() IO.File.ReadLines(filePath)
        }
    End Function

    ''' <summary>
    ''' Unlike the cty.dat copy, a missing resource gives an empty list instead of an exception.
    ''' </summary>
    Public Shared Function FromEmbedded() As LegacyCountriesSourceDescriptor
        Return New LegacyCountriesSourceDescriptor() With {
            .SourcePath = "embedded:prefixdetails.txt",
            .ReadLines = Function()
                             Dim lines As New List(Of String)()
                             ' The resource name must match the assembly's embedded name exactly,
                             ' or the stream comes back as Nothing.
                             Using s As IO.Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Cluster_TCI_Bridge.prefixdetails.txt")
                                 If s Is Nothing Then
                                     Return lines
                                 End If
                                 Using sr As New IO.StreamReader(s)
                                     ' Blank lines are kept as empty strings.
                                     Do Until sr.EndOfStream
                                         lines.Add(sr.ReadLine())
                                     Loop
                                 End Using
                             End Using
                             Return lines
                         End Function
        }
    End Function
End Class
