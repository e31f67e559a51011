''' <summary>
''' Dialog shown for the free version; it only builds its designer-defined controls.
''' </summary>
Public Class FreeVersionDialog

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
