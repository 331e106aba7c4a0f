' Holds a block's color and condition text for one node, and copies them onto another node. Clone
' rebuilds the condition through KNCondition so that it passes through the given id map instead of
' being copied as text.
Imports System.Drawing
Imports System.ComponentModel
Public Class KNBlockDynamicLook

    ' Variables
    Private m_color As Color
    Private m_condition As String
    Private m_node As KNNode

    ' Properties
    <Description("Get/Set block color"), Category("Block Color")> Public Property BlockColor() As Color
        Get
            Return m_color
        End Get
        Set(value As Color)
            m_color = value
        End Set
    End Property
    Public Property Condition() As String
        Get
            Return m_condition
        End Get
        Set(value As String)
            m_condition = value
        End Set
    End Property
    Public ReadOnly Property Node() As KNNode
        Get
            Return m_node
        End Get
    End Property

    ' Constructors
    Public Sub New(ByVal in_node As KNNode)
        m_node = in_node
    End Sub

    ' Methods
    Public Function Clone(ByVal in_idMap As ArrayList, ByVal in_node As KNNode) As KNBlockDynamicLook
        ' The copy is bound to in_node, but the condition below is still set up with the source
        ' node's parameters, because the condition text belongs to that node.
        Dim m_tmp As New KNBlockDynamicLook(in_node)
        m_tmp.m_color = m_color

        Dim m_condition_s As New KNCondition
        m_condition_s.SetupCondition(m_condition, m_node.Parameters)
        m_tmp.m_condition = m_condition_s.CloneCondition(in_idMap)
        Return m_tmp
    End Function
End Class
