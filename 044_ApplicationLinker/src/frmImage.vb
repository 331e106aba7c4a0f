''' <summary>
''' Class whose constructor only calls InitializeComponent to build its components.
''' </summary>
Public Class frmImage

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
