''' <summary>
''' Pairs an identifier with the identifier it is mapped to.
''' </summary>
Public Class KNIDMap
	Public ID As String
	Public MappedID As String
End Class
