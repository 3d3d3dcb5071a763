Module DictionaryExtensions
    ''' <summary>
    ''' Dictionary'den deger al, yoksa varsayilan deger dondur.
    ''' GetValueOrDefault'un basic karsiligi.
    ''' </summary>
    <Runtime.CompilerServices.Extension> Public Function GetValueOrDefault(Of TKey, TValue)(ByVal dict As Dictionary(Of TKey, TValue), ByVal key As TKey, Optional ByVal defaultValue As TValue = Nothing) As TValue
        ' A Nothing key makes ContainsKey throw ArgumentNullException.
        If dict.ContainsKey(key) Then
            Return dict(key)
        End If
        ' An omitted default is Nothing, e.g. 0 for Integer values.
        Return defaultValue
    End Function
End Module
