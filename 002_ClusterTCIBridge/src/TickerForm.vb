' Shows a scrolling strip of spot entries taken from the owner form and turns clicks on those
' entries into events. A 1.5 s refresh timer polls the owner for entries and compares a text
' signature, so measuring and redrawing happen only when the content changes. A 30 ms scroll timer
' moves an offset and invalidates the canvas. Entries are rendered once into a cached bitmap with
' one layout record per entry; each paint draws that bitmap twice, 80 px apart, and rebuilds the
' hit regions used for the hover cursor and for clicks. The title bar and a corner grip move and
' resize the window by hand from screen cursor deltas.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Public Class TickerForm
    ''' <summary>
    ''' Raised only for a left click or double click that lands inside a hit region; the argument is
    ''' the entry instance stored in that region.
    ''' </summary>
    Public Event TickerEntryClicked(ByVal entry As TickerEntry)
    Public Event TickerEntryDoubleClicked(ByVal entry As TickerEntry)
    ''' <summary>
    ''' Paddings in pixels. Font sizing, flag sizing and the bitmap all use the canvas height minus
    ''' the top and bottom padding as the drawing height. The horizontal padding only narrows the
    ''' render rectangle's width; the strip's x position comes from the scroll offset alone.
    ''' </summary>
    Private Const CanvasTopPadding As Integer = 2
    Private Const CanvasBottomPadding As Integer = 4
    Private Const CanvasHorizontalPadding As Integer = 8
    Private ReadOnly _ownerForm As Form1
    ''' <summary>
    ''' The interval works together with the step size in ScrollTimer_Tick; changing either one
    ''' changes the scroll speed.
    ''' </summary>
    Private ReadOnly _scrollTimer As New Timer() With {.Interval = 30}
    ''' <summary>
    ''' Polls the owner form for entries; a tick is cheap when nothing changed, because then only
    ''' the title is updated.
    ''' </summary>
    Private ReadOnly _refreshTimer As New Timer() With {.Interval = 1500}
    ''' <summary>
    ''' Placeholder shown when the owner has no visible entries, so the strip still has text to
    ''' measure and draw.
    ''' </summary>
    Private ReadOnly _emptyEntry As New TickerEntry() With {.Text = "No visible spots"}
    Private ReadOnly _separatorText As String = "   |   "
    Private _entries As New List(Of TickerEntry)()
    Private _entryHitRegions As New List(Of TickerHitRegion)()
    ''' <summary>
    ''' X of the first strip copy relative to the canvas left edge. It starts at the canvas width so
    ''' text enters from the right, and it decreases while scrolling.
    ''' </summary>
    Private _scrollOffset As Integer
    ''' <summary>
    ''' Pixel width of one strip: all entries plus the separators between them. A value of zero or
    ''' less makes the scroll tick request a full refresh instead of moving.
    ''' </summary>
    Private _contentWidth As Integer
    Private _spotCount As Integer
    ''' <summary>
    ''' Fingerprint of the last applied entries; an ordinal mismatch is what triggers a re-measure
    ''' and a bitmap rebuild.
    ''' </summary>
    Private _entriesSignature As String = String.Empty
    ''' <summary>
    ''' User toggle from the play/pause button. The hover flag below pauses independently, and the
    ''' scroll tick moves only when neither one is blocking.
    ''' </summary>
    Private _isScrolling As Boolean = True
    Private _isHoverPaused As Boolean
    Private _dragOrigin As Point
    Private _dragging As Boolean
    Private _tickerFont As Font
    ''' <summary>
    ''' Pre-rendered strip, _contentWidth wide and as tall as the canvas drawing height. It is
    ''' rebuilt when entries, font or size change, and it is null when there is nothing to draw.
    ''' </summary>
    Private _tickerBitmap As Bitmap
    ''' <summary>
    ''' One record per entry with its x offset and width inside the bitmap; paint turns these into
    ''' hit regions at the current scroll position.
    ''' </summary>
    Private _cachedEntryLayouts As New List(Of TickerEntryRenderLayout)()
    Private _resizeOrigin As Point
    ''' <summary>
    ''' Window size at the moment the grip is pressed; the resize computes the new size from this
    ''' and the total cursor travel, not step by step.
    ''' </summary>
    Private _resizeStartSize As Size
    Private _resizing As Boolean

    Public Sub New(ByVal ownerForm As Form1)
        _ownerForm = ownerForm
        InitializeComponent()
        DoubleBuffered = True
        ' Painting is fully custom and double buffered, which avoids flicker when the canvas is
        ' invalidated every 30 ms; ResizeRedraw repaints everything on size changes.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        AddHandler _scrollTimer.Tick, AddressOf ScrollTimer_Tick
        AddHandler _refreshTimer.Tick, AddressOf RefreshTimer_Tick
    End Sub

    Private Sub TickerForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        DarkModeHelper.UseImmersiveDarkMode(Handle, True)
        ApplyScrollButtonImage()
        ApplyTopMostButtonStyle()
        pbClose.Image = My.Resources.close_ticker
        ' The font must exist before entries are measured, so it is created ahead of the first
        ' refresh. The timers start last, after the offset and the bitmap are ready.
        UpdateTickerFont()
        RefreshTickerEntries(True)
        _scrollTimer.Start()
        _refreshTimer.Start()
    End Sub

    Private Sub TickerForm_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        ' Runs a second full refresh with a reset once the form is shown, so the entries and the
        ' start offset are recomputed against the canvas size at that point.
        RefreshTickerEntries(True)
    End Sub

    Private Sub TickerForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' The timers are stopped before the font and bitmap are disposed, so no later tick or
        ' refresh reaches those objects.
        _scrollTimer.Stop()
        _refreshTimer.Stop()
        If _tickerFont IsNot Nothing Then
            _tickerFont.Dispose()
            _tickerFont = Nothing
        End If
        If _tickerBitmap IsNot Nothing Then
            _tickerBitmap.Dispose()
            _tickerBitmap = Nothing
        End If
    End Sub

    Private Sub TickerForm_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' The font follows the canvas height, so it is resized first; the bitmap is then rebuilt
        ' at the new height even if the font size did not change.
        UpdateTickerFont()
        RebuildTickerBitmap()

        ' Keeps the strip from starting to the right of a narrowed canvas; an offset of exactly 0
        ' is also reset to the right edge.
        If _scrollOffset > pnlTickerCanvas.ClientSize.Width OrElse _scrollOffset = 0 Then
            _scrollOffset = pnlTickerCanvas.ClientSize.Width
        End If

        pnlTickerCanvas.Invalidate()
    End Sub

    Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Passes False so the position is kept and work happens only when the signature differs.
        RefreshTickerEntries(False)
    End Sub

    Private Sub ScrollTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Either the user pause or hovering over the canvas freezes the offset, and no repaint is
        ' requested then.
        If Not _isScrolling OrElse _isHoverPaused Then
            Return
        End If

        ' With no measured width there is nothing to wrap against, so this tick tries a full
        ' refresh with a position reset instead of moving.
        If _contentWidth <= 0 Then
            RefreshTickerEntries(True)
            Return
        End If

        ' Moves 2 px per 30 ms tick, about 67 px per second. When the whole strip has left on the
        ' left, the offset advances by one strip plus the 80 px gap, so the second copy takes its
        ' place. For example, with a content width of 500, the offset wraps from -500 to 80.
        _scrollOffset -= 2

        If _scrollOffset <= -_contentWidth Then
            _scrollOffset += _contentWidth + 80
        End If

        pnlTickerCanvas.Invalidate()
    End Sub

    Private Sub RefreshTickerEntries(ByVal resetPosition As Boolean)
        Dim spotCount As Integer
        Dim newEntries As List(Of TickerEntry)
        ' When the owner form is gone, one placeholder entry replaces live data and the count
        ' shown is 0.
        If _ownerForm Is Nothing OrElse _ownerForm.IsDisposed Then
            newEntries = New List(Of TickerEntry)() From {
                New TickerEntry() With {.Text = "Main form not available"}
            }
            spotCount = 0
        Else
            Dim visibleEntries As List(Of TickerEntry) = _ownerForm.GetVisibleTickerEntries()
            spotCount = visibleEntries.Count
            ' An empty result becomes the placeholder entry while spotCount stays 0; otherwise the
            ' owner's list is used as returned.
            newEntries = If(visibleEntries.Count <= 0, New List(Of TickerEntry) From {
                _emptyEntry
            }, visibleEntries)
        End If
        Dim newSignature As String = BuildEntriesSignature(newEntries, spotCount)
        Dim entriesChanged As Boolean = Not String.Equals(_entriesSignature, newSignature, StringComparison.Ordinal)
        _spotCount = spotCount
        ' The title count is refreshed on every call, even when the entries are unchanged and
        ' nothing is redrawn. For example, 3 visible entries show "Spot Ticker (3)".
        lblTitle.Text = $"Spot Ticker ({_spotCount})"
        ' Skips re-measuring and rebuilding when the signature matches and no reset was requested,
        ' which keeps the scroll position steady across polls.
        If Not (entriesChanged OrElse resetPosition) Then
            Return
        End If

        _entries = newEntries
        _entriesSignature = newSignature
        ' Width must be measured before the bitmap is rebuilt, because the bitmap is sized from
        ' _contentWidth. Old hit regions are cleared because they point at the previous entries.
        UpdateTickerMetrics(resetPosition)
        _entryHitRegions.Clear()
        RebuildTickerBitmap()
        pnlTickerCanvas.Invalidate()
    End Sub

    Private Sub UpdateTickerMetrics(ByVal resetPosition As Boolean)
        _contentWidth = MeasureEntriesWidth(_entries)

        ' Resets to the right edge when asked to, or when the current offset would put the strip
        ' fully past the left edge or beyond the right edge for the new width.
        If resetPosition OrElse _scrollOffset <= -_contentWidth OrElse _scrollOffset > pnlTickerCanvas.ClientSize.Width Then
            _scrollOffset = pnlTickerCanvas.ClientSize.Width
        End If
    End Sub

    Private Sub UpdateTickerFont()
        ' The font size is 72% of the drawing height, and both values are clamped to at least 8.
        ' For example, a 30 px canvas gives 30 - 2 - 4 = 24 px and a font size of 17.28 points.
        Dim renderHeight As Integer = Math.Max(8, pnlTickerCanvas.ClientSize.Height - CanvasTopPadding - CanvasBottomPadding)
        Dim desiredSize As Single = Math.Max(8.0F, renderHeight * 0.72F)

        ' Sizes within 0.1 of each other count as equal, so small resizes don't recreate the font
        ' or restart the scroll.
        If _tickerFont IsNot Nothing AndAlso Math.Abs(_tickerFont.Size - desiredSize) < 0.1F Then
            Return
        End If

        If _tickerFont IsNot Nothing Then
            _tickerFont.Dispose()
        End If

        _tickerFont = New Font("Arial", desiredSize, FontStyle.Bold, GraphicsUnit.Point)
        ' A new font changes every text width, so the strip is re-measured with a position reset
        ' and the bitmap is redrawn.
        UpdateTickerMetrics(True)
        RebuildTickerBitmap()
    End Sub

    ''' <summary>
    ''' Sums the entry widths plus one separator between each pair, matching the layout
    ''' RebuildTickerBitmap draws. For example, entries of 100, 120 and 90 px with a 20 px separator
    ''' give 310 + 2 × 20 = 350 px. Null or empty input gives 0.
    ''' </summary>
    Private Function MeasureEntriesWidth(ByVal entries As List(Of TickerEntry)) As Integer
        If entries Is Nothing OrElse entries.Count = 0 Then
            Return 0
        End If

        Dim totalWidth As Integer = 0

        For i As Integer = 0 To entries.Count - 1
            totalWidth += MeasureEntryWidth(entries(i))

            If i < entries.Count - 1 Then
                totalWidth += TextRenderer.MeasureText(_separatorText, _tickerFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width
            End If
        Next

        Return totalWidth
    End Function

    ''' <summary>
    ''' Joins the count with each entry's callsign, country, text and flag pixel size, writing null
    ''' parts as empty or 0; any difference in these causes a rebuild. An empty list yields only the
    ''' count, for example "count:0".
    ''' </summary>
    Private Function BuildEntriesSignature(ByVal entries As List(Of TickerEntry), ByVal spotCount As Integer) As String
        If entries Is Nothing OrElse entries.Count = 0 Then
            Return $"count:{spotCount}"
        End If

        Dim builder As New System.Text.StringBuilder()
        builder.Append("count:")
        builder.Append(spotCount)

        For Each entry As TickerEntry In entries
            builder.Append("|")
            builder.Append(If(entry?.Callsign, ""))
            builder.Append("~")
            builder.Append(If(entry?.Country, ""))
            builder.Append("~")
            builder.Append(If(entry?.Text, ""))
            builder.Append("~")
            builder.Append((entry?.FlagImage?.Width).GetValueOrDefault())
            builder.Append("x")
            builder.Append((entry?.FlagImage?.Height).GetValueOrDefault())
        Next

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Renders the whole strip once into a transparent bitmap and records each entry's offset and
    ''' width, so paints only copy pixels. The old bitmap and layouts are discarded first. With no
    ''' font, no entries or no width, the bitmap stays null.
    ''' </summary>
    Private Sub RebuildTickerBitmap()
        If _tickerBitmap IsNot Nothing Then
            _tickerBitmap.Dispose()
            _tickerBitmap = Nothing
        End If
        _cachedEntryLayouts.Clear()

        If _tickerFont Is Nothing OrElse _entries Is Nothing OrElse _entries.Count = 0 OrElse _contentWidth <= 0 Then
            Return
        End If

        Dim renderHeight As Integer = Math.Max(1, pnlTickerCanvas.ClientSize.Height - CanvasTopPadding - CanvasBottomPadding)
        ' The running x below must add up to this width; it does because MeasureEntryWidth and
        ' this loop use the same measurements.
        Dim renderWidth As Integer = Math.Max(1, _contentWidth)
        Dim separatorWidth As Integer = TextRenderer.MeasureText(_separatorText, _tickerFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width
        Dim runningX As Integer = 0

        _tickerBitmap = New Bitmap(renderWidth, renderHeight)

        Using g As Graphics = Graphics.FromImage(_tickerBitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.Clear(Color.Transparent)

            For i As Integer = 0 To _entries.Count - 1
                Dim entry As TickerEntry = _entries(i)
                Dim entryWidth As Integer = MeasureEntryWidth(entry)
                Dim layout As New TickerEntryRenderLayout() With {
                    .Entry = entry,
                    .OffsetX = runningX,
                    .Width = entryWidth
                }
                _cachedEntryLayouts.Add(layout)

                ' Text is centred vertically in the bitmap: with a 24 px bitmap and a 19 px font
                ' line, the top is (24 - 19) \ 2 = 2. No hit regions are collected here; paint
                ' builds them from the cached layouts.
                DrawEntry(g, entry, runningX, Math.Max(0, renderHeight - _tickerFont.Height) \ 2, False)
                runningX += entryWidth

                If i < _entries.Count - 1 Then
                    TextRenderer.DrawText(g, _separatorText, _tickerFont, New Point(runningX, Math.Max(0, renderHeight - _tickerFont.Height) \ 2), Color.Silver, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                    runningX += separatorWidth
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Must match the advance DrawEntry makes: the flag width plus a 6 px gap when a flag exists,
    ''' then the text width. If the two disagree, the cached layouts and hit regions drift away from
    ''' the drawn text.
    ''' </summary>
    Private Function MeasureEntryWidth(ByVal entry As TickerEntry) As Integer
        Dim width As Integer = 0

        If entry IsNot Nothing AndAlso entry.FlagImage IsNot Nothing Then
            Dim flagSize As Size = GetFlagRenderSize(entry.FlagImage)
            width += flagSize.Width + 6
        End If

        width += TextRenderer.MeasureText(If(entry?.Text, ""), _tickerFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width
        Return width
    End Function

    Private Sub DrawTickerContent(ByVal g As Graphics, ByVal startX As Integer, ByVal topY As Integer, ByVal collectHitRegions As Boolean)
        Dim currentX As Integer = startX

        For i As Integer = 0 To _entries.Count - 1
            currentX = DrawEntry(g, _entries(i), currentX, topY, collectHitRegions)

            If i < _entries.Count - 1 Then
                TextRenderer.DrawText(g, _separatorText, _tickerFont, New Point(currentX, topY), Color.Silver, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
                currentX += TextRenderer.MeasureText(_separatorText, _tickerFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws an optional flag, then the text, starting at startX, and returns the x just after the
    ''' text, which callers use as the next start. The flag is centred on the font's line height.
    ''' When collecting, it records one region covering flag and text, at least 18 px tall, but only
    ''' for entries whose text is not blank.
    ''' </summary>
    Private Function DrawEntry(ByVal g As Graphics, ByVal entry As TickerEntry, ByVal startX As Integer, ByVal topY As Integer, ByVal collectHitRegions As Boolean) As Integer
        Dim currentX As Integer = startX
        Dim hitRegionStartX As Integer = startX

        If entry IsNot Nothing AndAlso entry.FlagImage IsNot Nothing Then
            Dim flagSize As Size = GetFlagRenderSize(entry.FlagImage)
            Dim flagY As Integer = topY + Math.Max(0, (_tickerFont.Height - flagSize.Height) \ 2)
            Dim flagRect As New Rectangle(currentX, flagY, flagSize.Width, flagSize.Height)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.DrawImage(entry.FlagImage, flagRect)
            currentX += flagSize.Width + 6
        End If

        Dim entryText As String = If(entry?.Text, "")
        TextRenderer.DrawText(g, entryText, _tickerFont, New Point(currentX, topY), Color.Gainsboro, TextFormatFlags.NoPrefix Or TextFormatFlags.NoPadding)
        currentX += TextRenderer.MeasureText(entryText, _tickerFont, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding).Width

        If collectHitRegions AndAlso entry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(entryText) Then
            _entryHitRegions.Add(New TickerHitRegion() With {
                .Entry = entry,
                .Bounds = New Rectangle(hitRegionStartX, topY, Math.Max(1, currentX - hitRegionStartX), Math.Max(_tickerFont.Height, 18))
            })
        End If

        Return currentX
    End Function

    ''' <summary>
    ''' The flag height is the font line height, capped by the canvas drawing height and at least 8;
    ''' the width keeps the image's aspect ratio and is at least 8. For example, a 60×40 image with
    ''' a 20 px font line gives 30×20. An image height of zero is treated as 1.
    ''' </summary>
    Private Function GetFlagRenderSize(ByVal flagImage As Image) As Size
        If flagImage Is Nothing Then
            Return Size.Empty
        End If

        Dim canvasRenderHeight As Integer = Math.Max(8, pnlTickerCanvas.ClientSize.Height - CanvasTopPadding - CanvasBottomPadding)
        Dim renderHeight As Integer = Math.Max(8, Math.Min(_tickerFont.Height, canvasRenderHeight))
        Dim aspectRatio As Double = flagImage.Width / CDbl(Math.Max(1, flagImage.Height))
        Dim renderWidth As Integer = Math.Max(8, CInt(renderHeight * aspectRatio))
        Return New Size(renderWidth, renderHeight)
    End Function

    ''' <summary>
    ''' Returns the entry of the first region that contains the point, or Nothing when the point
    ''' falls in a gap or on a separator.
    ''' </summary>
    Private Function HitTestEntry(ByVal location As Point) As TickerEntry
        For Each region As TickerHitRegion In _entryHitRegions
            If region.Bounds.Contains(location) Then
                Return region.Entry
            End If
        Next

        Return Nothing
    End Function

    Private Sub ApplyScrollButtonImage()
        pbScrollToggle.Image = If(_isScrolling, My.Resources.pause_ticker, My.Resources.play_ticker)
    End Sub

    Private Sub ApplyTopMostButtonStyle()
        ' A highlighted back color marks the topmost state; it is applied again after each toggle.
        pbOnTop.BackColor = If(TopMost, Color.FromArgb(70, 130, 180), Color.FromArgb(35, 45, 58))
        pbOnTop.Image = My.Resources.ontop_ticker

    End Sub

    Private Sub ToggleScrolling()
        _isScrolling = Not _isScrolling
        ApplyScrollButtonImage()
        pnlTickerCanvas.Invalidate()
    End Sub

    Private Sub pnlTickerCanvas_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlTickerCanvas.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(pnlTickerCanvas.BackColor)

        Dim renderRect As New Rectangle(CanvasHorizontalPadding, CanvasTopPadding, Math.Max(1, pnlTickerCanvas.ClientSize.Width - (CanvasHorizontalPadding * 2)), Math.Max(1, pnlTickerCanvas.ClientSize.Height - CanvasTopPadding - CanvasBottomPadding))
        ' Hit regions are rebuilt on every paint so they follow the current scroll offset; between
        ' paints they reflect the last drawn position.
        _entryHitRegions.Clear()

        ' A missing bitmap, such as one skipped by an earlier rebuild, is rebuilt lazily here.
        If _tickerBitmap Is Nothing Then
            RebuildTickerBitmap()
        End If

        If _tickerBitmap IsNot Nothing Then
            Dim scrollX As Integer = _scrollOffset
            ' The second copy trails by one strip plus an 80 px gap, the same gap the scroll tick
            ' wraps by, so the loop looks continuous.
            Dim secondCopyX As Integer = _scrollOffset + _contentWidth + 80

            ' The bitmap is drawn at the top padding; its x comes from the offset alone.
            e.Graphics.DrawImageUnscaled(_tickerBitmap, scrollX, renderRect.Top)
            e.Graphics.DrawImageUnscaled(_tickerBitmap, secondCopyX, renderRect.Top)

            For Each layoutItem As TickerEntryRenderLayout In _cachedEntryLayouts
                If layoutItem.Entry IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(layoutItem.Entry.Text) Then
                    ' Each region spans the entry's cached width and the bitmap height, at least
                    ' 18 px. Entries with blank text get no region, so they cannot be clicked.
                    Dim region As New Rectangle(scrollX + layoutItem.OffsetX, renderRect.Top, Math.Max(1, layoutItem.Width), Math.Max(_tickerBitmap.Height, 18))
                    _entryHitRegions.Add(New TickerHitRegion() With {
                        .Entry = layoutItem.Entry,
                        .Bounds = region
                    })

                    Dim secondRegion As New Rectangle(secondCopyX + layoutItem.OffsetX, renderRect.Top, Math.Max(1, layoutItem.Width), Math.Max(_tickerBitmap.Height, 18))
                    _entryHitRegions.Add(New TickerHitRegion() With {
                        .Entry = layoutItem.Entry,
                        .Bounds = secondRegion
                    })
                End If
            Next
        End If

    End Sub

    Private Sub pnlTickerCanvas_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles pnlTickerCanvas.MouseEnter
        ' Hovering pauses the scroll so entries stay under the pointer while the user clicks.
        _isHoverPaused = True
    End Sub

    Private Sub pnlTickerCanvas_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlTickerCanvas.MouseMove
        ' The hand cursor appears only over a hit region from the last paint.
        pnlTickerCanvas.Cursor = If(HitTestEntry(e.Location) IsNot Nothing, Cursors.Hand, Cursors.Default)
    End Sub

    Private Sub pnlTickerCanvas_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles pnlTickerCanvas.MouseLeave
        _isHoverPaused = False
        pnlTickerCanvas.Cursor = Cursors.Default
    End Sub

    Private Sub pnlTickerCanvas_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlTickerCanvas.MouseClick
        ' Only left clicks are reported.
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim entry As TickerEntry = HitTestEntry(e.Location)
        If entry IsNot Nothing Then
            RaiseEvent TickerEntryClicked(entry)
        End If
    End Sub

    Private Sub pnlTickerCanvas_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlTickerCanvas.MouseDoubleClick
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim entry As TickerEntry = HitTestEntry(e.Location)
        If entry IsNot Nothing Then
            RaiseEvent TickerEntryDoubleClicked(entry)
        End If
    End Sub

    Private Sub pbScrollToggle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbScrollToggle.Click
        ToggleScrolling()
    End Sub

    Private Sub pbClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbClose.Click
        Me.Close()
    End Sub

    Private Sub pbOnTop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbOnTop.Click
        ' Flips the window's topmost state and restyles the button to match.
        TopMost = Not TopMost
        ApplyTopMostButtonStyle()
    End Sub

    Private Sub TitleBar_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlTitleBar.MouseDown, lblTitle.MouseDown
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        _dragging = True
        ' Screen coordinates are used so the delta is not affected by the form moving under the
        ' pointer.
        _dragOrigin = Cursor.Position
    End Sub

    Private Sub TitleBar_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlTitleBar.MouseMove, lblTitle.MouseMove
        If Not _dragging Then
            Return
        End If

        Dim currentPosition As Point = Cursor.Position
        Dim offset As Point = New Point(currentPosition.X - _dragOrigin.X, currentPosition.Y - _dragOrigin.Y)
        Location = New Point(Location.X + offset.X, Location.Y + offset.Y)
        ' The origin moves forward on each event, so each step applies only the travel since the
        ' previous event.
        _dragOrigin = currentPosition
    End Sub

    Private Sub TitleBar_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlTitleBar.MouseUp, lblTitle.MouseUp
        _dragging = False
    End Sub

    Private Sub pnlResizeGrip_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlResizeGrip.MouseDown
        If e.Button <> MouseButtons.Left Then
            Return
        End If

        _resizing = True
        _resizeOrigin = Cursor.Position
        _resizeStartSize = Size
    End Sub

    Private Sub pnlResizeGrip_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlResizeGrip.MouseMove
        ' The diagonal resize cursor is set on every move, whether or not a drag is active.
        pnlResizeGrip.Cursor = Cursors.SizeNWSE

        If Not _resizing Then
            Return
        End If

        Dim currentPosition As Point = Cursor.Position
        Dim deltaX As Integer = currentPosition.X - _resizeOrigin.X
        Dim deltaY As Integer = currentPosition.Y - _resizeOrigin.Y
        Dim minSize As Size = MinimumSize
        ' The size is the start size plus the total travel since the press, clamped to
        ' MinimumSize, so the grip cannot shrink the form below that size.
        Dim newWidth As Integer = Math.Max(minSize.Width, _resizeStartSize.Width + deltaX)
        Dim newHeight As Integer = Math.Max(minSize.Height, _resizeStartSize.Height + deltaY)
        Size = New Size(newWidth, newHeight)
    End Sub

    Private Sub pnlResizeGrip_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pnlResizeGrip.MouseUp
        _resizing = False
    End Sub

    Private Sub pnlResizeGrip_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles pnlResizeGrip.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Using pen As New Pen(Color.FromArgb(180, 190, 205), 1.5F)
            Dim gripWidth As Integer = pnlResizeGrip.ClientSize.Width
            Dim gripHeight As Integer = pnlResizeGrip.ClientSize.Height
            ' Three diagonal strokes, each ending 2 px from the bottom and right edges, starting
            ' 8, 12 and 16 px in from the corner.
            e.Graphics.DrawLine(pen, gripWidth - 12, gripHeight - 2, gripWidth - 2, gripHeight - 12)
            e.Graphics.DrawLine(pen, gripWidth - 8, gripHeight - 2, gripWidth - 2, gripHeight - 8)
            e.Graphics.DrawLine(pen, gripWidth - 16, gripHeight - 2, gripWidth - 2, gripHeight - 16)
        End Using
    End Sub

End Class
