''' <summary>
''' Represents a directed link between two node IDs in a design map, with an optional link type,
''' custom status strings and a free-form Tag. Stub converts the link to and from the service object
''' and resolves the link type through the global link type registry. When Tag holds a KNGroupLink,
''' the link stands for a bundle of links, and GroupLinkDirection combines its members' directions
''' recursively. The KNTagInterface members pass each call on to Tag when Tag implements that
''' interface, and fall back to defaults otherwise; a new link gets a clone of DefaultTagInfo as its
''' Tag when that object is a KNTagInterface2.
''' </summary>
<CLSCompliantAttribute(True)> _
Public Class KNLink
    Implements KNTagInterface

    Public Enum GROUP_LINK_DIRECTION
        SameDirection = 1
        ReverseDirection
        BiDirection
    End Enum

    Public FromNodeID As String
    Public ToNodeID As String
    Public DesignMapID As String
    Public Status As String
    Private m_linkType As KNLinkType
    Public CustomStatuses As New ArrayList
    Public Tag As Object
    Public SubLinks As ArrayList = Nothing
    Public InsertTime As DateTime

    ''' <summary>
    ''' Shared by every instance; the constructor reads it, so setting it affects only links created
    ''' afterwards.
    ''' </summary>
    Public Shared DefaultTagInfo As KNTagInterface = Nothing

    Private m_attributesOutOfDate As Boolean = False
    Public ReadOnly Property IsAttrsOutOfDate() As Boolean
        Get
            Return m_attributesOutOfDate
        End Get
    End Property
    ''' <summary>
    ''' Recomputes the out-of-date flag. The flag is set when custom statuses exist but there is no
    ''' link type, or when any status is missing from the link type's CustomStatuses. Example:
    ''' statuses "A" and "B" with a type listing only "A" gives True. An empty status list always
    ''' gives False.
    ''' </summary>
    Public Sub AttributesUpdated()
        m_attributesOutOfDate = False
        If CustomStatuses.Count <> 0 Then
            If m_linkType Is Nothing Then
                If 0 < CustomStatuses.Count Then
                    m_attributesOutOfDate = True
                    Exit Sub
                End If
            Else
                Dim theStatus As String
                For Each theStatus In CustomStatuses
                    If Not m_linkType.CustomStatuses.Contains(theStatus) Then
                        m_attributesOutOfDate = True
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub

    Friend Property Stub() As DranoTo.NorteVo.DesignMapLink
        Get
            ' The getter carries no CustomStatuses, Tag or InsertTime, and it leaves linkType
            ' unset when there is no link type.
            Dim objStub As New DranoTo.NorteVo.DesignMapLink
            With objStub
                .status = Me.Status
                .designMapID = Me.DesignMapID
                .fromNodeID = Me.FromNodeID
                If Me.LinkType IsNot Nothing Then
                    .linkType = Me.LinkType.Stub
                End If
                .toNodeID = Me.ToNodeID
            End With
            Return objStub
        End Get
        Set(ByVal Value As DranoTo.NorteVo.DesignMapLink)
            With Value
                Me.Status = .status
                Me.DesignMapID = .designMapID
                Me.FromNodeID = .fromNodeID
                If .linkType IsNot Nothing Then
                    ' The type is looked up by ID in the global registry, so the link shares the
                    ' registry's instance; when the stub has no linkType, the current type is
                    ' kept.
                    Me.m_linkType = Startup.g_linkTypes().GetLinkTypeByID(.linkType.ID)
                End If
                Me.ToNodeID = .toNodeID
            End With
        End Set
    End Property
    Public Property LinkType() As KNLinkType
        Get
            LinkType = m_linkType
        End Get
        Set(ByVal Value As KNLinkType)
            m_linkType = Value
        End Set
    End Property

    ''' <summary>
    ''' The constructor may already have set Tag from DefaultTagInfo, and the .Tag assignment below
    ''' replaces it with the same object this link holds. CustomStatuses becomes a new list of the
    ''' same strings. DesignMapID and SubLinks are not copied.
    ''' </summary>
    Public Function Clone() As DranoTo.KNLink
        Dim newLink As New KNLink
        With newLink
            .FromNodeID = Me.FromNodeID
            .ToNodeID = Me.ToNodeID
            .LinkType = Me.LinkType
            .Status = Me.Status
            .InsertTime = Me.InsertTime
            .Tag = Me.Tag
            Dim link As String
            For Each link In Me.CustomStatuses
                .CustomStatuses.Add(link)
            Next
            .m_attributesOutOfDate = Me.m_attributesOutOfDate
        End With
        Return newLink
    End Function

    ' for merge design map
    Friend Function CreateTestLink() As KNLink
        Dim result As New KNLink
        result.FromNodeID = Me.FromNodeID
        result.ToNodeID = Me.ToNodeID
        result.LinkType = Me.LinkType
        Return result
    End Function

    Public Function IsGroupLink() As Boolean
        Return (TypeOf Me.Tag Is KNGroupLink)
    End Function

    ''' <summary>
    ''' Returns SameDirection for a link that is not a group or a group with no items. Otherwise
    ''' each item's direction is its own link's direction, or Same when its Tag is Nothing, and any
    ''' disagreement between items gives BiDirection. Example: one from-to item and one to-from
    ''' item, both plain links, give Same and Reverse, so the result is BiDirection.
    ''' </summary>
    Public Function GroupLinkDirection() As GROUP_LINK_DIRECTION
        GroupLinkDirection = GROUP_LINK_DIRECTION.SameDirection
        If Me.IsGroupLink Then
            Dim groups As KNGroupLink = CType(Me.Tag, KNGroupLink)

            Dim bFirst As Boolean = True
            Dim gt As KNGroupLink.KNGroupLinkItem
            For Each gt In groups.FromToLinks
                ' initial
                Dim direction As GROUP_LINK_DIRECTION
                If gt.Tag Is Nothing Then
                    direction = GROUP_LINK_DIRECTION.SameDirection
                Else
                    ' This recursion lets nested groups report their combined direction; a Tag
                    ' that is not a KNLink throws here.
                    direction = CType(gt.Tag, KNLink).GroupLinkDirection()
                End If

                ' sum up
                If Not bFirst Then
                    If GroupLinkDirection <> direction Then
                        GroupLinkDirection = GROUP_LINK_DIRECTION.BiDirection
                    End If
                Else
                    GroupLinkDirection = direction
                    bFirst = False
                End If
            Next

            For Each gt In groups.ToFromLinks
                ' initial
                Dim direction As GROUP_LINK_DIRECTION
                If gt.Tag Is Nothing Then
                    direction = GROUP_LINK_DIRECTION.SameDirection
                Else
                    direction = CType(gt.Tag, KNLink).GroupLinkDirection()
                End If
                ' Mirrors the direction of to-from items: Same and Reverse swap, and BiDirection
                ' stays as it is.
                If direction = GROUP_LINK_DIRECTION.SameDirection Then
                    direction = GROUP_LINK_DIRECTION.ReverseDirection
                ElseIf direction = GROUP_LINK_DIRECTION.ReverseDirection Then
                    direction = GROUP_LINK_DIRECTION.SameDirection
                End If

                ' sum up
                If Not bFirst Then
                    If GroupLinkDirection <> direction Then
                        GroupLinkDirection = GROUP_LINK_DIRECTION.BiDirection
                    End If
                Else
                    GroupLinkDirection = direction
                    bFirst = False
                End If
            Next

        End If
    End Function

#Region "KNTagInterface"
    Public Function CustomCommands() As System.Collections.ArrayList Implements KNTagInterface.CustomCommands
        Try
            ' CType yields Nothing for a Nothing Tag and throws for a Tag without the interface;
            ' both cases end in the empty list below.
            Dim tagHandler As KNTagInterface = CType(Me.Tag, KNTagInterface)
            If tagHandler IsNot Nothing Then
                CustomCommands = tagHandler.CustomCommands
                Exit Function
            End If
        Catch ex As Exception
        End Try
        CustomCommands = New ArrayList
    End Function

    Public Sub DoCommand(ByVal in_command As String) Implements KNTagInterface.DoCommand
        Try
            Dim tagHandler As KNTagInterface = CType(Me.Tag, KNTagInterface)
            If tagHandler IsNot Nothing Then
                ' Exceptions from the handler are swallowed too, so the caller gets no sign of
                ' failure.
                tagHandler.DoCommand(in_command)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Function TagInfo() As String Implements KNTagInterface.TagInfo
        Try
            Dim tagHandler As KNTagInterface = CType(Me.Tag, KNTagInterface)
            If tagHandler IsNot Nothing Then
                TagInfo = tagHandler.TagInfo
                Exit Function
            End If
        Catch ex As Exception

        End Try
        TagInfo = ""
    End Function

    Public Sub OnDoubleClick() Implements KNTagInterface.OnDoubleClick
        Try
            Dim tagHandler As KNTagInterface = CType(Me.Tag, KNTagInterface)
            If tagHandler IsNot Nothing Then
                tagHandler.OnDoubleClick()
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

    Public Sub New()
        If DefaultTagInfo IsNot Nothing Then
            If TypeOf DefaultTagInfo Is KNTagInterface2 Then
                ' Each link gets its own clone, and its Reference is pointed back at this link so
                ' the tag can reach its owner.
                Me.Tag = CType(DefaultTagInfo, KNTagInterface2).Clone()
                CType(Me.Tag, KNTagInterface2).Reference = Me
            End If
        End If
    End Sub

End Class
