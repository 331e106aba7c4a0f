''' <summary> Class representing a KNLinkTypeAttribute </summary> <remarks></remarks>
<CLSCompliantAttribute(True)> _
Public Class KNLinkTypeAttribute
    Public AttributeId As String
    Public AttributeValue As String
    Public LinkTypeId As String

    ''' <summary>
    ''' Copies the three fields one to one in both directions.
    ''' </summary>
    Friend Property Stub() As DranoTo.NorteVo.LinkTypeAttribute
        Get
            Dim objStub As New DranoTo.NorteVo.LinkTypeAttribute
            With objStub
                .attributeId = Me.AttributeId
                .attributeValue = Me.AttributeValue
                .linkTypeId = Me.LinkTypeId
            End With
            Return objStub
        End Get
        Set(ByVal Value As DranoTo.NorteVo.LinkTypeAttribute)
            With Value
                Me.AttributeId = .attributeId
                Me.AttributeValue = .attributeValue
                Me.LinkTypeId = .linkTypeId
            End With
        End Set
    End Property
    ''' <summary>
    ''' Returns AttributeValue, so displays show the value rather than the attribute or link type
    ''' ID.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        ToString = AttributeValue
    End Function
    Public Sub New()
    End Sub

End Class
