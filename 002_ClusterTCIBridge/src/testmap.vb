''' <summary>
''' Form sized to the map at native size. Each paint draws the map and then the night overlay for
''' the current UTC time.
''' </summary>
Public Class testmap
    Private mapImage As Image = My.Resources.map_topo
    Private overlay As NiteOverlay

    ' Konstruktor
    Public Sub New()

        ' Initialisiere die Komponenten des Formulars
        InitializeComponent()
    End Sub

    ' Ereignisbehandlung für das Laden des Formulars
    Private Sub testmap_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Setze die Formularabmessungen auf die Karte
        Me.ClientSize = New Size(mapImage.Width, mapImage.Height)

        ' Initial-Overlay erzeugen
        overlay = New NiteOverlay(mapImage.Width, mapImage.Height)
    End Sub


    ' Methode zum Zeichnen der Nachtüberlagerung
    Private Sub testmap_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint

        ' Zeichne das Kartenbild
        e.Graphics.DrawImage(mapImage, 0, 0, mapImage.Width, mapImage.Height)

        ' Zeichne den Overlay
        Dim utcNow As DateTime = DateTime.UtcNow
        ' Time is read on every paint, so the shading moves only when the form repaints.
        overlay.DrawNightOverlay(e.Graphics, utcNow)
    End Sub
End Class
