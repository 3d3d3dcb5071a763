' Builds the point list for a globe map from the visible spot table, checking coordinates,
' resolving spotter positions and country flags, and capping how many points are returned. Two
' form-level caches hold spotter locations and flag data URIs across calls, so lookups happen only
' once per key. Clicks from the ticker or the globe restore and activate the window, then select
' the grid row that matches the callsign and country. The file also supplies the ticker's
' start/stop button image and the form's Dispose override.
Option Strict Off

Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Public Function GetVisibleGlobeMapSpots(Optional maxCount As Integer = 150) As List(Of GlobeMapSpot)
        Dim spots As New List(Of GlobeMapSpot)()
        ' A maxCount of zero or below becomes 1, so the caller never asks for an empty result; the
        ' default cap is 150.
        Dim limit As Integer = Math.Max(1, maxCount)
        Dim table As DataTable = GetVisibleSpotTableCopy()

        For Each row As DataRow In table.Rows
            Dim callsign As String = Convert.ToString(row("dx")).Trim()
            ' Rows with a blank callsign or a null latitude or longitude are skipped without a log
            ' entry.
            If Not String.IsNullOrWhiteSpace(callsign) AndAlso Not row.IsNull("latitude") AndAlso Not row.IsNull("longitude") Then
                Dim latitude As Double
                Dim longitude As Double
                Dim latValue As Object = row("latitude")
                Dim lonValue As Object = row("longitude")
                Dim latText As String = Convert.ToString(latValue).Trim()
                Dim lonText As String = Convert.ToString(lonValue).Trim()

                ' Numeric column values are converted directly. Text is first parsed under the
                ' invariant culture with commas turned into dots, so "48,85" becomes 48.85. If
                ' that fails, it is parsed under the current culture. If both fail, the row is
                ' logged and skipped.
                If TypeOf latValue Is Double OrElse TypeOf latValue Is Single OrElse TypeOf latValue Is Decimal Then
                    latitude = Convert.ToDouble(latValue, CultureInfo.InvariantCulture)
                ElseIf Not Double.TryParse(latText.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, latitude) AndAlso Not Double.TryParse(latText, NumberStyles.Float, CultureInfo.CurrentCulture, latitude) Then
                    Logger.WriteDebug("GlobeMap: skip spot " & callsign & " invalid latitude=" & latText, LogLevel.DebugLevel)
                    Continue For
                End If

                If TypeOf lonValue Is Double OrElse TypeOf lonValue Is Single OrElse TypeOf lonValue Is Decimal Then
                    longitude = Convert.ToDouble(lonValue, CultureInfo.InvariantCulture)
                ElseIf Not Double.TryParse(lonText.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, longitude) AndAlso Not Double.TryParse(lonText, NumberStyles.Float, CultureInfo.CurrentCulture, longitude) Then
                    Logger.WriteDebug("GlobeMap: skip spot " & callsign & " invalid longitude=" & lonText, LogLevel.DebugLevel)
                    Continue For
                End If

                ' Values outside ±90 latitude or ±180 longitude, such as 91 or -181, are logged
                ' and dropped. Dropped rows do not count toward the limit.
                If Math.Abs(latitude) > 90.0 OrElse Math.Abs(longitude) > 180.0 Then
                    Logger.WriteDebug("GlobeMap: skip spot " & callsign & " out of range lat=" & latitude.ToString(CultureInfo.InvariantCulture) & " lon=" & longitude.ToString(CultureInfo.InvariantCulture), LogLevel.DebugLevel)
                Else
                    Dim country As String = Convert.ToString(row("dxcountry")).Trim()
                    Dim mode As String = Convert.ToString(row("mode")).Trim()
                    Dim modeGroup As String = Convert.ToString(row("modegroup")).Trim()
                    Dim bandText As String = NormalizeGlobeBandText(Convert.ToString(row("band")).Trim())
                    Dim spotter As String = Convert.ToString(row("spotter")).Trim()
                    Dim comment As String = Convert.ToString(row("comment")).Trim()
                    Dim spotterLatitude As Double? = Nothing
                    Dim spotterLongitude As Double? = Nothing

                    ' A blank mode group falls back to the raw mode text before going through
                    ' GetModeGroup. The result is then uppercased so comparisons on the map side
                    ' are case-stable.
                    modeGroup = FrequencyManager.GetModeGroup(If(String.IsNullOrWhiteSpace(modeGroup), mode, modeGroup))
                    modeGroup = modeGroup.ToUpperInvariant()

                    Dim frequencyText As String = ""
                    Dim frequency As Double
                    ' The frequency is parsed with the invariant culture only. For example,
                    ' "14074" becomes "14074.00 kHz". A value that does not parse leaves the text
                    ' empty rather than skipping the spot.
                    If Not row.IsNull("freq") AndAlso Double.TryParse(Convert.ToString(row("freq")), NumberStyles.Float, CultureInfo.InvariantCulture, frequency) Then
                        frequencyText = frequency.ToString("0.00", CultureInfo.InvariantCulture) & " kHz"
                    End If

                    Dim timeText As String = ""
                    Dim spotTime As DateTime
                    ' TryParse uses the current culture. A time with no offset comes back
                    ' unspecified, and ToUniversalTime treats it as local, so it is shifted by the
                    ' machine's UTC offset before being shown as, for example, "14:30Z".
                    If Not row.IsNull("time") AndAlso DateTime.TryParse(Convert.ToString(row("time")), spotTime) Then
                        timeText = spotTime.ToUniversalTime().ToString("HH:mm") & "Z"
                    End If

                    If Not String.IsNullOrWhiteSpace(spotter) Then
                        Dim cachedLocation As (Double, Double)
                        ' On a cache hit the stored pair is validated again, so a cached invalid
                        ' location simply leaves the spotter position unset.
                        If globeMapSpotterLocationCache.TryGetValue(spotter, cachedLocation) Then
                            If helper.IsValidLatLon(cachedLocation.Item1, cachedLocation.Item2) Then
                                spotterLatitude = cachedLocation.Item1
                                spotterLongitude = cachedLocation.Item2
                            End If
                        Else
                            Dim details As (String, String, Double, Double) = helper.GetDetailsByCallsignNew(spotter)
                            ' The lookup result is cached even when it is not a valid position, so
                            ' a spotter with no usable location is looked up only once.
                            globeMapSpotterLocationCache(spotter) = (details.Item3, details.Item4)
                            If helper.IsValidLatLon(details.Item3, details.Item4) Then
                                spotterLatitude = details.Item3
                                spotterLongitude = details.Item4
                            End If
                        End If
                    End If

                    Dim flagDataUri As String = Nothing
                    ' On a cache hit, TryGetValue fills flagDataUri, which may be Nothing. On a
                    ' miss, Nothing is also stored when no flag image exists, so a country without
                    ' a flag is not looked up again.
                    If Not String.IsNullOrWhiteSpace(country) AndAlso Not globeMapFlagDataUriCache.TryGetValue(country, flagDataUri) Then
                        Dim flagImage As Image = GetTickerFlagImageForCountry(country)
                        If flagImage IsNot Nothing Then
                            flagDataUri = ConvertImageToDataUri(flagImage)
                        End If
                        globeMapFlagDataUriCache(country) = flagDataUri
                    End If

                    spots.Add(New GlobeMapSpot With {
                        .Callsign = callsign,
                        .Country = country,
                        .Latitude = latitude,
                        .Longitude = longitude,
                        .PositionKey = latitude.ToString("R", CultureInfo.InvariantCulture) & "|" & longitude.ToString("R", CultureInfo.InvariantCulture),
                        .SpotterLatitude = spotterLatitude,
                        .SpotterLongitude = spotterLongitude,
                        .BandText = bandText,
                        .ModeGroup = modeGroup,
                        .FrequencyText = frequencyText,
                        .Mode = mode,
                        .Spotter = spotter,
                        .TimeText = timeText,
                        .Comment = comment,
                        .FlagDataUri = flagDataUri
                    })

                    ' The limit is checked after each add, so exactly limit spots are returned
                    ' when enough rows qualify.
                    If spots.Count >= limit Then
                        Exit For
                    End If
                End If
            End If
        Next

        Return spots
    End Function

    ''' <summary>
    ''' The image is copied into a new Bitmap and saved as PNG whatever its source format, then
    ''' base64-encoded into a data URI that can be embedded directly. Returns Nothing for a null
    ''' image.
    ''' </summary>
    Private Shared Function ConvertImageToDataUri(image As Image) As String
        If image Is Nothing Then
            Return Nothing
        End If

        Using bitmap As New Bitmap(image)
            Using stream As New MemoryStream()
                bitmap.Save(stream, ImageFormat.Png)
                Return "data:image/png;base64," & Convert.ToBase64String(stream.ToArray())
            End Using
        End Using
    End Function

    Private Sub HandleTickerEntryClicked(entry As TickerEntry)
        If entry IsNot Nothing Then
            ' The window is shown, un-minimized, raised and activated before selecting the row, so
            ' the selection is visible to the user.
            MyBase.Show()
            WindowState = FormWindowState.Normal
            Me.BringToFront()
            Activate()
            SelectSpotRow(entry)
        End If
    End Sub

    ''' <summary>
    ''' Entry point for clicks coming from the globe, which pass the callsign and country of the
    ''' clicked point.
    ''' </summary>
    Public Sub HandleGlobeSpotClicked(callsign As String, country As String)
        MyBase.Show()
        WindowState = FormWindowState.Normal
        Me.BringToFront()
        Activate()
        SelectSpotRow(callsign, country)
    End Sub

    Private Function SelectSpotRow(entry As TickerEntry) As DataGridViewRow
        If entry Is Nothing Then
            Return Nothing
        End If

        Return SelectSpotRow(entry.Callsign, entry.Country)
    End Function

    ''' <summary>
    ''' The first visible, non-new grid row whose trimmed dx and dxcountry cells both match,
    ''' ignoring case, is selected and made current. A blank country matches only rows whose country
    ''' cell is blank. Returns Nothing when the callsign is blank or no row matches.
    ''' </summary>
    Private Function SelectSpotRow(callsign As String, country As String) As DataGridViewRow
        Dim callsignText As String = callsign.Trim()
        Dim countryText As String = country.Trim()

        If String.IsNullOrWhiteSpace(callsignText) Then
            Return Nothing
        End If

        For Each row As DataGridViewRow In DataGridViewSpots.Rows
            If Not row.IsNewRow AndAlso row.Visible Then
                Dim rowCallsign As String = Convert.ToString(row.Cells("dx").Value).Trim()
                Dim rowCountry As String = Convert.ToString(row.Cells("dxcountry").Value).Trim()

                If String.Equals(rowCallsign, callsignText, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(rowCountry, countryText, StringComparison.OrdinalIgnoreCase) Then
                    DataGridViewSpots.ClearSelection()
                    row.Selected = True
                    If row.Cells("dx") IsNot Nothing Then
                        DataGridViewSpots.CurrentCell = row.Cells("dx")
                    End If
                    ' Setting the first displayed row scrolls the match to the top of the grid.
                    DataGridViewSpots.FirstDisplayedScrollingRowIndex = row.Index
                    Return row
                End If
            End If
        Next

        Return Nothing
    End Function

    Public Function GetTickerScrollButtonImage(isScrolling As Boolean) As Image
        ' The button images are loaded on demand before one is returned. A scrolling ticker gets
        ' the stop image, and a stopped ticker gets the start image.
        EnsureClusterActionImagesLoaded()

        If isScrolling Then
            Return clusterStopButtonImage
        End If

        Return clusterStartButtonImage
    End Function

    Private Sub Button1_Click_4(sender As Object, e As EventArgs)
        ' Opens the ticker window.
        ShowTickerForm()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Dispose run even if disposing the component container
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
