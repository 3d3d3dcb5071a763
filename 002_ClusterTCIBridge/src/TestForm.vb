Imports System.Drawing.Drawing2D

''' <summary>
''' Form that paints the map itself at imageLocation, scaled by zoomFactor. Its client area is held
''' to the image's aspect ratio, and panning works only above the fit zoom.
''' </summary>
Public Class TestForm
    Private isDragging As Boolean = False
    Private dragStartPoint As Point
    Private imageLocation As Point
    Private image As Image = My.Resources.map_marble
    Private zoomFactor As Double = 1.0 ' Startwert für das Zoomfaktor
    ' Neue Variable für die Mindestzoomstufe
    Private minZoomFactor As Double
    Private originalImageSize As Size
    Private adjustingSize As Boolean = False
    Private targetWidth As Integer
    Private targetHeight As Integer

    Public Sub New()
        InitializeComponent()
        ' Paint clears to black and redraws every time; double buffering keeps this from
        ' flickering.
        Me.DoubleBuffered = True
        AddHandler Me.Paint, AddressOf Form_Paint
        AddHandler Me.MouseDown, AddressOf Form_MouseDown
        AddHandler Me.MouseMove, AddressOf Form_MouseMove
        AddHandler Me.MouseUp, AddressOf Form_MouseUp
        AddHandler Me.MouseWheel, AddressOf Form_MouseWheel
        AddHandler Me.Load, AddressOf TestForm_Load
        AddHandler Me.Resize, AddressOf Form_Resize

        ' Speichern Sie die Originalgröße des Bildes
        originalImageSize = image.Size

    End Sub

    Private Sub TestForm_Load(sender As Object, e As EventArgs)
        ' Positioniere das Bild in der oberen linken Ecke und stele die Formulargröße entsprechend der Seitenverhältnisse ein
        PositionImageTopLeftAndResizeForm()
        Me.Invalidate() ' Grafik neu zeichnen
    End Sub
    Private Sub PositionImageTopLeftAndResizeForm()
        ' Setze den Standortpunkt des Bildes auf die obere linke Ecke
        imageLocation = New Point(0, 0)
        ' Berechne das Seitenverhältnis des Bildes
        Dim imageAspectRatio As Double = originalImageSize.Width / originalImageSize.Height
        ' Setze die Größe des Formulars entsprechend dem Seitenverhältnis des Bildes
        Me.ClientSize = New Size(CInt(Me.ClientSize.Height * imageAspectRatio), Me.ClientSize.Height)
        ' Passe den Zoom-Faktor an, um das Bild proportional zu skalieren
        zoomFactor = Me.ClientSize.Height / originalImageSize.Height
        ' Setze die Mindestzoomstufe auf den anfänglichen Zoom-Faktor
        minZoomFactor = zoomFactor

    End Sub

    Private Sub Form_Resize(sender As Object, e As EventArgs)
        If Not adjustingSize Then
            ' Setting ClientSize below raises Resize again. The flag turns that nested call into a
            ' no-op, and Finally clears it even on error.
            adjustingSize = True
            Try
                ' Berechne das Seitenverhältnis des Bildes
                Dim imageAspectRatio As Double = originalImageSize.Width / originalImageSize.Height
                ' Berechne das Seitenverhältnis des Formulars
                Dim formAspectRatio As Double = Me.ClientSize.Width / Me.ClientSize.Height

                ' Überprüfe, ob das Formular breiter als das Bild ist
                If formAspectRatio > imageAspectRatio Then
                    ' Passe die Breite des Formulars an, um das Seitenverhältnis zu erhalten
                    Me.ClientSize = New Size(CInt(Me.ClientSize.Height * imageAspectRatio), Me.ClientSize.Height)
                Else
                    ' Passe die Höhe des Formulars an, um das Seitenverhältnis zu erhalten
                    Me.ClientSize = New Size(Me.ClientSize.Width, CInt(Me.ClientSize.Width / imageAspectRatio))
                End If

                ' Passe den Zoom-Faktor an, um das Bild proportional zu skalieren
                AdjustZoomFactorToFormHeight()
                ' Setze die Mindestzoomstufe auf den passenden Zoom-Faktor
                minZoomFactor = zoomFactor

                ' Zentriere oder richte das Bild in den Formularabmessungen aus
                CenterOrAlignImage()

                ' Zeichne die Grafik neu
                Me.Invalidate()
            Finally
                adjustingSize = False
            End Try
        End If

    End Sub
    Private Sub AdjustZoomFactorToFormHeight()
        ' Berechne den neuen Zoom-Faktor, um die Höhe des Bildes an die Höhe des Formulars anzupassen
        zoomFactor = Me.ClientSize.Height / originalImageSize.Height
    End Sub

    Private Sub CenterOrAlignImage()
        ' Berechne die neuen Abmessungen des Bildes unter Verwendung des aktuellen Zoom-Faktors
        Dim zoomedImageWidth As Integer = CInt(originalImageSize.Width * zoomFactor)
        Dim zoomedImageHeight As Integer = CInt(originalImageSize.Height * zoomFactor)

        ' Überprüfe, ob das Bild kleiner als die Formularabmessungen ist
        If (zoomedImageWidth <= Me.ClientSize.Width) AndAlso (zoomedImageHeight <= Me.ClientSize.Height) Then
            ' Wenn das Bild kleiner als die Formularabmessungen ist, setzen Sie den Standortpunkt des Bildes auf die obere linke Ecke
            imageLocation = New Point(0, 0)
        Else
            ' Sonst zentriere das Bild wie zuvor
            imageLocation = New Point((Me.ClientSize.Width - zoomedImageWidth) \ 2,
                                  (Me.ClientSize.Height - zoomedImageHeight) \ 2)
        End If
    End Sub

    Private Sub Form_Paint(sender As Object, e As PaintEventArgs)
        ' Berechne die neuen Abmessungen des Bildes unter Verwendung des aktuellen Zoom-Faktors
        Dim zoomedImageWidth As Integer = CInt(originalImageSize.Width * zoomFactor)
        Dim zoomedImageHeight As Integer = CInt(originalImageSize.Height * zoomFactor)

        e.Graphics.Clear(Color.Black)
        ' Zeichne das Bild mit den neuen Abmessungen und dem aktuellen Standortpunkt auf das Formular
        e.Graphics.DrawImage(image, New Rectangle(imageLocation.X, imageLocation.Y, zoomedImageWidth, zoomedImageHeight))
    End Sub

    Private Sub Form_MouseDown(sender As Object, e As MouseEventArgs)
        ' Überprüfe, ob die linke Maustaste gedrückt und das Bild vergrößert wurde
        If e.Button = MouseButtons.Left AndAlso zoomFactor > minZoomFactor Then
            isDragging = True
            dragStartPoint = e.Location
        End If
    End Sub

    Private Sub Form_MouseMove(sender As Object, e As MouseEventArgs)
        ' Überprüfe, ob das Bild vergrößert wurde und das Bild gezogen wird
        If isDragging AndAlso zoomFactor > minZoomFactor Then
            Dim deltaX As Integer = e.X - dragStartPoint.X
            Dim deltaY As Integer = e.Y - dragStartPoint.Y
            ' Offset changes the Point in place only because imageLocation is a field. If it were
            ' a property, Offset would change a copy.
            imageLocation.Offset(deltaX, deltaY)
            Me.Invalidate()

            ' Startpunkt des Ziehens aktualisieren
            dragStartPoint = e.Location
        End If
    End Sub

    Private Sub Form_MouseUp(sender As Object, e As MouseEventArgs)
        ' Only a left release ends the drag, matching the left-only start.
        If e.Button = MouseButtons.Left Then
            isDragging = False
        End If
    End Sub

    Private Sub Form_MouseWheel(sender As Object, e As MouseEventArgs)
        ' Anzahl der Schritte anpassen
        Dim zoomStep As Double = 0.1

        ' Neuen Zoomfaktor berechnen
        Dim oldZoomFactor As Double = zoomFactor
        Dim newZoomFactor As Double

        ' Zoom-in has no upper bound here. A zero Delta takes the zoom-out path, and any step
        ' below the minimum snaps to it.
        If e.Delta > 0 Then
            ' Zoomfaktor erhöhen
            newZoomFactor = zoomFactor + zoomStep
        ElseIf (zoomFactor - zoomStep) >= minZoomFactor Then
            ' Zoomfaktor verringern, aber nicht über das Startbild hinaus
            newZoomFactor = zoomFactor - zoomStep
        Else
            newZoomFactor = minZoomFactor
        End If

        ' Überprüfen, ob das Bild auf die Ausgangsgröße reduziert werden soll
        If newZoomFactor = minZoomFactor Then
            ' Bild auf die Standardgröße setzen und in die obere linke Ecke verschieben
            zoomFactor = minZoomFactor
            imageLocation = New Point(0, 0)

            ' Zielbreite und -höhe des Bildes auf die Formulargröße setzen
            targetWidth = Me.ClientSize.Width
            targetHeight = Me.ClientSize.Height

            Me.Invalidate() ' Neu zeichnen
            Return
        Else
            ' Neuen Zoomfaktor zuweisen
            zoomFactor = newZoomFactor
        End If

        ' Berechne die neuen Ziel-Abmessungen des Bildes, um das Seitenverhältnis beizubehalten
        targetWidth = CInt(originalImageSize.Width * zoomFactor)
        targetHeight = CInt(originalImageSize.Height * zoomFactor)

        ' Neue Bildposition berechnen, um den Mauszeiger als Zoompunkt zu verwenden
        Dim relX As Double = CDbl(e.X - imageLocation.X) / (originalImageSize.Width * oldZoomFactor)
        Dim relY As Double = CDbl(e.Y - imageLocation.Y) / (originalImageSize.Height * oldZoomFactor)

        imageLocation.X = e.X - CInt(relX * targetWidth)
        imageLocation.Y = e.Y - CInt(relY * targetHeight)

        Me.Invalidate() ' Neu zeichnen
    End Sub

End Class
