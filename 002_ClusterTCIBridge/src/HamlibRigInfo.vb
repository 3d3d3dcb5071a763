' Holds one rig model entry (model number, manufacturer, name, port type hint) and builds a
' display label from manufacturer and name.
Imports System.Net.Sockets
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.ComponentModel
Imports One_Sgp4

<Serializable>
Public Class HamlibRigInfo
    Public Property Model As Integer
    Public Property Manufacturer As String
    Public Property Name As String
    Public Property PortTypeHint As String
    Public ReadOnly Property DisplayName As String
        Get
            ' Trim drops the joining space when either part is empty or Nothing, so a missing
            ' manufacturer yields just the name.
            Return $"{Manufacturer} {Name}".Trim()
        End Get
    End Property
End Class
