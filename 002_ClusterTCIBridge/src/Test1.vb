''' <summary>
''' Constructs the class only by calling InitializeComponent, adding no further setup.
''' </summary>
Friend Class test1
    Sub new()
        InitializeComponent()


    End Sub

End Class
