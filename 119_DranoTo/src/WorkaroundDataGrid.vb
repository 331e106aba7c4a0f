''' <summary>
''' A DataGrid whose paint pass stops quietly when painting throws IndexOutOfRangeException.
''' </summary>
Public Class WorkaroundDataGrid
    Inherits System.Windows.Forms.DataGrid

    Protected Overrides Sub OnPaint(ByVal pe As System.Windows.Forms.PaintEventArgs)
        Try
            MyBase.OnPaint(pe)
        Catch ex As System.IndexOutOfRangeException
            ' Do nothing
        End Try
    End Sub

End Class
