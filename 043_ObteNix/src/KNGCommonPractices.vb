' Draws a group node whose constructor, after the base KNGGroup set-up, forbids ungrouping,
' editing, adding children and an own design map, while allowing collapse, expand and child
' removal. Draw returns False while AddFlow is Nothing. Otherwise it runs the base drawing, takes
' the border colour from the design map node's display property, and calls SetDisPlayStatus, which
' styles the node according to m_displayStatus.
Imports System.Drawing
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class KNGCommonPractices
    Inherits KNGGroup
    Public Sub New(ByVal in_Graph As ObteNix, ByVal in_designmapNode As DranoTo.KNDesignMapNode)
        MyBase.New(in_Graph, in_designmapNode)
        m_canUngroup = False
        m_canCollapse = True
        m_canExpand = True
        m_canEdit = False
        m_canAddChildren = False
        m_canRemoveChildren = True
        m_hasADesignMap = False
    End Sub

    Friend Overrides Function Draw() As Boolean
        If AddFlow Is Nothing Then
            Return False
        End If
        MyBase.Draw()
        Dim _displayProperty As DranoTo.KNNodeDisplayProperty = Me.DesignMapNode.DisplayProperty

        Me.DrawColor = _displayProperty.BorderColor
        SetDisPlayStatus()
        Return True
    End Function

    '//The picture of the group was changed!
    Public Overrides Function SetDisPlayStatus() As KNGNode.EnumDisPlayStatus
        Dim _nodeType As DranoTo.KNNodeType = m_KNNode.NodeType

        Select Case m_displayStatus
            Case EnumDisPlayStatus.CollapsedGroup
                hidden = False
                Selectable = True
                ' A collapsed group can be dragged only while the graph is in manual edit mode.
                If Not m_ObteNix.ManualEdit Then
                    XMoveable = False
                    YMoveable = False
                Else
                    XMoveable = True
                    YMoveable = True
                End If

                Dim _shape As Lassalle.Flow.ShapeStyle = _nodeType.Shape
                Shape.Style = CType(20, Lassalle.Flow.ShapeStyle)
                Gradient = False
                FillColor = Color.LightYellow
                TextMargin = New Size(4, 32)
                Shadow.Style = Lassalle.Flow.ShadowStyle.None
                Alignment = CType(1, Lassalle.Flow.Alignment)
            ' An expanded group is movable whatever the ManualEdit setting is.
            Case EnumDisPlayStatus.ExpandedGroup
                hidden = False
                Shape.Style = CType(31, Lassalle.Flow.ShapeStyle)
                Gradient = False
                FillColor = Color.LightYellow
                XMoveable = True
                YMoveable = True
                Alignment = CType(6, Lassalle.Flow.Alignment)
                TextMargin = New Size(0, 0)
                Shadow.Style = CType(1, Lassalle.Flow.ShadowStyle)
                Shadow.Size = New Size(7, 7)
                Shadow.Color = Color.LightGray
            ' Hidden and unselectable; Normal leaves every display property as it was.
            Case EnumDisPlayStatus.UngroupedGroup
                hidden = True
                Selectable = False
            Case EnumDisPlayStatus.Normal
                '//Be nothing
        End Select
    End Function
End Class
