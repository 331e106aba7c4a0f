Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Forms

Imports System.Diagnostics.Process

''' <remarks>
''' The <c>DranoTo.KNCPM</c> class is designed for users add CPM content
''' </remarks>
<CLSCompliant(True)> _
Public Class KNCPM

    ''' <summary>
    ''' Set only by the CPMNode setter, and only when the node's project is found.
    ''' </summary>
    Private m_cpmNode As KNCPMTreeNode
    ''' <summary>
    ''' Nothing until CPMNode is assigned. AddDocument, AddLocalDocument and the Get methods use it
    ''' without checking.
    ''' </summary>
    Private m_project As KNProject
    ''' <summary>
    ''' Cached by GetDesignMap on first call and never refreshed afterwards.
    ''' </summary>
    Private m_designMap As KNDesignMap

    Public Sub New()

    End Sub

    ''' <remarks>
    ''' Gets or sets the CPM tree node of this CPM
    ''' </remarks>
    Public Property CPMNode() As KNCPMTreeNode
        Get
            Return m_cpmNode
        End Get
        Set(ByVal value As KNCPMTreeNode)
            ' Errors from the project lookup or from AddDesignMap are skipped. The setter still
            ' runs to the end.
            On Error Resume Next
            m_project = g_cpmTree.GetCPMProject(value)

            ' When no project matches the node, the node is not stored. Name then returns Nothing.
            If Not m_project Is Nothing Then
                ' A missing design map is created by name. For example, node "Pump" gives
                ' "KN_CPM_DM_Pump", stored at "designmap\KN_CPM_DM_Pump".
                If GetDesignMapDocument() Is Nothing Then
                    m_project.AddDesignMap("KN_CPM_DM_" & value.Name, "designmap\KN_CPM_DM_" & value.Name)
                End If
                m_cpmNode = value
            End If
        End Set
    End Property


    ''' <remarks>
    ''' Gets the display name of CPM node
    ''' </remarks>
    ''' <returns>display name of the CPM node</returns>
    Public ReadOnly Property Name() As String
        Get
            If (Not m_cpmNode Is Nothing) Then
                Name = m_cpmNode.Name
            Else
                Name = Nothing
            End If
        End Get
    End Property

    ''' <remarks>
    ''' Add a new document to a CPM project (content, design map are examples of a document)
    ''' </remarks>
    ''' <returns>AddDocument a new <c>KNDocument</c> object after the document is added to the project</returns>
    ''' <param name="in_docuement">A <c>KNDocument</c> object represents the document in a CPM project</param>
    Public Function AddDocument(ByRef in_docuement As KNDocument) As KNDocument
        Return m_project.AddDocument(in_docuement, True)
    End Function

    Public Function AddLocalDocument(ByVal in_path As String, ByVal in_name As String, ByVal in_user As KNUser) As KNDocument
        Return m_project.AddLocalDocument(in_path, in_name, in_user)
    End Function

    Public Function GetDesignMap() As KNDesignMap
        ' Only the first call loads or creates the map. Later calls return the cached object.
        If (m_designMap Is Nothing) Then
            Dim cpmDocument As KNDocument = GetDesignMapDocument()
            If (Not cpmDocument Is Nothing) Then
                ' Called before the project reads the map from this document.
                cpmDocument.GetLatestVersion(False)
                m_designMap = m_project.GetDesignMap(cpmDocument)
            Else
                ' Same naming rule as the CPMNode setter. This needs m_cpmNode to be set.
                m_designMap = m_project.AddDesignMap("KN_CPM_DM_" & m_cpmNode.Name, "designmap\KN_CPM_DM_" & m_cpmNode.Name)
            End If
        End If

        Return m_designMap
    End Function

    Public Function GetDesignMapDocument() As KNDocument
        Dim cpmDocument As KNDocument = Nothing
        'Check whether designmap have been added to the cpm project
        Dim documentlist As ArrayList = m_project.GetDocuments(True, False)
        ' Returns the first document whose DocumentType is "DesignMap". Returns Nothing when there
        ' is none, or when reading the list throws.
        Try
            For Each cpmDocument In documentlist
                If cpmDocument.DocumentType = "DesignMap" Then
                    GetDesignMapDocument = cpmDocument
                    Exit For
                End If
            Next
        Catch ex As Exception
            ' Nothing to do
        End Try
    End Function

    ''' <remarks>
    ''' Gets all the contents in CPM project.
    ''' </remarks>
    ''' <returns>A list include all the project content</returns>
    Public Function GetDocuments() As ArrayList
        ' Returns every document except design maps. If the loop throws, the documents gathered so
        ' far are returned.
        Dim cpmDocuments As ArrayList = m_project.GetDocuments(False, False)
        Dim designMapDocuments As New ArrayList
        Try
            For Each cpmDocument As KNDocument In cpmDocuments
                If cpmDocument.DocumentType <> "DesignMap" Then
                    designMapDocuments.Add(cpmDocument)
                End If
            Next
        Catch ex As Exception
            '  Nothing to do
        End Try
        Return designMapDocuments
    End Function
End Class

''' <summary>
''' Holds the CPM tree nodes and the CPM projects loaded from the server when the tree is
''' constructed.
''' </summary>
Public Class KNCPMTree

    ''' <summary>
    ''' Only knowledge stores whose display name starts with "KN_CPM_".
    ''' </summary>
    Private m_cpms As ArrayList
    Private m_cpmNodes As ArrayList
    ''' <remarks>
    ''' Add a cpm in a folder
    ''' </remarks>
    ''' <returns>A <c>KNCPM</c> object that represent the CPM been added</returns>
    ''' <param name="in_folder">KNCPMTreeNode: the <c>KNCPMTreeNode</c> that represent the CPM node you add</param>
    ''' <param name="in_name">String: the name of CPM you added</param>
    Public Function AddCPM(ByVal in_folder As KNCPMTreeNode, ByVal in_name As String) As KNCPM

        Return Nothing

    End Function

    Public Function AddCPMNode(ByVal in_cpmNode As KNCPMTreeNode) As KNCPMTreeNode
        On Error Resume Next
        AddCPMNode = Nothing
        ' Returns Nothing when disconnected or when the server call fails, because errors are
        ' skipped. Only a returned node is added to the local list.
        If (g_client.IsConnected) Then
            AddCPMNode = g_client.AddCPMNode(in_cpmNode)
            'Add nodes to cpm tree node list
            If (Not AddCPMNode Is Nothing) Then
                m_cpmNodes.Add(AddCPMNode)
            End If
        End If
    End Function

    Public Function FindLocalDocument(ByVal in_path As String, ByVal in_name As String) As KNDocument
        FindLocalDocument = g_repository.FindLocalDocument(in_path, in_name)
    End Function

    ''' <remarks>
    ''' Gets a CPM project object based on a CPM tree node, through the tree node, you could get many information about this CPM
    ''' </remarks>
    ''' <returns>A <c>KNCPM</c> object</returns>
    ''' <param name="in_cpmNode">A KNCPMTreeNode object represent the CPM node by which you want to get the object</param>
    Public Shared Function GetCPM(ByVal in_cpmNode As KNCPMTreeNode) As KNCPM
        ' A new KNCPM is built on every call. If the node has no matching project, the result has
        ' no node or project set.
        GetCPM = New KNCPM
        GetCPM.CPMNode = in_cpmNode
    End Function

    ''' <remarks>
    ''' Gets a CPM tree node based on node id
    ''' </remarks>
    ''' <returns>A <c>KNCPMTreeNode</c>object</returns>
    ''' <param name="in_nodeID"></param>
    Public Function GetCPMNode(ByVal in_nodeID As String) As KNCPMTreeNode
        ' Linear search. The first node with a matching ID wins, and Nothing is returned when none
        ' matches.
        For Each cpmNode As KNCPMTreeNode In m_cpmNodes
            If cpmNode.ID = in_nodeID Then
                Return cpmNode
            End If
        Next
        GetCPMNode = Nothing
    End Function

    ''' <remarks>
    ''' Gets all the CPM nodes that add in the tree
    ''' </remarks>
    ''' <returns>a list of <c>KNCPMTreeNode</c> objects</returns>
    Public Function GetCPMNodes() As ArrayList
        ' Returns the tree's own list, so changes made by the caller affect later lookups.
        GetCPMNodes = m_cpmNodes
    End Function
    Public Function GetCPMProject(ByVal in_node As KNCPMTreeNode) As KNProject
        On Error Resume Next
        Dim knCpm As KNProject = Nothing

        ' A node belongs to the project whose ID equals the node's KnowledgeStoreID.
        For Each cpm As KNProject In m_cpms
            If cpm.ID = in_node.KnowledgeStoreID Then
                knCpm = cpm
                Exit For
            End If
        Next
        GetCPMProject = knCpm
    End Function

    Public Function GetCPMProject(ByVal in_projID As String) As KNProject
        On Error Resume Next
        Dim knCpm As KNProject

        ' Returns Nothing when no project has this ID.
        For Each knCpm In m_cpms
            If knCpm.ID = in_projID Then
                GetCPMProject = knCpm
                Exit Function
            End If
        Next

    End Function

    Private Sub InitCPMs(ByVal in_cpmNodes() As KNCPMTreeNode)
        On Error GoTo LocalError
        Dim i As Integer

        ' If the array is Nothing, UBound raises. The error is cleared and the node list stays
        ' empty.
        For i = 0 To UBound(in_cpmNodes)
            m_cpmNodes.Add(in_cpmNodes(i))
        Next i
        Exit Sub
LocalError:
        Err.Clear()
    End Sub

    Private Sub Class_Initialize_Renamed()
        m_cpms = New ArrayList()
        m_cpmNodes = New ArrayList()

        Dim cpmNodes() As KNCPMTreeNode
        Dim knowledgeStores() As KNProject
        ' When disconnected, both lists stay empty rather than Nothing. Later lookups then return
        ' Nothing instead of failing.
        If g_client.IsConnected Then
            cpmNodes = g_client.GetCPMNodes()
            knowledgeStores = g_client.GetKnowledgeStores()
        Else
            KNMsgBox("CannotConnectServer")
            Exit Sub
        End If

        InitCPMs(cpmNodes)

        If Not knowledgeStores Is Nothing Then
            For i As Integer = LBound(knowledgeStores) To UBound(knowledgeStores)
                'Only knowledge stores named as CPM projects
                If knowledgeStores(i).DisplayName.IndexOf("KN_CPM_") = 0 Then
                    m_cpms.Add(knowledgeStores(i))
                End If
            Next
        End If
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
End Class
