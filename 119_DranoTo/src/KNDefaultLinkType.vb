''' <summary>
''' Holds a default link type as three IDs: the source node type, the target node type and the link
''' type. The name properties look up the matching node type or link type through g_system on every
''' read. Stub converts to and from DranoTo.NorteVo.DefaultLinkType, and Clone copies the three IDs
''' into a new instance.
''' </summary>
<CLSCompliant(True)>
Public Class KNDefaultLinkType
    Private m_fromNodeTypeId As String
    Private m_toNodeTypeId As String
    Private m_linkTypeId As String

    Public Sub New()
        ' Starts with all three IDs as "", so the name lookups run with empty keys.
        Me.New("", "", "")
    End Sub

    Public Sub New(ByVal in_fromNodeType As String, ByVal in_toNodeType As String, ByVal in_linkTypeId As String)
        m_fromNodeTypeId = in_fromNodeType
        m_toNodeTypeId = in_toNodeType

        m_linkTypeId = in_linkTypeId
    End Sub

    Public Property fromNodeTypeId() As String
        Get
            Return m_fromNodeTypeId
        End Get
        Set(ByVal in_value As String)
            m_fromNodeTypeId = in_value
        End Set
    End Property

    Public Property toNodeTypeId() As String
        Get
            Return m_toNodeTypeId
        End Get
        Set(ByVal in_value As String)
            m_toNodeTypeId = in_value
        End Set
    End Property

    Public Property linkTypeId() As String
        Get
            Return m_linkTypeId
        End Get
        Set(ByVal in_value As String)
            m_linkTypeId = in_value
        End Set
    End Property

    Public ReadOnly Property fromNodeTypeName() As String
        Get
            ' The name is looked up again on each read. When no node type comes back, the result
            ' is Nothing.
            Dim nodeType As KNNodeType = g_system.GetNodeTypes().Item(m_fromNodeTypeId)

            If Not nodeType Is Nothing Then
                Return nodeType.DisplayName
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property toNodeTypeName() As String
        Get
            Dim nodeType As KNNodeType = g_system.GetNodeTypes().Item(m_toNodeTypeId)

            If Not nodeType Is Nothing Then
                Return nodeType.DisplayName
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property linkTypeName() As String
        Get
            ' Link types are found through GetLinkTypeByID rather than by indexing, and an
            ' unresolved ID yields Nothing.
            Dim linkType As KNLinkType = g_system.GetLinkTypes().GetLinkTypeByID(m_linkTypeId)

            If Not linkType Is Nothing Then
                Return linkType.Name
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend Property Stub() As DranoTo.NorteVo.DefaultLinkType
        Get
            ' Each read builds a new object, so changing the returned object does not change this
            ' instance.
            Dim results As New DranoTo.NorteVo.DefaultLinkType

            results.fromNodeType = fromNodeTypeId
            results.toNodeType = toNodeTypeId
            results.linkTypeId = linkTypeId

            Return results
        End Get
        Set(ByVal in_value As DranoTo.NorteVo.DefaultLinkType)
            ' The setter copies the three IDs through the public properties.
            With in_value
                fromNodeTypeId = .fromNodeType
                toNodeTypeId = .toNodeType
                linkTypeId = .linkTypeId
            End With
        End Set
    End Property

    Public Function Clone() As KNDefaultLinkType
        ' Only the IDs are copied, and the copy's names are looked up again on each read.
        Dim result As New KNDefaultLinkType

        result.fromNodeTypeId = Me.fromNodeTypeId
        result.toNodeTypeId = Me.toNodeTypeId
        result.linkTypeId = Me.linkTypeId

        Return result
    End Function
End Class
