''' <summary>
''' Plain name/value pair; KNProperties.PropertyCollection returns its entries as instances of it.
''' </summary>
Public Class KNNameValue
    Public Name As String
    Public Value As String

    Public Sub New()
        ' Nothing.
    End Sub

    Public Sub New(ByVal in_name As String, ByVal in_value As String)
        Name = in_name
        Value = in_value
    End Sub
End Class
