''' <summary>
''' Shows a component as a collapsible group tied to the component's design map and keeps the two in
''' step. Each add or remove of a link or node first looks the item up in that design map. When the
''' design map already reflects the change, only the graph is updated through the KNGGroup base.
''' Otherwise SafeToEdit must pass and the component is changed before the graph. beingEdit is set
''' during each change and cleared on every return path that set it, and setting Root records the
''' root's ID as the design map's AutomaticRoot.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class KNGComponent
    Inherits KNGGroup
    ''' <summary>
    ''' Holds the component model, found in the design map by this node's ID; the add and remove
    ''' methods write through to it.
    ''' </summary>
    Private m_Component As DranoTo.KNComponent
    ''' <summary>
    ''' Setting Root also writes Value.ID into the design map's AutomaticRoot, or an empty string
    ''' when Value is Nothing. The getter reads m_root directly.
    ''' </summary>
    Public Overrides Property Root() As KNGNode
        Get
            Return m_root
        End Get
        Set(ByVal Value As KNGNode)
            If Value Is Nothing Then
                MyBase.Root = Value
                m_Component.GetDesignMap.AutomaticRoot = ""
            Else
                MyBase.Root = Value
                m_Component.GetDesignMap.AutomaticRoot = Value.ID
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks up this node's component by ID and starts in the collapsed state, so the first Draw
    ''' applies the collapsed style.
    ''' </summary>
    Public Sub New(ByVal in_graph As ObteNix, ByVal in_designmapNode As DranoTo.KNDesignMapNode)
        MyBase.New(in_graph, in_designmapNode)
        m_Component = in_designmapNode.DesignMap.GetComponent(in_designmapNode.ID)
        m_canUngroup = True
        m_canCollapse = True
        m_canExpand = True
        m_canEdit = True
        m_canAddChildren = True
        m_canRemoveChildren = True
        m_hasADesignMap = True
        m_displayStatus = EnumDisPlayStatus.CollapsedGroup
    End Sub

    Public Property Component() As DranoTo.KNComponent
        Get
            Return m_Component
        End Get
        Set(ByVal Value As DranoTo.KNComponent)
            m_Component = Value
        End Set
    End Property
    ''' <summary>
    ''' Example: a new link from A to B finds no A-B link in the design map, so SafeToEdit is
    ''' checked and the component adds the link before the graph does. If an A-B link already exists
    ''' in the design map, the graph is updated without that check.
    ''' </summary>
    Public Shadows Function AddLink(ByVal in_addLink As KNGLink) As Boolean
        If in_addLink Is Nothing Then Return False
        If in_addLink.KNLink Is Nothing Then Return False
        If in_addLink.KNLink.FromNodeID Is Nothing Or in_addLink.KNLink.ToNodeID Is Nothing Then Return False
        Dim _link As DranoTo.KNLink
        _link = m_Component.GetDesignMap.Links.Item(in_addLink.KNLink.FromNodeID, in_addLink.KNLink.ToNodeID)
        If _link Is Nothing Then
            If Me.SafeToEdit Then
                beingEdit = True
                _link = m_Component.AddLink(in_addLink.KNLink)
                If _link Is Nothing Then
                    beingEdit = False
                    Return False
                Else
                    Dim _result As Boolean = MyBase.AddLink(in_addLink)
                    beingEdit = False
                    Return _result
                End If
            Else
                Return False
            End If
        Else
            beingEdit = True
            Dim _return As Boolean = MyBase.AddLink(in_addLink)
            beingEdit = False
            Return _return
        End If
    End Function
    ''' <summary>
    ''' When the component refuses editing, picks one of three messages. An out-of-date node is
    ''' redrawn first and its text is named; otherwise the message names the current editor if one
    ''' is recorded. Every refusal clears beingEdit and returns False.
    ''' </summary>
    Public Function SafeToEdit() As Boolean
        '// In order to be safe to edit,must ensure it's the same as latest designmap.(after the last session)
        If Not m_Component.SafeToEdit Then
            If Not Me.UptoDate Then
                Me.Draw()
                PublicShare.KNMsgBox(50002, Me.Text)
            Else
                If m_Component.Editor = "" Then
                    PublicShare.KNMsgBox(50003, m_KNNode.ShortText)
                Else
                    PublicShare.KNMsgBox(50001, m_Component.Editor, m_KNNode.ShortText)
                End If
            End If
            beingEdit = False
            Return False
        Else
            Return True
        End If
    End Function
    Public Shadows Function RemoveLink(ByVal in_removelink As KNGLink) As Boolean
        Dim _link As DranoTo.KNLink
        If in_removelink.KNLink.FromNodeID Is Nothing Or in_removelink.KNLink.ToNodeID Is Nothing Then Return False
        _link = m_Component.GetDesignMap.Links.Item(in_removelink.KNLink.FromNodeID, in_removelink.KNLink.ToNodeID)
        '//Means the Link was already deleted,but ObteNix doesn't know.
        If _link Is Nothing Then
            Return MyBase.RemoveLink(in_removelink)
        Else
            If Me.SafeToEdit Then
                beingEdit = True
                m_Component.RemoveLink(in_removelink.KNLink)
                Dim _return As Boolean = MyBase.RemoveLink(in_removelink)
                beingEdit = False
                Return _return
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Follows the same design-map-first flow as AddLink, keyed on in_addNode.ID, and adds its
    ''' DesignMapNode to the component.
    ''' </summary>
    Public Shadows Function AddNode(ByVal in_addNode As KNGNode) As Boolean
        Dim _node As DranoTo.KNDesignMapNode
        _node = m_Component.GetDesignMap.Nodes.Item(in_addNode.ID)
        If _node Is Nothing Then
            If Me.SafeToEdit Then
                beingEdit = True
                _node = m_Component.AddNode(in_addNode.DesignMapNode)
                If _node Is Nothing Then
                    beingEdit = False
                    Return False
                Else
                    Dim _result As Boolean = MyBase.AddNode(in_addNode)
                    beingEdit = False
                    Return _result
                End If
            Else
                Return False
            End If
        Else
            Dim _return As Boolean = MyBase.AddNode(in_addNode)
            beingEdit = False
            Return _return
        End If
    End Function
    ''' <summary>
    ''' The graph removal runs only after the component reports the node removed; a refusal from
    ''' SafeToEdit or the component leaves the graph unchanged.
    ''' </summary>
    Public Shadows Function RemoveNode(ByVal in_removeNode As KNGNode) As Boolean
        Dim _node As DranoTo.KNDesignMapNode
        _node = m_Component.GetDesignMap.Nodes.Item(in_removeNode.ID)
        '//Means the Node was already deleted,but ObteNix doesn't know.
        If _node Is Nothing Then
            Dim _return As Boolean = MyBase.RemoveNode(in_removeNode)
            beingEdit = False
            Return _return
        Else
            If Me.SafeToEdit Then
                beingEdit = True
                If m_Component.RemoveNode(in_removeNode.DesignMapNode) Then
                    Dim _result As Boolean = MyBase.RemoveNode(in_removeNode)
                    beingEdit = False
                    Return _result
                Else
                    beingEdit = False
                    Return False
                End If
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Runs the base drawing, plus a second base Draw when collapsed; in any other state an
    ''' ImageIndex of 0 or more is reset to -1.
    ''' </summary>
    Friend Overrides Function Draw() As Boolean
        If AddFlow Is Nothing Then
            Return False
        End If
        MyBase.Draw()
        If m_displayStatus = EnumDisPlayStatus.CollapsedGroup Then
            MyBase.Draw()
        Else
            If Me.ImageIndex >= 0 Then
                Me.ImageIndex = -1
            End If
        End If
        SetDisPlayStatus()
        Return True
    End Function

    '//The picture of the group was changed!
    Public Overrides Function SetDisPlayStatus() As KNGNode.EnumDisPlayStatus
        ' Collapsed components get a gradient rectangle and can be dragged only in manual edit
        ' mode, while expanded ones are always movable and selectable. Ungrouped ones become
        ' hidden and unselectable, and Normal changes nothing.
        Select Case Me.DisplayStatus
            Case EnumDisPlayStatus.CollapsedGroup
                Shape.Style = Lassalle.Flow.ShapeStyle.Rectangle
                Shadow.Size = New Size(3, 3)
                Shadow.Style = CType(1, Lassalle.Flow.ShadowStyle)
                GradientMode = Drawing2D.LinearGradientMode.ForwardDiagonal
                GradientColor = Color.LightCyan
                FillColor = Color.White
                Gradient = True
                If Not m_ObteNix.ManualEdit Then
                    XMoveable = False
                    YMoveable = False
                Else
                    XMoveable = True
                    YMoveable = True
                End If
                Alignment = CType(7, Lassalle.Flow.Alignment)
                TextMargin = New Size(4, 24)
                hidden = False
                Selectable = True
            Case EnumDisPlayStatus.ExpandedGroup
                Shape.Style = CType(31, Lassalle.Flow.ShapeStyle)
                Gradient = False
                FillColor = Color.LightCyan
                Alignment = CType(6, Lassalle.Flow.Alignment)
                TextMargin = New Size(0, 0)
                Shadow.Style = CType(1, Lassalle.Flow.ShadowStyle)
                Shadow.Size = New Size(7, 7)
                Selectable = True
                YMoveable = True
                XMoveable = True
                hidden = False
            Case EnumDisPlayStatus.UngroupedGroup
                hidden = True
                Selectable = False
            Case EnumDisPlayStatus.Normal
                '//Be nothing
        End Select
    End Function

    ''' <summary>
    ''' Disposes the component model before the base group and drops the reference, so the Root
    ''' setter and the add and remove methods must not be called afterwards.
    ''' </summary>
    Public Overrides Sub Dispose()
        m_Component.Dispose()
        m_Component = Nothing
        MyBase.Dispose()
    End Sub
End Class
