Imports System.Drawing.Drawing2D

''' <summary>
''' Form hosting a PictureBox sized to the map. Zoom and pan come from GlobaleMatrix, applied while
''' painting, rather than from resizing or moving the control.
''' </summary>
Public Class Test
    Private isDragging As Boolean = False
    Private dragStartPoint As Point
    Private GlobaleMatrix As New Matrix()

    Private imageZoomFactor As Double = 1
    Private pbMap As PictureBox


    Public Sub New()

        ' Initialisiere die Komponenten des Formulars
        InitializeComponent()

        ' Setzen der Formulareigenschaften
        Me.Text = "Matrix-Based Zoom and Pan"
        Me.Size = New Size(800, 600)

        pbMap = New PictureBox() With {
            .Image = My.Resources.map_darkblue,
            .SizeMode = PictureBoxSizeMode.Normal,
            .Dock = DockStyle.None
        }
        ' The control stays at the image's native size, so whatever the matrix pushes past its
        ' bounds is clipped.
        pbMap.Size = pbMap.Image.Size

        ' Position the PictureBox initially at the center
        pbMap.Location = New Point(CInt((Me.ClientSize.Width - pbMap.Width) / 2), CInt((Me.ClientSize.Height - pbMap.Height) / 2))

        Me.Controls.Add(pbMap)

        ' Füge die Ereignishandler hinzu für pbMap
        AddHandler pbMap.Paint, AddressOf pbMap_Paint
        AddHandler pbMap.MouseDown, AddressOf pbMap_MouseDown
        AddHandler pbMap.MouseUp, AddressOf pbMap_MouseUp
        AddHandler pbMap.MouseMove, AddressOf pbMap_MouseMove
        ' The wheel handler is attached to the form, so e.X and e.Y arrive in form client
        ' coordinates, not PictureBox coordinates.
        AddHandler MyBase.MouseWheel, AddressOf Map_MouseWheel

    End Sub

    Private Sub pbMap_Paint(sender As Object, e As PaintEventArgs)
        If pbMap.Image IsNot Nothing Then
            e.Graphics.Clear(pbMap.BackColor)
            ' Apply the transformation matrix to draw the image
            Try
                ' If assigning the transform throws, the matrix falls back to identity and the
                ' image is drawn unzoomed and unpanned instead of the paint failing.
                e.Graphics.Transform = GlobaleMatrix
            Catch ex As InvalidOperationException
                GlobaleMatrix.Reset()  ' Reset the matrix to its initial state
                e.Graphics.Transform = GlobaleMatrix  ' Retry applying the reset matrix
            End Try

            ' Draw the image with the current transformation
            e.Graphics.DrawImage(pbMap.Image, New Rectangle(0, 0, pbMap.Image.Width, pbMap.Image.Height))
        End If
    End Sub

    Private Sub pbMap_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            isDragging = True
            dragStartPoint = e.Location
            pbMap.Cursor = Cursors.Hand
        End If
    End Sub

    Private Sub pbMap_MouseUp(sender As Object, e As MouseEventArgs)
        isDragging = False
        pbMap.Cursor = Cursors.Default
    End Sub

    Private Sub pbMap_MouseMove(sender As Object, e As MouseEventArgs)
        If isDragging Then
            Dim diffX As Integer = e.X - dragStartPoint.X
            Dim diffY As Integer = e.Y - dragStartPoint.Y
            ' Append applies the shift after the existing scale, so it stays in screen pixels and
            ' the map follows the cursor.
            GlobaleMatrix.Translate(CSng(diffX), CSng(diffY), MatrixOrder.Append)
            ' Each move then adds only the step since the previous event, not the distance since
            ' the mouse went down.
            dragStartPoint = e.Location
            pbMap.Invalidate()
        End If
    End Sub

    Private Sub Map_MouseWheel(sender As Object, e As MouseEventArgs)
        Const ZOOM_STEP As Double = 0.1
        Const MIN_ZOOM As Double = 1
        Const MAX_ZOOM As Double = 5

        ' Berechne den Relativen Zoom
        Dim previousZoomFactor As Double = imageZoomFactor
        ' Berechne den neuen Zoom-Faktor
        If e.Delta > 0 AndAlso (imageZoomFactor < MAX_ZOOM) Then
            ' Zoom-in is allowed while the factor is below 5, and zoom-out only if the result
            ' stays at least 1. Ten notches up from 1 give about 2.
            imageZoomFactor += ZOOM_STEP
        ElseIf e.Delta < 0 AndAlso (imageZoomFactor - ZOOM_STEP >= MIN_ZOOM) Then
            imageZoomFactor -= ZOOM_STEP
        End If

        ' Berechnung der relativen Mausposition zur PictureBox
        Dim xRelative As Double = (e.X - pbMap.Left) / pbMap.Width
        Dim yRelative As Double = (e.Y - pbMap.Top) / pbMap.Height

        ' Anpassen der Matrix für das Zoomen
        Dim px As Single = CSng(xRelative * pbMap.Width)
        Dim py As Single = CSng(yRelative * pbMap.Height)
        Dim scaleStep As Single = CSng(imageZoomFactor / previousZoomFactor)
        ' Each wheel step scales about the cursor and keeps any pan made by dragging.
        GlobaleMatrix.Translate(-px, -py, MatrixOrder.Append)
        GlobaleMatrix.Scale(scaleStep, scaleStep, MatrixOrder.Append)
        GlobaleMatrix.Translate(px, py, MatrixOrder.Append)

        ' Neu Zeichnen der PictureBox mit den neuen Parametern
        pbMap.Invalidate()

    End Sub

End Class
