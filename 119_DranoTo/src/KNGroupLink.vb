''' <summary>
''' Holds the links inside a group as items in two direction lists, from-to and to-from. Each item
''' carries endpoint names, a link type, opaque tags and a status that starts as None. Status folds
''' both lists into one value: any item whose status is not None makes the whole group Broken, so
''' Error and Warning items are also reported as Broken. KNLink reads each item's Tag as a KNLink
''' when it works out a group's direction.
''' </summary>
Public Class KNGroupLink
    Public Class KNGroupLinkItem
        Public FromName As String
        Public ToName As String
        Public LinkType As KNLinkType
        Public Status As LinkItemStatus
        Public FromTag As Object
        Public ToTag As Object
        Public Tag As Object
        Public Sub New(ByVal in_fromName As String, ByVal in_toName As String, ByVal in_fromTag As Object, ByVal in_toTag As Object, ByVal in_tag As Object, ByVal in_linkType As KNLinkType)
            FromName = in_fromName
            ToName = in_toName
            FromTag = in_fromTag
            ToTag = in_toTag
            Tag = in_tag
            LinkType = in_linkType
            Status = LinkItemStatus.None
        End Sub

        ''' <summary>
        ''' The copy shares the tag objects and the link type with the original, and its Status is
        ''' reset to None by the constructor instead of being copied.
        ''' </summary>
        Public Function Clone() As KNGroupLink.KNGroupLinkItem
            Dim item As New KNGroupLink.KNGroupLinkItem(Me.FromName, Me.ToName, Me.FromTag, Me.ToTag, Me.Tag, Me.LinkType)
            Return item
        End Function
    End Class

    Public Enum LinkItemStatus
        None = 1
        Broken = 2
        ErrorLink = 3
        WarningLink = 4
    End Enum

    ''' <summary>
    ''' Items in ToFromLinks point opposite to the group; KNLink.GroupLinkDirection reverses their
    ''' direction before combining it with the FromToLinks items.
    ''' </summary>
    Public FromToLinks As ArrayList
    Public ToFromLinks As ArrayList

    Public Sub New()
        FromToLinks = New ArrayList
        ToFromLinks = New ArrayList
    End Sub

    Public Function Status() As LinkItemStatus
        Dim gli As KNGroupLink.KNGroupLinkItem
        For Each gli In FromToLinks
            If gli.Status <> LinkItemStatus.None Then
                Status = LinkItemStatus.Broken
                Exit Function
            End If
        Next

        For Each gli In ToFromLinks
            If gli.Status <> LinkItemStatus.None Then
                Status = LinkItemStatus.Broken
                Exit Function
            End If
        Next
        Status = LinkItemStatus.None
    End Function
End Class
