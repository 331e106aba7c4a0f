''' <summary> Class representing a KNLinkType </summary> <remarks></remarks>
<CLSCompliantAttribute(True)> _
Public Class KNLinkType

    Public ID As String
    Public Name As String
    Public CriticalPath As Boolean
    Public TransferParameter As Boolean
    Public AffectAsDirection As Boolean
    Public CustomStatuses As New ArrayList
    Public IsForViewerOnly As Boolean = False

    ''' <summary>
    ''' CustomStatuses and IsForViewerOnly are not carried in either direction; the setter leaves
    ''' their current values in place.
    ''' </summary>
    Friend Property Stub() As DranoTo.NorteVo.DesignMapLinkType
        Get
            Dim objStub As New DranoTo.NorteVo.DesignMapLinkType
            With objStub
                .ID = Me.ID
                .affectAsDirection = Me.AffectAsDirection
                .criticalPath = Me.CriticalPath
                .name = Me.Name
                .transferParameter = Me.TransferParameter
            End With
            Return objStub
        End Get
        Set(ByVal Value As DranoTo.NorteVo.DesignMapLinkType)
            With Value
                Me.ID = .ID
                Me.AffectAsDirection = .affectAsDirection
                Me.CriticalPath = .criticalPath
                Me.Name = .name
                Me.TransferParameter = .transferParameter
            End With
        End Set
    End Property

    ''' <summary>
    ''' Delegates to the global action registry, keyed by this link type instance and the event
    ''' type; AddAction registers through the same registry.
    ''' </summary>
    Public Function GetActions(ByVal in_eventType As String) As ArrayList
        GetActions = g_system.GetActions().GetActionsForLink(Me, in_eventType)
    End Function

    Friend Sub AddAction(ByVal in_eventType As String, ByVal in_action As Action)
        g_system.GetActions().AddActionForLink(Me, in_eventType, in_action)
    End Sub
    ''' <summary>
    ''' Returns Name, so lists and combo boxes show the type's name.
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        ToString = Name
    End Function

    Public Sub New()
        ' Every new type starts with ID "KNDB0" until Stub or a caller overwrites it.
        ID = "KNDB0"
    End Sub

End Class
