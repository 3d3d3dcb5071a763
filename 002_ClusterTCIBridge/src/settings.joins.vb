Imports System.IO

''' <summary>
''' Handlers of settings controls that the designer files leave unjoined: log file pickers, ARGB
''' calculator, worked colours, ISS info and the map-style preview.
''' </summary>
Partial Public Class settings

    ''' <summary>
    ''' Clears the caches at once, rather than recording a log name in NeedLogCacheClean as the path
    ''' pickers do.
    ''' </summary>
    Private Sub btnClearAllQSOCaches_Click(sender As Object, e As EventArgs) Handles btnClearAllQSOCaches.Click
        helper.ClearCacheFiles()
    End Sub

    ''' <summary>
    ''' Shows an open dialog for one log path box; a different file marks that log's caches for
    ''' cleaning. Returns True when the path changed.
    ''' </summary>
    Private Function PickLogFile(tb As TextBox, title As String, filter As String, cacheName As String) As Boolean
        ' The old path is kept so that cancelling, or picking the same file again, returns False
        ' and leaves NeedLogCacheClean untouched.
        Dim oldV As String = tb.Text
        Using ofd As New OpenFileDialog() With {.Title = title, .Filter = filter, .CheckFileExists = True, .CheckPathExists = True}
            If ofd.ShowDialog() <> DialogResult.OK Then Return False
            tb.Text = ofd.FileName
        End Using
        If oldV = tb.Text Then Return False
        ' NeedLogCacheClean holds a single name, so picking a second log later replaces the name
        ' set by the first.
        NeedLogCacheClean = cacheName
        Return True
    End Function

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' The table list is refilled only when the path really changed, and the first table is
        ' selected when the file has any.
        If Not PickLogFile(tbLogHXPath, "Please select a LogHX database file (your log)", "MS-Access files (*.mdb)|*.mdb", "loghx") Then Exit Sub
        cbLogHXTable.Items.Clear()
        cbLogHXTable.Items.AddRange(GetLogHXTables(tbLogHXPath.Text).ToArray())
        If cbLogHXTable.Items.Count > 0 Then cbLogHXTable.SelectedIndex = 0
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        ' The contest list is rebound only when the path changed; ClearSelected leaves no contest
        ' chosen after the rebinding.
        If Not PickLogFile(tbN1MMPath, "Please select a N1MM Logger+ database file", "N1MM database files (*.s3db)|*.s3db", "n1mm") Then Exit Sub
        lbN1MMContests.DataSource = LoadN1MMContests(tbN1MMPath.Text)
        lbN1MMContests.DisplayMember = "DisplayText"
        lbN1MMContests.ValueMember = "ContestNr"
        lbN1MMContests.ClearSelected()
    End Sub

    Private Sub btnBrowseAdifFile_Click(sender As Object, e As EventArgs) Handles btnBrowseAdifFile.Click
        ' The True/False result is not needed here: the path box and the cache mark are the only
        ' effects.
        PickLogFile(tbAdifPath, "Please select an ADIF file", "ADIF files (*.adi;*.adif)|*.adi;*.adif", "adif")
    End Sub

    Private Sub btnBrowseSQLiteDatabase_Click(sender As Object, e As EventArgs) Handles btnBrowseSQLiteDatabase.Click
        PickLogFile(tbLog4OMPath, "Please select a Log4OM database file (your log)", "SQLite files (*.SQLite)|*.SQLite", "log4om")
    End Sub

    Private Sub UseARGBValue_Click(sender As Object, e As EventArgs) Handles Button5.Click, Button6.Click, Button7.Click
        ' Button5/Button8 map to the greyline box and Button6/Button9 to the beam box; any other
        ' sender falls through to the beam centre box.
        Dim target As TextBox = If(sender Is Button5, tbGreylineColor, If(sender Is Button6, tbBeamColor, tbBeamColorCenter))
        ' The calculator text is copied as it stands, without checking that it is a valid ARGB
        ' value.
        target.Text = tbARGBValue.Text
    End Sub

    Private Sub ClearARGBValue_Click(sender As Object, e As EventArgs) Handles Button8.Click, Button9.Click, Button10.Click
        Dim target As TextBox = If(sender Is Button8, tbGreylineColor, If(sender Is Button9, tbBeamColor, tbBeamColorCenter))
        target.Text = ""
    End Sub

    Private Sub lblRGBColor_Click(sender As Object, e As EventArgs) Handles lblRGBColor.Click
        ' The dialog opens on the label's current colour, and CalcARGBColor runs afterwards even
        ' when the dialog was cancelled.
        Using cd As New ColorDialog() With {.Color = lblRGBColor.BackColor}
            If cd.ShowDialog() = DialogResult.OK Then lblRGBColor.BackColor = cd.Color
        End Using
        CalcARGBColor()
    End Sub

    Private Sub numARGBAlpha_ValueChanged(sender As Object, e As EventArgs) Handles numARGBAlpha.ValueChanged
        CalcARGBColor()
    End Sub

    ''' <summary>
    ''' Both colour labels share this handler, and the picked colour is kept only in the clicked
    ''' label's BackColor.
    ''' </summary>
    Private Sub lblColorNewBand_Click(sender As Object, e As EventArgs) Handles lblColorNewBand.Click, lblColorNewBandMode.Click
        Dim lbl As Label = DirectCast(sender, Label)
        Dim colorDialog As New ColorDialog() With {.Color = lbl.BackColor}
        If colorDialog.ShowDialog() = DialogResult.OK Then lbl.BackColor = colorDialog.Color
    End Sub

    Private Sub Label8_Click(sender As Object, e As EventArgs) Handles Label8.Click
        Dim helpText As String = "This will enable querying the current position of the ISS (internet needed)." & vbCrLf
        helpText &= "The ISS is then shown on the map and can be rendered by the webserver (?iss=1)."
        ' The help is shown as a one-item context menu that drops down just below Label8.
        Dim helpMenu As New ContextMenuStrip
        helpMenu.Items.Add(helpText)
        helpMenu.Show(Label8, New System.Drawing.Point(0, Label8.Height))
    End Sub

    ''' <summary>
    ''' Debounced: builds the selected map with the row's brightness/contrast once the timer runs out.
    ''' </summary>
    Private Sub previewTimer_Tick(sender As Object, e As EventArgs) Handles previewTimer.Tick
        ' Stopping first makes each debounce window give one rebuild, however many changes
        ' restarted the timer.
        previewTimer.Stop()
        Dim style = Globals.MapStyles.FirstOrDefault(Function(s) s.Key = lastMapKey)
        ' When no style carries lastMapKey, or it has no image, the current preview is left as it
        ' is.
        If style Is Nothing OrElse style.DefaultImage Is Nothing Then Exit Sub
        ' Each colour channel v (0–1) becomes c·v + o. For example, contrast 50 and brightness 100
        ' give c = 0.5 and o = 0.25, so mid-grey 0.5 stays 0.5. Contrast 100 and brightness 120
        ' give c = 1 and o = 0.2, which lifts every channel by 0.2.
        Dim c As Single = lastContrast / 100.0F, o As Single = (1 - c) / 2 + (lastBrightness / 100.0F - 1)
        Dim img As New Bitmap(style.DefaultImage.Width, style.DefaultImage.Height)
        Using g As Graphics = Graphics.FromImage(img), ia As New Imaging.ImageAttributes()
            ' The first three rows scale R, G and B by c, the fourth keeps alpha, and the last row
            ' adds the offset o to R, G and B.
            ia.SetColorMatrix(New Imaging.ColorMatrix(New Single()() {New Single() {c, 0, 0, 0, 0}, New Single() {0, c, 0, 0, 0},
                New Single() {0, 0, c, 0, 0}, New Single() {0, 0, 0, 1, 0}, New Single() {o, o, o, 0, 1}}))
            g.DrawImage(style.DefaultImage, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, ia)
        End Using
        ' The new image is swapped in before the old one is disposed, so the PictureBox never
        ' holds a disposed bitmap.
        Dim old = pbMapPreview.Image
        pbMapPreview.Image = img
        old?.Dispose()
    End Sub

    ''' <summary>
    ''' Greyline and a sample beam (side lines and centre line from the home locator) over the
    ''' zoomed preview image.
    ''' </summary>
    Private Sub pbMapPreview_Paint(sender As Object, e As PaintEventArgs) Handles pbMapPreview.Paint
        If pbMapPreview.Image Is Nothing Then Exit Sub
        ' Fits the image like Zoom mode does. For example, a 400×300 client and an 800×400 image
        ' give s = min(0.5, 0.75) = 0.5, w = 400, h = 200 and loc = (0, 50).
        Dim s As Single = Math.Min(pbMapPreview.ClientSize.Width / pbMapPreview.Image.Width, pbMapPreview.ClientSize.Height / pbMapPreview.Image.Height)
        Dim w As Integer = CInt(pbMapPreview.Image.Width * s), h As Integer = CInt(pbMapPreview.Image.Height * s)
        Dim loc As New PointF((pbMapPreview.ClientSize.Width - w) / 2.0F, (pbMapPreview.ClientSize.Height - h) / 2.0F)
        ' Clipping keeps the greyline and the beam lines out of the bars beside the fitted image.
        e.Graphics.SetClip(New RectangleF(loc, New SizeF(w, h)))
        previewGreyline.DrawGreyline2(e.Graphics, w, h, loc, Color.FromArgb(lastGreylineAlpha, lastGreylineColor), New RectangleF(loc, New SizeF(w, h)), False, False)
        ' Equirectangular mapping: longitude −180…180 maps to 0…w and latitude 90…−90 maps to 0…h,
        ' so 0°/0° lands in the image centre.
        Dim home As New PointF(loc.X + CSng((Form1.homelocatorLon + 180) / 360 * w), loc.Y + CSng((90 - Form1.homelocatorLat) / 180 * h))
        ' Azimuths 30° and 60° are the side lines and 45° is the centre line. Each line is w/4
        ' long; sin gives x and minus cos gives y, so 0° points up and 90° points right.
        For Each az As Integer In {30, 60, 45}
            Using p As New Pen(If(az = 45, lastBeamCenterColor, lastBeamColor), 2)
                ' For az 45 and w = 400, the end point lies about 70.7 px right of home and 70.7
                ' px above it.
                e.Graphics.DrawLine(p, home, New PointF(home.X + CSng(Math.Sin(az * Math.PI / 180) * w / 4), home.Y - CSng(Math.Cos(az * Math.PI / 180) * w / 4)))
            End Using
        Next
    End Sub
End Class
