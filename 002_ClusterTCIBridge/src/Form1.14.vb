' Nested inside Form1, a plain data class pairs an integer frequency range with two integer colour
' values, one of them for text.
Imports System.IO.Ports
Imports System.Threading
Imports System.Management
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Math
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports GMap.NET
Imports GMap.NET.MapProviders

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Class FrequencyColorMapping
        ''' <summary>
        ''' Nothing here checks that FrequencyFrom is no greater than FrequencyTo.
        ''' </summary>
        Public Property FrequencyFrom As Integer
        Public Property FrequencyTo As Integer
        ''' <summary>
        ''' Both colours are held as plain Integers, not Color objects.
        ''' </summary>
        Public Property ColorValue As Integer
        Public Property TextColorValue As Integer
    End Class

End Class
