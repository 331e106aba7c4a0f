' Holds plain data types used alongside the diagram control. DesignViewStatistic keeps scalar
' counts plus per-type node and link tallies in ArrayLists, creating each tally entry on its first
' use. NodeOwnerDrawEventArgs carries a node and its Graphics to DrawNode subscribers.
' KNFreeStyleSettings and KNSettings hold default feature switches, block settings and shared
' tooltip column widths.
Option Strict Off
Option Explicit On

Imports DranoTo.KNConst
Imports DranoTo.KNAttributeConst
Imports DranoTo

Public Class DesignViewStatistic

    ' statistic information of design map
    Public Class NodeTypeStatistic
        Public NodeType As String
        Public Count As Long = 0
    End Class
    Public Class LinkTypeStatistic
        Public LinkTypeName As String
        Public Count As Long = 0
    End Class


    Public Name As String = "" 'name of the design map
    Public ProjectPath As String = "" 'project path
    Public CreateTime As String = ""
    Public Editor As String = "" 'the editor
    Public CheckOutMachine As String = ""
    Public Filters As KNDesignMapFilter
    Public ViewNodes As Integer = 0
    Public ViewLinks As Integer = 0
    Public DMNodes As Integer = 0
    Public DMLinks As Integer = 0
    Public NodesOwned As Integer = 0
    Public NodesFilterIn As Integer = 0
    Public LinksFilterIn As Integer = 0


    ' properties about KNC format
    Public LinkTypesStatistic As New System.Collections.ArrayList
    Public NodeTypesStatistic As New System.Collections.ArrayList
    ''' <summary>
    ''' Searches by exact name in a linear scan. An unseen name gets a new entry with Count 0
    ''' appended, so callers always receive an entry and the list gains one item per distinct name.
    ''' </summary>
    Private Function GetNodeStatisic(ByVal in_NodeTypeName As String) As NodeTypeStatistic
        Dim node As NodeTypeStatistic
        For Each node In NodeTypesStatistic
            If node.NodeType = in_NodeTypeName Then Return node
        Next
        node = New NodeTypeStatistic
        node.NodeType = in_NodeTypeName
        NodeTypesStatistic.Add(node)
        Return node
    End Function
    Private Function GetLinkStatisic(ByVal in_LinkTypeName As String) As LinkTypeStatistic
        Dim lnk As LinkTypeStatistic
        For Each lnk In LinkTypesStatistic
            If lnk.LinkTypeName = in_LinkTypeName Then Return lnk
        Next
        lnk = New LinkTypeStatistic
        lnk.LinkTypeName = in_LinkTypeName
        LinkTypesStatistic.Add(lnk)
        Return lnk
    End Function
    ''' <summary>
    ''' Three calls with the same name leave one entry with Count 3.
    ''' </summary>
    Friend Function CountOneNode(ByVal in_NodeTypeName As String) As Boolean
        Dim NodeStatistic As NodeTypeStatistic = GetNodeStatisic(in_NodeTypeName)
        NodeStatistic.Count = NodeStatistic.Count + 1
    End Function
    ''' <summary>
    ''' Works like CountOneNode, but on the link tallies.
    ''' </summary>
    Friend Function CountOneLink(ByVal in_LinkTypeName As String) As Boolean
        Dim statistic As LinkTypeStatistic = GetLinkStatisic(in_LinkTypeName)
        statistic.Count = statistic.Count + 1
    End Function
End Class

#Region "Event Class Definition for Owner Draw"
''' <summary>
''' Carries the node and Graphics from the diagram's owner-draw callback to DrawNode subscribers.
''' Both values are fixed at construction.
''' </summary>
Public Class NodeOwnerDrawEventArgs
    Inherits System.EventArgs

    Private grfx As Graphics, m_node As KNGNode

    Public Sub New(ByVal node As KNGNode, ByVal graphics As Graphics)
        m_node = node : grfx = graphics
    End Sub


    Public ReadOnly Property Graphics() As Graphics
        Get
            Return grfx
        End Get
    End Property

    Public ReadOnly Property Node() As KNGNode
        Get
            Return m_node
        End Get
    End Property
End Class
#End Region

#Region "Easy to define the feature of node."
Public Class KNFreeStyleSettings
    Public XMoveable As Boolean = True
    Public YMoveable As Boolean = True
    Public XSizeable As Boolean = True
    Public YSizeable As Boolean = True 'turn on all the switches, in the subsequent updates, we will turn off them.

    Public CanSizeNode As Boolean = True 'size node operation is forbidden by those who is not editor.
    Public CanStretchLink As Boolean = True
    Public CanMoveNode As Boolean = True
    Public DisableCursorSetting As Boolean = True
End Class
#End Region

Public Class KNSettings
    Public DefBlock As KNGNode.Settings
    Public EnablePopMenu As Boolean 'the original context menus will be disabled, this property will not be used anyway.
    Public DefBlockDisplayInfo As KNCustomizedDisplaySetting
    ''' <summary>
    ''' Holds five widths that belong to the class rather than to any instance. The getter returns
    ''' the array itself, so changing an element changes the default for every caller.
    ''' </summary>
    Private Shared m_defListTooltipColWidth As Integer() = {25, 118, 93, 43, 93}
    Public Shared Property DefListTooltipColWidth() As Integer()
        Get
            Return m_defListTooltipColWidth
        End Get
        Set(ByVal value As Integer())
            m_defListTooltipColWidth = value
        End Set
    End Property
    Public Sub New()
        ' Each instance gets its own settings objects, unlike the shared column widths.
        DefBlock = New KNGNode.Settings
        EnablePopMenu = True
        DefBlockDisplayInfo = New KNCustomizedDisplaySetting
    End Sub

End Class
