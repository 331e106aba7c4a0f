' Wraps the design map behind a component node and keeps edits to that map in step with the node's
' revision. SetNode or Refresh finds the map by reading the node's "ComponentID" parameter, where
' "KNDB0" means no component, and then loads it through g_client. Each edit API first calls
' SafeToEdit to compare the local revision with the server's revision. It then changes the map,
' commits it, stamps the node's display text with a localized message and the time of day, and
' creates a new node version. The resulting revision is copied back to m_node so that the next
' SafeToEdit check passes. Disposing the component disposes the loaded map.
Imports System
<System.CLSCompliant(True)>
Public Class KNComponent
    Implements IDisposable

    Private m_designMap As KNDesignMap
    Private m_associatedDM As KNDesignMap
    Private m_node As KNDesignMapNode
    Private m_needSave As Boolean = False

#Region "Properties"
    Public ReadOnly Property ID() As String
        Get
            Return m_node.ID
        End Get
    End Property
    Public ReadOnly Property NeedSave() As Boolean
        Get
            Return m_needSave
        End Get
    End Property
    Public ReadOnly Property Editor() As String
        Get
            Return ""
        End Get
    End Property

    Public Property AssociatedDesignMap() As KNDesignMap
        Get
            Return m_associatedDM
        End Get
        Set(ByVal value As KNDesignMap)
            m_associatedDM = value
        End Set
    End Property
#End Region

    Public Function GetDesignMap() As KNDesignMap
        Return m_designMap
    End Function
    Public Sub Refresh()
        'not give a design map, so just get it
        If m_designMap Is Nothing = True And m_node Is Nothing = False Then
            Dim l_componentID As String = "KNDB0"
            Dim l_node As KNNode = m_node.KNNode
            ' If more than one parameter is named "ComponentID", the last one wins. If none is
            ' found, the sentinel stays in place and no map is loaded.
            For Each l_paramter As KNParameter In l_node.Parameters
                If l_paramter.Name = "ComponentID" Then
                    l_componentID = l_paramter.Value
                End If
            Next

            If l_componentID <> "KNDB0" Then
                m_designMap = g_client.GetComponent(l_componentID)
                FillinDesignMap()
            End If
        End If
    End Sub
    Public Sub SetNode(ByVal in_node As KNDesignMapNode, ByVal in_associatedDM As KNDesignMap)
        'not give a design map, so just get it
        m_designMap = Nothing
        m_associatedDM = in_associatedDM
        ' m_node is always replaced with the given node, even when no map was loaded.
        m_node = in_node

        Dim l_componentID As String
        Dim l_node As KNNode = in_node.KNNode
        ' Nodes whose type is not a component keep m_designMap as Nothing, so the edit APIs have
        ' no map to work on for them.
        If l_node.NodeType.IsComponent = True Then
            l_componentID = "KNDB0"
            For Each l_paramter As KNParameter In l_node.Parameters
                If l_paramter.Name = "ComponentID" Then
                    l_componentID = l_paramter.Value
                End If
            Next

            If l_componentID <> "KNDB0" Then
                m_designMap = g_client.GetComponent(l_componentID)
                FillinDesignMap()
                m_node = in_node
            End If
        End If

    End Sub
    ''' <summary>
    ''' Replaces the map that GetComponent returned with the one fetched by that map's ID. A Nothing
    ''' result from GetComponent is left as it is.
    ''' </summary>
    Private Sub FillinDesignMap()
        If m_designMap Is Nothing = False Then
            m_designMap = g_client.GetDesignMapByID(m_designMap.ID, True)
        End If

    End Sub
#Region "APIs"
    'this function check if current component is same version as the old version, if not, we need user to refresh the sub design map and reset the value.
    Public Function SafeToEdit() As Boolean
        ' Any failure while checking, such as an unset m_node, is reported as not safe rather than
        ' thrown to the caller.
        Try
            Dim l_revision As Long = g_client.GetNodeLastRevisionNum(m_node.KNNode.ID)
            ' For example, if the local LatestRevision is 4 and the server reports 5, the cached
            ' node is fetched again and the edit is refused for this call.
            If m_node.KNNode.LatestRevision = l_revision Then
                Return True
            Else
                'get the latest node from server
                g_nodeCache.GetNode(m_node.KNNode.ID, False, True)
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function AddNode(ByVal in_node As KNDesignMapNode) As KNDesignMapNode
        Dim l_designMapNode As KNDesignMapNode = Nothing
        If SafeToEdit() = True Then
            ' Nodes.Add returns a key or index, and Item uses it to look up the node that was just
            ' added, which becomes the return value.
            l_designMapNode = m_designMap.Nodes.Item(m_designMap.Nodes.Add(in_node.ID, False))
            g_client.CommitComponent(m_designMap)
            Dim l_node As KNNode = m_node.KNNode
            l_node.DisplayText = String.Format(GetLocalizedString("strAddNodeAt"), l_node.ShortText, CStr(TimeOfDay))
            l_node.CreateNewVersion(False, New ArrayList)
            ' The new version raises LatestRevision, and copying it here keeps the wrapper's
            ' revision matching the node.
            m_node.Revision = l_node.LatestRevision
        End If
        Return l_designMapNode
    End Function
    Public Function RemoveNode(ByVal in_node As KNDesignMapNode) As Boolean
        If SafeToEdit() = True Then
            m_designMap.Nodes.Remove(in_node.ID)
            g_client.CommitComponent(m_designMap)
            Dim l_node As KNNode = m_node.KNNode
            l_node.DisplayText = String.Format(GetLocalizedString("strRemoveNodeAt"), l_node.ShortText, CStr(TimeOfDay))
            l_node.CreateNewVersion(False, New ArrayList)
            m_node.Revision = l_node.LatestRevision
            Return True
        Else
            Return False
        End If
    End Function
    Public Sub UpdateNode(ByVal in_node As KNDesignMapNode)
        If SafeToEdit() = True Then
            m_designMap.Nodes.Item(in_node.ID).AcceptNodeChange()
            g_client.CommitComponent(m_designMap)
            Dim l_node As KNNode = m_node.KNNode
            l_node.DisplayText = String.Format(GetLocalizedString("strModifyNodeAt"), l_node.ShortText, CStr(TimeOfDay))
            l_node.CreateNewVersion(False, New ArrayList)
            m_node.Revision = l_node.LatestRevision
        End If
    End Sub
    Public Function AddLink(ByVal in_link As KNLink) As KNLink
        Dim l_linkAdded As KNLink = Nothing
        If SafeToEdit() = True Then
            l_linkAdded = m_designMap.Links.Add(in_link, False, False)
            ' The map is committed only when the added link has a link type. The new node version
            ' below is still created whenever the edit was allowed.
            If l_linkAdded Is Nothing = False AndAlso l_linkAdded.LinkType Is Nothing = False Then
                g_client.CommitComponent(m_designMap)
            End If
            Dim l_node As KNNode = m_node.KNNode
            l_node.DisplayText = String.Format(GetLocalizedString("strAddLinkAt"), CStr(TimeOfDay))
            l_node.CreateNewVersion(False, New ArrayList)
            m_node.Revision = l_node.LatestRevision
        End If

        Return l_linkAdded
    End Function
    Public Function UpdateLink(ByVal in_link As KNLink, ByVal in_linkType As KNLinkType) As KNLink
        Dim l_linkUpdated As KNLink = Nothing
        If SafeToEdit() = True Then
            l_linkUpdated = m_designMap.Links.UpdateLink(in_link, in_linkType)
            ' This follows the same rule as AddLink: an untyped or missing result skips the commit
            ' but still creates a new version.
            If l_linkUpdated Is Nothing = False AndAlso l_linkUpdated.LinkType Is Nothing = False Then
                g_client.CommitComponent(m_designMap)
            End If
            Dim l_node As KNNode = m_node.KNNode
            l_node.DisplayText = String.Format(GetLocalizedString("strUpdateLinkAt"), CStr(TimeOfDay))
            l_node.CreateNewVersion(False, New ArrayList)
            m_node.Revision = l_node.LatestRevision
        End If
        Return l_linkUpdated

    End Function
    Public Function RemoveLink(ByVal in_link As KNLink) As Boolean
        If SafeToEdit() = True Then
            ' Here the commit and the new version happen only when the link was actually removed.
            ' Otherwise False is returned, just as for a refused edit.
            If m_designMap.Links.Remove(in_link, False) = True Then
                g_client.CommitComponent(m_designMap)
                Dim l_node As KNNode = m_node.KNNode
                l_node.DisplayText = String.Format(GetLocalizedString("strRemoveLinkAt"), CStr(TimeOfDay))
                l_node.CreateNewVersion(False, New ArrayList)
                m_node.Revision = l_node.LatestRevision
                Return True
            End If
            Return False
        Else
            Return False
        End If
    End Function
    Public Sub Commit()

        ' This commits without any SafeToEdit check, so it writes the current map whatever the
        ' server's revision is.
        g_client.CommitComponent(m_designMap)
        m_needSave = False
    End Sub
#End Region

    Private m_disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The map is disposed at most once, and only when the call comes from Dispose() rather
        ' than from a finalizer.
        If Not Me.m_disposedValue Then
            If disposing Then
                If m_designMap Is Nothing = False Then
                    m_designMap.Dispose()
                End If
            End If
        End If
        Me.m_disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The map is already released here, so the finalizer is suppressed to avoid a second,
        ' non-disposing pass.
        GC.SuppressFinalize(Me)
    End Sub
End Class
