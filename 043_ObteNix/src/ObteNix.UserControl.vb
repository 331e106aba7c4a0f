Imports ObteNix.Commons

Partial Public Class ObteNix
    Inherits System.Windows.Forms.UserControl

#Region " EVENTS "

    'Raised when user select to change Select mode
    ' --- Raised before show property page ---


    ' --- Raised when user click on blocks or links ---

    ' --- Raised when user db-click on blocks or links ---

#End Region

End Class
