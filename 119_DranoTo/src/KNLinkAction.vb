''' <summary> Class representing a KNLinkAction </summary> <remarks></remarks>
Public Class KNLinkAction
    Public LinkTypeID As String
    Public ActionName As String
    Public ClassName As String
    Public DocumentID As String
    Public EventType As String
    Public OriginalType As String

    ''' <summary>
    ''' Copies all six fields one to one in both directions, so a round trip through the service
    ''' object keeps every value.
    ''' </summary>
    Friend Property Stub() As DranoTo.NorteVo.LinkAction
        Get
            Dim objStub As New DranoTo.NorteVo.LinkAction
            With objStub
                .actionName = Me.ActionName
                .className = Me.ClassName
                .documentID = Me.DocumentID
                .eventType = Me.EventType
                .linkTypeID = Me.LinkTypeID
                .originalType = Me.OriginalType
            End With
            Return objStub
        End Get
        Set(ByVal Value As DranoTo.NorteVo.LinkAction)
            With Value
                Me.ActionName = .actionName
                Me.ClassName = .className
                Me.DocumentID = .documentID
                Me.EventType = .eventType
                Me.LinkTypeID = .linkTypeID
                Me.OriginalType = .originalType
            End With
        End Set
    End Property
    Public Sub New()
        ' Defaults to "KNDB0", the same ID a new KNLinkType receives, so an action created without
        ' a type carries that type's default ID.
        Me.LinkTypeID = "KNDB0"
    End Sub
End Class
