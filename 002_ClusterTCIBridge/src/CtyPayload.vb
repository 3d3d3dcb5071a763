''' <summary>
''' Plain serializable data holders for callsign-prefix country data: a resolved callsign result,
''' the prefix table rows it is drawn from, and a cached payload with metadata identifying the
''' source file and parser it came from.
''' </summary>
<Serializable>
Public Class CTYResolvedInfo
    Public Property Callsign As String
    Public Property Country As String
    Public Property Continent As String
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property CQZone As Integer
    Public Property ITUZone As Integer
    Public Property ADIF As Integer
    Public Property MatchedPrefix As String
    Public Property IsExact As Boolean
End Class

''' <summary>
''' One table row, where IsExact distinguishes whole-callsign entries from prefix entries.
''' </summary>
<Serializable>
Public Class CTYPrefixEntry
    Public Property Prefix As String
    Public Property Country As String
    Public Property Continent As String
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property CQZone As Integer
    Public Property ITUZone As Integer
    Public Property ADIF As Integer
    Public Property IsExact As Boolean
End Class

''' <summary>
''' Records the parser version, source path and source write time as a tick count.
''' </summary>
<Serializable>
Public Class CTYCacheMetadata
    Public Property ParserVersion As String
    Public Property SourcePath As String
    Public Property SourceLastWriteUtcTicks As Long
End Class

''' <summary>
''' Keeps exact-match and prefix entries in separate lists.
''' </summary>
<Serializable>
Public Class CTYCachePayload
    Public Property ExactEntries As List(Of CTYPrefixEntry)
    Public Property PrefixEntries As List(Of CTYPrefixEntry)
End Class
