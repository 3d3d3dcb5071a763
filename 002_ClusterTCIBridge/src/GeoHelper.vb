' Converts a free-text address to latitude and longitude through the public Nominatim search
' service. Results are cached per address in shared state, with case ignored. Calls are spaced at
' least one second apart using a shared timestamp, and an empty address, an empty result or any
' failure yields (0, 0), with failures also shown in a message box.
Imports System.Net
Public Class GeoHelper
    Private Shared cache As New Dictionary(Of String, (Lat As Double, Lon As Double))(StringComparer.OrdinalIgnoreCase)
    Private Shared lastRequest As DateTime = DateTime.MinValue

    Public Shared Function GetLatLon(address As String) As (Lat As Double, Lon As Double)
        address = address.Trim()

        If String.IsNullOrEmpty(address) Then Return (0, 0)

        If cache.ContainsKey(address) Then
            Return cache(address)
        End If

        ' If the previous request was 300 ms ago, the thread sleeps 700 ms. Because lastRequest is
        ' set in Finally, failed requests also count toward the spacing.
        Dim sinceLast = (DateTime.Now - lastRequest)
        If sinceLast.TotalSeconds < 1 Then
            Threading.Thread.Sleep(1000 - CInt(sinceLast.TotalMilliseconds))
        End If

        Try
            Dim url = $"https://nominatim.openstreetmap.org/search?q={Uri.EscapeDataString(address)}&format=json&limit=1"
            Using client As New WebClient()
                client.Headers.Add("User-Agent", "Cluster-TCI-Bridge Setup/1.0 (contact.example)")
                Dim json = client.DownloadString(url)
                Dim arr = Newtonsoft.Json.Linq.JArray.Parse(json)
                If arr.Count > 0 Then
                    Dim lat = Double.Parse(arr(0)("lat").ToString(), Globalization.CultureInfo.InvariantCulture)
                    Dim lon = Double.Parse(arr(0)("lon").ToString(), Globalization.CultureInfo.InvariantCulture)
                    ' Only successful lookups are cached, so an address that missed or failed is
                    ' queried again on the next call.
                    cache(address) = (lat, lon)
                    Return (lat, lon)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("Error on getting coordinates (no internet connection?): " & ex.Message)

        Finally
            lastRequest = DateTime.Now
        End Try

        Return (0, 0)
    End Function
End Class
