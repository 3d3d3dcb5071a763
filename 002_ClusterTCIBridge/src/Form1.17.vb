' Tunes the radio to a spot the user double-clicks in the spots grid, then optionally sends the
' beam azimuth for that spot. The radio is reached either as TCI text commands or as Hamlib calls,
' depending on RadioType. A button sends raw TCI text, and another pushes every complete grid row
' to TCI as a spot. Two endless loops prune the cluster log and old grid rows, and a country-file
' check asks the user before it installs a changed copy.
Imports System.Data.SqlClient
Imports System.Drawing.Bitmap
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Threading.Thread
Imports One_Sgp4.clsOne_Sgp4

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' A negative row index means the header was clicked, so there is no spot to act on.
    ''' </summary>
    Private Async Sub DataGridViewSpots_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridViewSpots.CellDoubleClick
        If e.RowIndex < 0 Then Exit Sub
        Await ExecuteSpotRowActionAsync(DataGridViewSpots.Rows(e.RowIndex))
    End Sub

    Private Async Function ExecuteSpotRowActionAsync(selectedRow As DataGridViewRow) As Task
        If selectedRow Is Nothing Then Exit Function

        Dim dx As Object = selectedRow.Cells("dx").Value
        Dim freq As Object = selectedRow.Cells("freq").Value
        ' Scales the grid frequency by 1000 into a Long, so 14074.5 becomes 14074500; this same
        ' value feeds the VFO command, the simulated click and Hamlib.
        Dim sFreq As Object = CLng(freq * 1000)
        Dim mode As Object = selectedRow.Cells("mode").Value
        Dim tuneMode As Object = FreqMan.GetModeDetail(CStr(mode), CDec(freq))
        ' Holding Shift inverts the configured mode preference for this click only, for both TCI
        ' and Hamlib.
        Dim shiftPressed As Boolean = (ModifierKeys And Keys.Shift) = Keys.Shift
        Dim useTciMode As Boolean = Not TCINoMode
        Dim useHamlibMode As Boolean = Not HamlibNoMode
        If shiftPressed Then
            useTciMode = Not useTciMode
            useHamlibMode = Not useHamlibMode
        End If

        If RadioType = "TCI" Then
            ' Send Modulation message if supported
            If useTciMode Then
                Dim modeString As String = "MODULATION:0," & tuneMode & ";"
                Await TCI.sendTciAsync(modeString, False)
            End If

            ' Send Spot message
            Dim spotString As String = "VFO:0,0," & sFreq & ";"
            ' The modulation is sent before the VFO, so the mode is already set when the radio
            ' retunes.
            Await TCI.sendTciAsync(spotString, False)

            ' Simulate real TCI Click
            Dim spotsimulate As String = "spot_simulate_click:" & dx.Replace(",", "") & "," & sFreq & ";"
            ' Commas are stripped from the callsign because a comma separates the arguments of the
            ' TCI message.
            Await TCI.sendTciAsync(spotsimulate, False)
        ElseIf RadioType = "Hamlib" AndAlso _hamlib IsNot Nothing Then
            ' Hamlib gets the same value as a Double, and it is set on channel 0 just like the TCI
            ' VFO.
            _hamlib.SetFrequency(0, CDbl(sFreq))
            If useHamlibMode Then _hamlib.SetMode(0, CStr(tuneMode))
        End If

        If PSTEnabled Then
            Dim azimuth As Integer
            ' A value of 999 marks an unset home location; the azimuth then stays 0, and 0 is
            ' still sent and stored.
            If homelocatorLat <> 999 Then
                azimuth = CInt(helper.CalculateAzimuth(homelocatorLat, homelocatorLon, CDbl(selectedRow.Cells("latitude").Value), CDbl(selectedRow.Cells("longitude").Value)))
            End If
            UDPSend.SendAzimuth(azimuth)
            beamAzimuth = azimuth
        End If

    End Function

    Private Async Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        Await TCI.sendTciAsync(tbSend.Text, False)
    End Sub

    Private Async Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' The colour is parsed once and shared by every row sent.
        Dim bgColor As Integer = CInt(helper.GetARGBFromValue(tbBGColor.Text))
        For Each row As DataGridViewRow In DataGridViewSpots.Rows
            Dim dx As String = If(row.Cells(0).Value IsNot Nothing, row.Cells(0).Value.ToString(), "")
            Dim frequency As Decimal = If(row.Cells("freq").Value IsNot Nothing AndAlso IsNumeric(row.Cells("freq").Value), Convert.ToDecimal(row.Cells("freq").Value), 0D)
            Dim mode As String = If(row.Cells("mode").Value IsNot Nothing, row.Cells("mode").Value.ToString(), "")
            Dim country As String = If(row.Cells("dxcountry").Value IsNot Nothing, row.Cells("dxcountry").Value.ToString(), "")
            ' Send Spot only if required data is available
            If Not String.IsNullOrEmpty(dx) AndAlso frequency > 0 AndAlso Not String.IsNullOrEmpty(mode) Then
                ' Rows without a callsign, a positive frequency or a mode are skipped, so bad rows
                ' never reach TCI.
                Await TCI.sendSpotAsync(True, dx, frequency, "", "", bgColor, mode, 300, "EU", country, CDate("00:00"), Nothing, False, 0, "", Nothing)
            End If
        Next
    End Sub

    Private Async Sub StartClusterLogCleanupTask()
        ' Runs forever at 10-second intervals; as an Async Sub, its caller never waits on it.
        While True
            Await Task.Delay(10000)
            RemoveOldRichTextEntries()
        End While
    End Sub

    Private Async Sub RemoveOldSpotsFromGrid()
        While True
            Await Task.Delay(5000)
            ' Off the UI thread, the method re-enters itself through Invoke, so the table is only
            ' pruned on the grid's own thread.
            If DataGridViewSpots.InvokeRequired Then
                DataGridViewSpots.Invoke(Sub() RemoveOldSpotsFromGrid())
            Else
                ' Holding dataGridLock keeps this pruning from overlapping any other code that
                ' takes the same lock.
                SyncLock dataGridLock
                    RemoveOldRowsFromDataTable()
                End SyncLock
            End If
        End While
    End Sub

    Private Async Function CheckCtyUpdateAsync(ctyPath As String) As Task
        Try
            ' The Using block disposes the pending download whether or not it gets installed.
            Using pending = Await DataFileUpdate.PrepareAsync(ctyPath,
                New String() {"https://www.country-files.com/bigcty/cty.dat"},
                AddressOf CTYDataManager.ValidateDownloadedFile)
                ' Skips the prompt when nothing changed or the form is closing, since the dialog
                ' needs a live owner.
                If pending Is Nothing OrElse Not pending.HasChanges OrElse IsDisposed OrElse Disposing OrElse isShuttingDown Then Exit Function
                If MessageBox.Show(Me, "The online Big CTY country file differs from your local CTY.dat. Update it now?", "Country data update", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then pending.Install()
            End Using
        Catch ex As Exception
            ' Any failure is only logged as a warning, so the exception never escapes this check.
            Logger.WriteDebug("CTY update: local file retained. " & ex.Message, LogLevel.Warn)
        End Try
    End Function

End Class
