' Keeps one design map in memory, with its nodes, links, node groups, views, filter and node
' trees, and converts it to and from XML and the client's data stub. The node, link and group
' collections each point back here through DesignMap, and every place that replaces one of them
' rebinds that pointer; Load calls Initialize first, so a load always starts from an empty map.
' AddDesignMap, AddDMNodes and CloneNode copy another map into this one and share a parameter ID
' map, so cloned references stay linked. Test mode runs StartTestMode, then AcceptTestResult or
' RejectTestResult, while PropagateChanges updates nodes downstream of a change in the order
' GetPropagateList builds.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

<Global.System.CLSCompliant(True)> _
Partial Public Class KNDesignMap
    Implements IDisposable

    ''' <summary>
    ''' Seconds between prompts in the circular relation search. FindCircularRelations sets the
    ''' first deadline from it, and CheckLinks sets the next one from it when the user chooses to
    ''' continue without ticking the do-not-ask box.
    ''' </summary>
    Private Const SEARCH_TIME_CIRCULAR_REFERENCES As Integer = 10

#Region "Variables"
    ''' <summary>
    ''' Replaced by Load only when the file has a views element. SaveToWriter writes every entry
    ''' back under a views element, and the default view is picked from this list by name.
    ''' </summary>
    Private m_views As New ArrayList
    ''' <summary>
    ''' Becomes True only at the end of StartTestMode and is cleared by AcceptTestResult or
    ''' RejectTestResult. While it is True, Document returns Nothing, AddDesignMap and Commit refuse
    ''' to run, and GetPropagateList ignores node ownership.
    ''' </summary>
    Private m_testMode As Boolean
    ''' <summary>
    ''' Replaced by Initialize, SetNodeRevisionsArray and the Nodes setter; each of them binds the
    ''' new collection's DesignMap to this map. GetSnapShot assigns it on another map without that
    ''' binding.
    ''' </summary>
    Private m_nodes As KNDesignMapNodes
    ''' <summary>
    ''' Replaced by Initialize, SetLinksArray and the Links setter, each binding DesignMap to this
    ''' map. ApplyFilter leaves this collection as it is and only edits the per-node InLinks and
    ''' OutLinks.
    ''' </summary>
    Private m_links As KNDesignMapLinks
    Private m_currentNode As KNDesignMapNode
    Private m_currentLink As KNLink
    ''' <summary>
    ''' Cache of KNComponent objects, filled lazily by GetComponent. Initialize and Dispose set
    ''' AssociatedDesignMap to Nothing on each entry before dropping them, so components no longer
    ''' point at this map.
    ''' </summary>
    Private m_components As ArrayList
    Private m_filter As KNDesignMapFilter
    ''' <summary>
    ''' Set to True only by GetDashBoard and reset by Initialize. When set, Document returns Nothing
    ''' and Commit returns False.
    ''' </summary>
    Private m_isDashboard As Boolean
    ''' <summary>
    ''' Only read and written through IsBrowserMap; nothing else in this class consults it.
    ''' </summary>
    Private m_isBrowserMap As Boolean = False

    'data stub field
    Private m_type As String = ""

#Region "Public Variable"
    ''' <summary>
    ''' Read from the projectID attribute in Load. LoadAntTestStatus compares it with the opened
    ''' document's store ID to tell copies and moves apart.
    ''' </summary>
    Public m_loadedProjectId As String
    ''' <summary>
    ''' Read from the documentID attribute in Load. A file saved while Document was Nothing has no
    ''' such attribute, so this stays Nothing after loading it.
    ''' </summary>
    Public m_loadedDocumentId As String
    Public IsDMViewer As Boolean = False
    ''' <summary>
    ''' Created on the first SaveToWriter call and handed to m_nodes.Save on every later save of
    ''' this instance, so its content carries over from one save to the next.
    ''' </summary>
    Public m_partialSaveHash As SortedList
    ''' <summary>
    ''' A fresh table is made by PrepareTestSession and passed to m_nodes.CreateTestNode, so it must
    ''' exist before test nodes are created.
    ''' </summary>
    Public OpenTestDocumentTable As Hashtable = Nothing

    ''' <summary>
    ''' Initialize sets it to "\designview"; Load(KNDocument) overwrites it with the document ID,
    ''' and the Stub setter takes it from the stub.
    ''' </summary>
    Public URI As String
    ' the URI used in CommitDesignMap to identify an uncommited document: /submits/DMUserNameProjectName, ID then is set to "KNDB0". Otherwise: /DMName, ID is the ID of the commited documas "DBMS_0001"

    Public ID As String
    ''' <summary>
    ''' Written by Load(KNDocument), the Stub setter and Clone; Project uses it to find the
    ''' KNProject when no document was assigned by hand.
    ''' </summary>
    Public KnowledgeStoreID As String
    Public Name As String
    Public RevisionScheme As String
#End Region

#Region "Public Enum"
    ''' <summary>
    ''' LocallyModified is 0 and Committed 1 by default; Impacted is given 2 explicitly. Load maps
    ''' the status attribute values "Local Commited" and "Committed" to Committed and any other
    ''' value to LocallyModified, while SaveToWriter writes only "Committed" or "Modified".
    ''' </summary>
    Public Enum LocalStatus
        LocallyModified
        Committed
        ' Members callers name that no first-commit member is, each with a value of its own
        Impacted = 2
    End Enum

#End Region

#Region "Public Field"
    ''' <summary>
    ''' Commit sets it to Committed before saving, so the saved file carries that status; IsCommited
    ''' reads it.
    ''' </summary>
    Public Status As KNDesignMap.LocalStatus
#End Region

#Region "Private Field"
    ''' <summary>
    ''' Start node for ApplyFilter when no start nodes are given and for FindCircularRelations.
    ''' AddDMNodes uses the source map's value to choose the returned group's Root.
    ''' </summary>
    Private m_automaticRoot As String
    Private m_nodeGroups As KNDesignMapNodeGroups
    ''' <summary>
    ''' Assigned the global node cache by Initialize; no other member in this class reads it.
    ''' </summary>
    Private m_cache As KNNodeCache


    ''' <summary>
    ''' Built by PrepareTestSession and used by ClearUpTestSession to find the session's files in
    ''' the project's test folder by name prefix.
    ''' </summary>
    Private m_testKey As String = ""
    ''' <summary>
    ''' Chosen in Load by matching each view's Name with the defaultView attribute; SaveToWriter
    ''' writes its name back into that attribute.
    ''' </summary>
    Private m_defaultView As KNDesignMapView

    ''' <summary>
    ''' True between the start and end events of PropagateChanges; NotifyNodeChange raises nothing
    ''' while it is set, since PropagateChanges reports the updated IDs itself at the end.
    ''' </summary>
    Private m_isPropagating As Boolean
    ''' <summary>
    ''' Document cached by the Document getter from the project; it is filled once and then kept,
    ''' even if Project would later return another project.
    ''' </summary>
    Private m_document As KNDocument
    ''' <summary>
    ''' Document assigned through the Document setter. It takes precedence over m_document in the
    ''' Document getter and decides the result of Project.
    ''' </summary>
    Private m_setDocument As KNDocument

    ''' <summary>
    ''' Holds the "Groups" and "Circular Refs" trees built by AddGroupTree and
    ''' AddCircularPathToNodeTree, which replace an earlier tree of the same name; Load replaces the
    ''' whole list when the file has a designMapNodeTrees element.
    ''' </summary>
    Private m_nodeTrees As ArrayList = New ArrayList
    Private m_defaultNodeTree As KNDesignMapNodeTree
    ''' <summary>
    ''' Parameter set through AnalyseParameter; the impact walks compare parameters against it and
    ''' read its ID as the start and end point of links.
    ''' </summary>
    Private m_analysedParameter As KNParameter

#End Region
#End Region

    ''' <summary>
    ''' Tree names used as lookup keys: AddCircularPathToNodeTree and AddGroupTree find an existing
    ''' tree by these names and remove it before adding a rebuilt one.
    ''' </summary>
    Public Const CIRCULAR_PATH As String = "Circular Refs"
    Public Const GROUPNAME As String = "Groups"

    '------------------------------------- events ------------------------------------------------------
#Region "Event"
    ''' <summary>
    ''' Raised by NotifyNodeChange with the node ID, except while a propagation is running.
    ''' </summary>
    Event RevisionUpdated(ByVal in_nodeID As String)
    Event AppearanceChanged(ByVal in_nodeID As String)
    ''' <summary>
    ''' ChangePropagateStart and ChangePropagateEnd bracket each PropagateChanges call; the end
    ''' event carries the IDs of the nodes updated, in update order.
    ''' </summary>
    Event ChangePropagateStart()
    Event ChangePropagateEnd(ByVal in_changedNodeIDs As ArrayList)
#End Region

#Region "Property"
#Region "Viewer"
    ''' <summary>
    ''' Returns the live list, so callers that add or remove views change what SaveToWriter writes.
    ''' </summary>
    Public ReadOnly Property Views() As ArrayList
        Get
            Return m_views
        End Get
    End Property

    Public Property DefaultView() As KNDesignMapView
        Get
            Return m_defaultView
        End Get
        Set(ByVal Value As KNDesignMapView)
            m_defaultView = Value
        End Set
    End Property

#End Region

#Region "DB Stub"
    ' data stub property
    Friend Property Stub() As DranoTo.NorteVo.DesignMap
        Get
            ' convert runtime data to Stub
            Dim theStub As New DranoTo.NorteVo.DesignMap

            ' Each read builds a new stub from the current fields; the name passes through
            ' StripControlChar, and the links and node revisions come from LinksArray and
            ' NodeRevisionsArray, which give Nothing for a map without links or nodes.
            theStub.automaticRoot = m_automaticRoot
            theStub.ID = ID
            theStub.knowledgeStoreID = KnowledgeStoreID
            theStub.name = StripControlChar(Name)
            theStub.revisionScheme = RevisionScheme
            theStub.URI = URI
            theStub.links = LinksArray()
            theStub.nodeRevisions = NodeRevisionsArray()
            Return theStub
        End Get
        Set(ByVal Value As DranoTo.NorteVo.DesignMap)
            ' Writing the stub replaces m_links and m_nodes with fresh collections built from it,
            ' so nodes and links held before are dropped, while groups, views and filter stay as
            ' they were. This setter is the only place that sets m_type, which IsComponent and
            ' IsContainer read.
            Dim dmStub As DranoTo.NorteVo.DesignMap
            dmStub = Value

            m_automaticRoot = dmStub.automaticRoot
            Me.ID = dmStub.ID
            m_type = dmStub.type
            KnowledgeStoreID = dmStub.knowledgeStoreID
            Me.Name = dmStub.name
            RevisionScheme = dmStub.revisionScheme
            Me.URI = dmStub.URI
            SetLinksArray(dmStub.links)
            SetNodeRevisionsArray(dmStub.nodeRevisions)
            dmStub = Nothing
        End Set
    End Property
#End Region

    Public ReadOnly Property TestKey() As String
        Get
            Return m_testKey
        End Get
    End Property

#Region "Node Group"
    Public Property NodeGroups() As KNDesignMapNodeGroups
        Get
            Return m_nodeGroups
        End Get
        Set(ByVal Value As KNDesignMapNodeGroups)
            m_nodeGroups = Value
        End Set
    End Property

#End Region

#Region "Automatic Root Node"
    Public Property AutomaticRoot() As String
        Get
            Return m_automaticRoot
        End Get
        Set(ByVal Value As String)
            m_automaticRoot = Value
        End Set
    End Property

#End Region


#Region "Test Mode"
    Public ReadOnly Property TestMode() As Boolean
        Get
            Return m_testMode
        End Get
    End Property
#End Region

#Region "Current Components"
    Public Property CurrentLink() As KNLink
        Get
            Dim nativeLink As KNLink
            nativeLink = m_currentLink
            Return nativeLink
        End Get
        Set(ByVal Value As KNLink)
            m_currentLink = Value
        End Set
    End Property

    Public Property CurrentNode() As KNDesignMapNode
        Get
            Dim nativeNode As KNDesignMapNode
            nativeNode = m_currentNode

            Return nativeNode
        End Get
        Set(ByVal Value As KNDesignMapNode)
            m_currentNode = Value
        End Set
    End Property

#End Region

#Region "Document Property and Function"
    ''' <summary>
    ''' Checks run in order: test mode, then the ID values "KNDB0" and "INVALID_ID" or a dashboard
    ''' map, then component maps all give Nothing; next a hand-assigned document wins; only then is
    ''' the project asked. IsAutoView, CanApprove, SaveMap and SaveToWriter all go through this
    ''' getter, so each of their calls repeats these checks.
    ''' </summary>
    Public Property Document() As KNDocument
        Get
            If m_testMode Then
                'Document property shell be the same while in test mode
                Return Nothing
            End If

            ' A map fresh from the constructor has ID "KNDB0" from Initialize, so it has no
            ' document until Load, the Stub setter or code outside this class gives it another ID.
            If ID = "KNDB0" Or ID = "INVALID_ID" Or IsDashBoard Then
                Return Nothing
            ElseIf IsComponent Then
                Return Nothing
            ElseIf m_setDocument IsNot Nothing Then
                ' External manually assigned document
                Return m_setDocument
            Else
                ' The project's answer is cached only when a project is found; if Project is
                ' Nothing, m_document stays Nothing and the next read tries again.
                If m_document Is Nothing Then
                    ' If we don't have a cached document reference get it from the storage provider.
                    '   (Let the storage provider hold the value of the reference)
                    Dim theProject As KNProject = Project
                    If theProject IsNot Nothing Then
                        m_document = theProject.GetDesignMapDocument(Me)
                    End If
                End If
            End If
            Return m_document
        End Get
        Set(ByVal Value As KNDocument)
            m_setDocument = Value
        End Set
    End Property
#End Region

#Region "Filter"
    Public Property Filter() As KNDesignMapFilter
        Get
            Return m_filter
        End Get
        Set(ByVal Value As KNDesignMapFilter)
            m_filter = Value
        End Set
    End Property

#End Region

#Region "Committed or not"
    ''' <summary>
    ''' True only for the Committed status; Impacted and LocallyModified both read as not committed.
    ''' </summary>
    Public ReadOnly Property IsCommited() As Boolean
        Get
            Return Status = LocalStatus.Committed
        End Get
    End Property
#End Region

#Region "Type Property and Function"
#Region "Component Type"
    ''' <summary>
    ''' Compares the type from the last stub with ObbeRix.DesignMapType.Component. Maps built only
    ''' through the constructor or Load never pass through the Stub setter, so their m_type keeps
    ''' its initial value.
    ''' </summary>
    Public ReadOnly Property IsComponent() As Boolean
        Get
            If m_type Is Nothing Then
                ' Older data documents may not have a m_type value set.
                Return False
            ElseIf ObbeRix.DesignMapType.Component = m_type Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

#End Region

#Region "Container Type"
    Public ReadOnly Property IsContainer() As Boolean
        Get
            If m_type Is Nothing Then
                ' Older data documents may not have a m_type value set.
                Return False
            Else
                Return (ObbeRix.DesignMapType.Container = m_type)
            End If
        End Get
    End Property

#End Region

#Region "Dash Board Type"
    Public ReadOnly Property IsDashBoard() As Boolean
        Get
            Return m_isDashboard
        End Get
    End Property
#End Region
#End Region

#End Region

#Region "Public function"
    ''' <summary>
    ''' Builds a new map for the given store, or returns Nothing when g_projects has no such
    ''' project. With a node ID it seeds that node as the root, lets KNFilterClosure expand it to
    ''' in_level and forces each node to its latest revision. The store ID, system map ID and
    ''' dashboard flag are set last, so they land on whatever map the filter returned.
    ''' </summary>
    Public Shared Function GetDashBoard(ByVal in_storeID As String, ByVal in_nodeID As String, ByVal in_level As Integer) As KNDesignMap
        Dim relatedMap As KNDesignMap = Nothing
        Dim knProj As KNProject = g_projects.GetProject(in_storeID)
        If knProj IsNot Nothing Then
            relatedMap = New KNDesignMap
            relatedMap.ID = knProj.GetSystemMapID()
            ' With no node ID the dashboard map holds no nodes; only its IDs and the dashboard
            ' flag are set.
            If in_nodeID IsNot Nothing Then
                ' Focus on a single node and all it's related nodes to a level.
                relatedMap.Nodes.Add(in_nodeID, False)
                relatedMap.AutomaticRoot = in_nodeID
                Dim theClosure As New KNFilterClosure
                ' The filter's return value replaces relatedMap, which is why the ID is set again
                ' after this call rather than relying on the assignment above.
                relatedMap = theClosure.Filter(relatedMap, in_level, True)

                ' Force the latest revision for all nodes in the map.
                For Each theNode As KNDesignMapNode In relatedMap.Nodes
                    ' Every node ends on the revision KNNode.LatestRevision reports, whatever
                    ' revision the filter gave it.
                    theNode.Revision = theNode.KNNode.LatestRevision()
                Next
            End If
            relatedMap.KnowledgeStoreID = in_storeID
            relatedMap.ID = knProj.GetSystemMapID()

            'Added to indicate this is the dashboard map
            'Added Dec 2008
            relatedMap.m_isDashboard = True
        End If

        Return relatedMap
    End Function
#End Region

#Region "Public property"
    Public Property IsBrowserMap() As Boolean
        Get
            Return m_isBrowserMap
        End Get
        Set(ByVal Value As Boolean)
            m_isBrowserMap = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so AddGroupTree and AddCircularPathToNodeTree changes show up to
    ''' holders of this reference.
    ''' </summary>
    Public ReadOnly Property NodeTrees() As ArrayList
        Get
            Return m_nodeTrees
        End Get
    End Property

    Public Property DefaultNodeTree() As KNDesignMapNodeTree
        Get
            Return m_defaultNodeTree
        End Get
        Set(ByVal Value As KNDesignMapNodeTree)
            m_defaultNodeTree = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting a parameter flags every node whose KNNode has a parameter under that parameter's ID
    ''' as impacted and clears the flag on all other nodes; setting Nothing clears it on every node.
    ''' Example: analysed ID "P1" marks exactly the nodes whose Parameters("P1") is not Nothing.
    ''' </summary>
    Public Property AnalyseParameter() As KNParameter
        Get
            Return m_analysedParameter
        End Get
        Set(ByVal Value As KNParameter)
            m_analysedParameter = Value

            Dim theNode As KNDesignMapNode
            For Each theNode In m_nodes
                If m_analysedParameter IsNot Nothing AndAlso _
                    theNode.KNNode IsNot Nothing AndAlso theNode.KNNode.Parameters IsNot Nothing AndAlso _
                    theNode.KNNode.Parameters(m_analysedParameter.ID) IsNot Nothing Then
                    theNode.IsImpacted = True
                Else
                    theNode.IsImpacted = False
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Reuses one KNCondition for every node, calling SetupCondition with that node's condition
    ''' text and parameters before appending its condition sections' impact entries to inout_list.
    ''' Nodes whose Condition equals the empty string add nothing.
    ''' </summary>
    Private Sub GetImpactList(ByVal inout_list As ArrayList)
        Dim condition As New KNCondition
        Dim theNode As KNDesignMapNode
        For Each theNode In m_nodes
            Dim theNoded As KNNode = theNode.KNNode
            ' The list is never cleared here, so entries from every node accumulate in the
            ' caller's list.
            If theNoded.Condition <> "" Then
                condition.SetupCondition(theNoded.Condition, theNoded.Parameters)
                condition.ConditionSections.GetImpactList( _
                                          inout_list)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks downstream from the analysed parameter. Links leaving its ID seed out_list, then each
    ''' link in the list pulls in the links that start at its ToNodeID. For each link the node
    ''' owning the parameter is flagged by comparing that parameter with the analysed one under the
    ''' link status. m_analysedParameter must be set, and every link's Tag must be a
    ''' KNConditionSections.
    ''' </summary>
    Private Sub GetToImpactList(ByVal in_list As ArrayList, _
                                ByVal out_list As ArrayList)
        Dim theLink As KNLink
        Dim theImpactSections As KNConditionSections
        Dim theParameter As KNParameter

        Dim i As Integer
        Dim bImpacted As Boolean
        Dim statusString As String = ""

        ' Only links whose FromNodeID equals the analysed parameter's ID start the walk; links
        ' already in out_list are not added twice.
        For Each theLink In in_list
            If out_list.IndexOf(theLink) < 0 And theLink.FromNodeID = m_analysedParameter.ID Then
                out_list.Add(theLink)
            End If
        Next theLink
        ' An index loop is used because out_list grows while it is read; the IndexOf check adds
        ' each link once at most, so the loop ends after the last link that was appended.
        i = 0
        Do While i < out_list.Count
            ' for each impact link
            Dim impLink As KNLink = out_list.Item(i)
            bImpacted = False
            For Each theLink In in_list
                If out_list.IndexOf(theLink) < 0 AndAlso theLink.FromNodeID = impLink.ToNodeID Then
                    ' add all out links
                    out_list.Add(theLink)
                End If
            Next theLink
            'search for impact parameter
            theImpactSections = impLink.Tag
            ' The link's target ID is used as the parameter key inside the sections stored in the
            ' link's Tag.
            theParameter = theImpactSections.Parameters(impLink.ToNodeID)

            ' Get the underlying real node for the section's owner.
            Dim theImpactNode As KNDesignMapNode = m_nodes.Item(theImpactSections.Parameters.Node.ID)
            'find node
            theImpactNode = theImpactNode.GetFromNodeForParameter(theParameter)
            ' check condition
            Select Case impLink.Status
                ' The reason text shows the negated operator. Example: with status "<", a
                ' parameter that compares at or below the analysed one (Compare <= 0) marks the
                ' node and the reason shows ">". A status outside these four leaves bImpacted
                ' False, which clears the reason and the flag below.
                Case "<"
                    bImpacted = theParameter.Compare(m_analysedParameter) <= 0
                    statusString = ">"
                Case "<="
                    bImpacted = theParameter.Compare(m_analysedParameter) < 0

                    statusString = ">="
                Case "="
                    bImpacted = theParameter.Compare(m_analysedParameter) <> 0
                    statusString = "<>"
                Case "<>"
                    bImpacted = theParameter.Compare(m_analysedParameter) = 0

                    statusString = "="
            End Select
            ' The first impacting link writes a fresh reason; a later one for an already impacted
            ' node puts the old reason and the new parameter text, joined by the separator in the
            ' format string, into the first slot of the same format.
            If bImpacted Then
                If Not theImpactNode.IsImpacted Then
                    'out impact reason
                    theImpactNode.ImpactedReason = _
                        String.Format(GetLocalizedString("strImpactedReason"), theParameter.FormatParameter, statusString, m_analysedParameter.FormatParameter)
                Else
                    'out impact reason
                    theImpactNode.ImpactedReason = _
                        String.Format(GetLocalizedString("strImpactedReason"), String.Format("{0}\r\n{1}", theImpactNode.ImpactedReason, theParameter.FormatParameter), statusString, m_analysedParameter.FormatParameter)
                End If
            Else
                ' A non-impacting link clears both the reason and the flag, so the last link
                ' handled for a node decides its final state.
                theImpactNode.ImpactedReason = ""
            End If
            theImpactNode.IsImpacted = bImpacted
            i = i + 1
        Loop
    End Sub

    ''' <summary>
    ''' Mirror of GetToImpactList that walks upstream: links ending at the analysed parameter's ID
    ''' seed the list, and each link pulls in the links ending at its FromNodeID. The parameter
    ''' checked is the one at the link's source, and the reason shows the link's own status rather
    ''' than a negated one.
    ''' </summary>
    Private Sub GetFromImpactList(ByVal in_list As ArrayList, _
                                    ByVal out_list As ArrayList)
        Dim theLink As KNLink
        Dim theImpactSections As KNConditionSections
        Dim theParameter As KNParameter
        Dim i As Integer
        Dim bImpacted As Boolean

        ' Only links whose ToNodeID equals the analysed parameter's ID start the walk; duplicates
        ' are skipped through IndexOf.
        For Each theLink In in_list
            If out_list.IndexOf(theLink) < 0 And theLink.ToNodeID = m_analysedParameter.ID Then

                out_list.Add(theLink)
            End If
        Next theLink
        ' The same growing-list loop as in GetToImpactList; each link is appended once, so the
        ' loop ends.
        i = 0
        Do While i < out_list.Count
            bImpacted = False
            ' for each impact link
            Dim impLink As KNLink = out_list.Item(i)
            For Each theLink In in_list
                If out_list.IndexOf(theLink) < 0 AndAlso theLink.ToNodeID = impLink.FromNodeID Then
                    ' add all out links
                    out_list.Add(theLink)
                End If
            Next theLink
            'search for impact parameter
            theImpactSections = impLink.Tag
            theParameter = theImpactSections.Parameters(impLink.FromNodeID)
            ' Get the underlying real node for the section's owner.
            Dim theImpactNode As KNDesignMapNode = m_nodes.Item(theImpactSections.Parameters.Node.ID)
            'find the impact node
            theImpactNode = theImpactNode.GetFromNodeForParameter(theParameter)
            ' check condition
            Select Case impLink.Status
                ' The tests run opposite to the downstream walk. Example: with status "<", Compare
                ' >= 0 marks the node; with "<=", only a strictly greater parameter does.
                Case "<"
                    bImpacted = theParameter.Compare(m_analysedParameter) >= 0
                Case "<="
                    bImpacted = theParameter.Compare(m_analysedParameter) > 0
                Case "="
                    bImpacted = theParameter.Compare(m_analysedParameter) <> 0
                Case "<>"
                    bImpacted = theParameter.Compare(m_analysedParameter) = 0

            End Select
            ' Reason text is built as in GetToImpactList, except that impLink.Status is printed
            ' unchanged.
            If bImpacted Then
                If Not theImpactNode.IsImpacted Then
                    'out impact reason
                    theImpactNode.ImpactedReason = _
                        String.Format(GetLocalizedString("strImpactedReason"), theParameter.FormatParameter, impLink.Status, m_analysedParameter.FormatParameter)
                Else
                    'out impact reason
                    theImpactNode.ImpactedReason = _
                        String.Format(GetLocalizedString("strImpactedReason"), String.Format("{0}\r\n{1}", theImpactNode.ImpactedReason, theParameter.FormatParameter), impLink.Status, m_analysedParameter.FormatParameter)
                End If
            Else
                theImpactNode.ImpactedReason = ""
            End If
            theImpactNode.IsImpacted = bImpacted

            i = i + 1
        Loop
    End Sub
#End Region

#Region "Private property"

    ''' <summary>
    ''' Converts m_links.ToArray() into stub objects through each link's Stub property. The
    ''' one-element array declared first is only a placeholder: with links it is resized to fit
    ''' exactly, and without links the function returns Nothing.
    ''' </summary>
    Private Function LinksArray() As DranoTo.NorteVo.DesignMapLink()
        Dim a_links(0) As DranoTo.NorteVo.DesignMapLink
        Dim i As Integer
        Dim theLinkArray As ArrayList = m_links.ToArray()
        If theLinkArray.Count > 0 Then
            Dim theLink As KNLink
            ' Resized to Count - 1 as the upper bound, so three links give indexes 0 to 2.
            ReDim a_links(theLinkArray.Count - 1)
            For i = 0 To theLinkArray.Count - 1
                theLink = theLinkArray(i)
                a_links(i) = theLink.Stub
            Next i
            Return a_links
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces m_links with a new collection bound to this map and wraps each stub in a new KNLink
    ''' through its Stub setter. Any exception ends the loop quietly, so links added before it stay
    ''' and the rest are not loaded.
    ''' </summary>
    Private Sub SetLinksArray(ByVal in_links() As DranoTo.NorteVo.DesignMapLink)
        Dim i As Integer
        Dim theLink As KNLink
        m_links = New KNDesignMapLinks
        m_links.DesignMap = Me
        If in_links IsNot Nothing Then
            Try
                ' UBound gives the last index, so a stub array of length 4 runs i from 0 to 3.
                For i = 0 To UBound(in_links)
                    theLink = New KNLink
                    theLink.Stub = in_links(i)
                    m_links.AddReference(theLink)
                Next
            Catch ex As System.Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One entry per node, in the order m_nodes enumerates them, carrying the node ID, its revision
    ''' and UpToDate as the negation of IsOutOfDate. Returns Nothing when the map has no nodes.
    ''' </summary>
    Private Function NodeRevisionsArray() As DranoTo.NorteVo.DesignMapNodeRevision()
        Dim i As Integer
        Dim theDesignMap As KNDesignMapNode
        Dim nodeRevisions() As DranoTo.NorteVo.DesignMapNodeRevision
        Dim nodeRevisionsResult() As DranoTo.NorteVo.DesignMapNodeRevision = Nothing

        If m_nodes.Count > 0 Then

            ReDim nodeRevisions(m_nodes.Count - 1)
            i = 0
            For Each theDesignMap In m_nodes
                nodeRevisions(i) = New NorteVo.DesignMapNodeRevision
                nodeRevisions(i).nodeID = theDesignMap.ID
                nodeRevisions(i).nodeRevision = theDesignMap.Revision
                ' The stored flag is the inverse of IsOutOfDate, so an out-of-date node is saved
                ' with UpToDate False.
                nodeRevisions(i).UpToDate = Not theDesignMap.IsOutOfDate
                i = i + 1
            Next
            nodeRevisionsResult = nodeRevisions
        End If

        Return nodeRevisionsResult
    End Function

    ''' <summary>
    ''' Replaces m_nodes with a new collection bound to this map and creates each node from its ID
    ''' and revision only; the UpToDate flag in the stub is not read. An exception stops the loop
    ''' and keeps the nodes already added.
    ''' </summary>
    Private Sub SetNodeRevisionsArray(ByVal in_nodeRevisions() As DranoTo.NorteVo.DesignMapNodeRevision)
        Dim i As Integer
        m_nodes = New KNDesignMapNodes
        m_nodes.DesignMap = Me

        If in_nodeRevisions IsNot Nothing Then
            Try
                For i = 0 To UBound(in_nodeRevisions)
                    ' Each node is built from the stub pair alone; its KNNode content comes later
                    ' from elsewhere, for example the node cache call in Load.
                    m_nodes.Add(New KNDesignMapNode(in_nodeRevisions(i).nodeID, in_nodeRevisions(i).nodeRevision))
                Next
            Catch ex As System.Exception
            End Try
        End If
    End Sub
#End Region


    ''' <summary>
    ''' A hand-assigned document decides the project; otherwise the store ID is looked up in
    ''' g_projects. With neither, the result is Nothing, which also keeps the Document getter from
    ''' caching anything.
    ''' </summary>
    Public ReadOnly Property Project() As KNProject
        Get
            If m_setDocument IsNot Nothing Then
                '   Backwards compatibility when m_setDocument is assigned
                Return m_setDocument.Project
            ElseIf KnowledgeStoreID Is Nothing Then
                Return Nothing
            Else
                Return g_projects.GetProject(KnowledgeStoreID)
            End If
        End Get
    End Property


#Region "Test mode"

    ''' <summary>
    ''' True from the start of StartTestMode until its last step. If a step in between throws,
    ''' nothing here resets it.
    ''' </summary>
    Private m_testModeStarting As Boolean = False

    Public Property TestModeStarting() As Boolean
        Get
            Return m_testModeStarting
        End Get
        Set(ByVal Value As Boolean)
            m_testModeStarting = Value
        End Set
    End Property
    ''' <summary>
    ''' Order matters here: PrepareTestSession must run before CreateTestNode, because it creates
    ''' the OpenTestDocumentTable that call receives; the test links follow, the mode flag is set,
    ''' and only then is every node updated. Missing application linkers are reported, but test mode
    ''' still starts.
    ''' </summary>
    Public Sub StartTestMode()

        If m_testMode Then
            'no nested test
            KNMsgBox("DesignMapInTestMode")
            Return
        Else
            m_testModeStarting = True

        End If

        ' Collects the legacy object types that g_applicationLinkers cannot serve, one entry per
        ' type.
        Dim theMissingLinkers As Collection = MissingLinkers()
        'check if every nodes have linkers associated
        Dim missingApp As String = ""
        If theMissingLinkers.Count > 0 Then
            Dim theLnkObj As KNLegacyObjectType

            For Each theLnkObj In theMissingLinkers
                ' Mid with start 8 drops the first seven characters of each type name before it is
                ' added to the message.
                missingApp = missingApp & " " & Mid(theLnkObj.Name, 8)
            Next
            'pop up the missing linker dialog
            KNMsgBox("MissignApplicationLinkers", missingApp)
        End If
        'create a test key
        PrepareTestSession()
        'create test nodes
        m_nodes.CreateTestNode(OpenTestDocumentTable)

        'create test link
        m_links.CreateTestLink()
        'set the test mode flag
        m_testMode = True

        ' Runs after m_testMode is set, so the node updates already see the map in test mode.
        InternalPropagateChange()
        m_testModeStarting = False
    End Sub

    ''' <summary>
    ''' A single list is handed to every node's SyncTestNodeWithLinkedObj call, so entries one node
    ''' adds are visible to the nodes that follow.
    ''' </summary>
    Public Sub RefreshInTestMode()
        Dim theNode As KNDesignMapNode
        Dim processCheckedoutDocs As New ArrayList
        For Each theNode In m_nodes
            theNode.SyncTestNodeWithLinkedObj(processCheckedoutDocs)
        Next
    End Sub

    ''' <summary>
    ''' Updates every node once, in m_nodes order, with fresh empty answer and document lists;
    ''' unlike PropagateChanges it does not order nodes by their links.
    ''' </summary>
    Private Sub InternalPropagateChange()
        Dim theNode As KNDesignMapNode
        For Each theNode In m_nodes
            theNode.UpdateFromTransferedParamters(New ArrayList, New ArrayList)
        Next
    End Sub

    ''' <summary>
    ''' Sets the key, resets the open test document table and returns the key, which StartTestMode
    ''' does not use.
    ''' </summary>
    Private Function PrepareTestSession() As String
        Dim ts As String
        ' The key joins "$", the day of the year, "." and the seconds since midnight rounded by
        ' CInt. Example: day 45 at 10:00:00 gives "$45.36000".
        ts = "$" & Now.DayOfYear & "." & CInt(Now.TimeOfDay.TotalSeconds)
        m_testKey = ts

        OpenTestDocumentTable = New Hashtable
        Return ts
    End Function

    ''' <summary>
    ''' Deletes every file in the project's test folder whose name matches the session key followed
    ''' by ".*". Any exception, such as a missing project or a locked file, ends the deletion
    ''' silently and leaves the remaining files.
    ''' </summary>
    Private Sub ClearUpTestSession()
        Try
            Dim files() As String
            ' Project must not be Nothing here; if it is, the exception is caught below and no
            ' file is deleted.
            files = System.IO.Directory.GetFiles(Project.TestPath, m_testKey & ".*")
            Dim i As Integer
            For i = 0 To files.Length - 1
                System.IO.File.Delete(files(i))
            Next


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Does nothing outside test mode. Otherwise each node with a legacy object has its document
    ''' handed to the matching application linker and closed; then the session files are deleted and
    ''' test mode ends. Nodes whose linker is absent are left open.
    ''' </summary>
    Friend Sub AcceptTestResult()
        If m_testMode Then
            Dim theNode As KNDesignMapNode
            For Each theNode In m_nodes
                If theNode.KNNode.LegacyObject IsNot Nothing Then
                    Dim theAppLinker As ApplicationLinker
                    theAppLinker = g_applicationLinkers.GetApplicationLinker(theNode.KNNode.LegacyObject.LegacyObjectType)
                    If theAppLinker IsNot Nothing Then
                        theAppLinker.SetDocument(theNode.KNNode.LegacyObject.Document)
                        theAppLinker.CloseDocument()

                    End If
                End If
            Next
            ClearUpTestSession()
            m_testMode = False
        End If


    End Sub

    ''' <summary>
    ''' Performs the same steps as AcceptTestResult: closes each node's legacy document through its
    ''' linker, deletes the session files and leaves test mode; outside test mode it does nothing.
    ''' </summary>
    Public Sub RejectTestResult()
        If m_testMode Then
            Dim theNode As KNDesignMapNode
            For Each theNode In m_nodes
                If theNode.KNNode.LegacyObject IsNot Nothing Then
                    Dim theAppLinker As ApplicationLinker
                    theAppLinker = g_applicationLinkers.GetApplicationLinker(theNode.KNNode.LegacyObject.LegacyObjectType)
                    If theAppLinker IsNot Nothing Then
                        theAppLinker.SetDocument(theNode.KNNode.LegacyObject.Document)
                        theAppLinker.CloseDocument()

                    End If
                End If
            Next

            ClearUpTestSession()
            m_testMode = False

        End If
    End Sub


    ''' <summary>
    ''' Returns the legacy object types for which no application linker is registered, keyed by type
    ''' name. On Error Resume Next is active for the whole function, so adding a second node of the
    ''' same absent type fails on the duplicate key and is skipped, and each type appears once.
    ''' </summary>
    Private Function MissingLinkers() As Collection

        On Error Resume Next

        Dim missing As New Collection

        Dim theNode As KNDesignMapNode
        Dim theAL As ApplicationLinker


        For Each theNode In m_nodes
            Dim theNoded As KNNode = theNode.KNNode
            If theNoded Is Nothing Then
                Continue For
            End If
            If theNoded.LegacyObject IsNot Nothing Then
                'check if there is an application found for the node
                theAL = g_applicationLinkers.GetApplicationLinker(theNoded.LegacyObject.LegacyObjectType)
                If theAL Is Nothing Then
                    ' Key and item are both taken from the same type, so the Collection keeps one
                    ' entry per type name.
                    missing.Add(theNoded.LegacyObject.LegacyObjectType, theNoded.LegacyObject.LegacyObjectType.Name)
                End If
                theAL = Nothing
            End If
        Next

        Return missing

    End Function
#End Region

#Region "Add or Remove DesignMapNodeGroup"
    ''' <summary>
    ''' Outside test mode it copies the CPM's design map into this one, cloning each node rather
    ''' than reusing legacy objects and without a document map. In test mode it returns an empty
    ''' group and leaves the map untouched.
    ''' </summary>
    Public Function AddCPM(ByVal in_cpm As KNCPM) As KNDesignMapNodeGroup
        Dim theCloneGroup As KNDesignMapNodeGroup
        If Not m_testMode Then
            ' Don't use useOriginalLegacy = true, this would require a fixed changes to handle removal.
            theCloneGroup = AddDesignMap(in_cpm.GetDesignMap(), False, Nothing, False)
        Else
            theCloneGroup = New KNDesignMapNodeGroup(Me)
        End If

        Return theCloneGroup
    End Function


    ''' <summary>
    ''' Returns an empty group when there is no source map or when test mode is on, showing a
    ''' message in the latter case; otherwise AddDMNodes fills the group. The returned group is not
    ''' added to NodeGroups here; only the copies of the source map's own groups are.
    ''' </summary>
    Public Function AddDesignMap(ByVal in_designMap As KNDesignMap, _
                                 ByVal useOriginalLegacy As Boolean, _
                                 ByVal legacyMap As Hashtable, _
                                 ByVal cloneOwnedOnly As Boolean) As KNDesignMapNodeGroup

        Dim designMapNodeGroup As New KNDesignMapNodeGroup(Me)
        ' Nothing in, empty group out, with no message and no change to this map.
        If in_designMap Is Nothing Then
            Return designMapNodeGroup
        ElseIf m_testMode Then
            KNMsgBox("NotSupportedInTestMode")
            Return designMapNodeGroup
        End If

        AddDMNodes(in_designMap, designMapNodeGroup, useOriginalLegacy, legacyMap, cloneOwnedOnly)
        Return designMapNodeGroup
    End Function

    ' copy the design map to the current map starting at in_node
    ' a designmap will have the same knowledge profile IDs as the master
    ' use display text clones the display text of the vertix (requires a DM to be open with the target object)
    Private Sub AddDMNodes(ByVal in_designMap As KNDesignMap, _
                           ByRef out_designMapNodeGroup As KNDesignMapNodeGroup, _
                           ByVal useOriginalLegacy As Boolean, _
                           ByVal legacyMap As Hashtable, _
                           ByVal cloneOwnedOnly As Boolean)

        ' Copies a whole map in four passes: parameters through CloneDMParameters, nodes in
        ' creation order, links between copied nodes, then the source's node groups. A hashtable
        ' from source node ID to copy ID ties the passes together, so links and groups are copied
        ' only when both of their ends were copied.
        Dim i As Integer
        Dim theOldNode As KNDesignMapNode
        Dim theNewNode As KNDesignMapNode
        Dim paraIDMap As New ArrayList
        Dim docIDMap As New Hashtable

        If in_designMap IsNot Nothing Then


            If m_testMode Then
                Exit Sub
            End If

            ' Gives one clone per distinct source parameter and records source-to-clone IDs in
            ' paraIDMap, which CloneNode then reads to reuse those clones and remap references.
            Dim newParameters As KNParameters = CloneDMParameters(in_designMap, paraIDMap)

            i = 0
            ' Asking for the first Count nodes returns all nodes in creation order, so the
            ' insertion times set below keep the source order.
            Dim themap As KNDesignMapNodes = in_designMap.Nodes.GetFirstNCreatedNodes(in_designMap.Nodes.Count)
            Dim theNode As KNNode
            'a map from in_designMap node id to creaed clone node id
            Dim srcIDtoCloneID As Hashtable = New Hashtable
            'the insertion time of the node

            Dim theTime As Date = Now
            For Each theOldNode In themap

                ' Unless original legacy objects are reused, component nodes are copied as group
                ' nodes.
                If useOriginalLegacy = False And theOldNode.KNNode.NodeType.IsComponent Then

                    ' Create clone of node and this child clone design map.

                    Dim newParameters1 As New KNParameters


                    ' Component nodes are cloned like others, then retyped below so that they
                    ' appear as group nodes in this map.
                    theNode = CloneNode(theOldNode.KNNode, _
                                        paraIDMap, _
                                        legacyMap, _
                                        newParameters, _
                                        True, _
                                        useOriginalLegacy)
                    theNewNode = Nodes.Item(theNode.ID)
                    'change the cloned entity node to grpup node
                    Dim aGroupNodeType As KNNodeType

                    ' The first node type reporting IsGroup is used; if g_nodeTypes has none, the
                    ' node keeps its component type.
                    For Each aGroupNodeType In g_nodeTypes
                        If aGroupNodeType.IsGroup Then
                            theNewNode.KNNode.NodeType = aGroupNodeType
                            Exit For
                        End If
                    Next
                Else
                    ' Generate a 1:1 clone of node from the original design map.
                    If cloneOwnedOnly And Not theOldNode.KNNode.OwnerID = in_designMap.ID Then
                        ' When only owned nodes are cloned, a node owned by another map is shared
                        ' as the same object, so its KNNode keeps that owner and later changes
                        ' show up in both maps.
                        theNode = theOldNode.KNNode
                        theNewNode = theOldNode
                        m_nodes.Add(theOldNode) 'should add in this case

                    Else
                        theNode = CloneNode(theOldNode.KNNode, _
                                     paraIDMap, _
                                     legacyMap, _
                                     newParameters, _
                                     True, _
                                     useOriginalLegacy)

                        theNewNode = Nodes.Item(theNode.ID)
                    End If

                End If

                ' The new or shared node joins the returned group before its placement and display
                ' settings are copied from the source node.
                out_designMapNodeGroup.AddNode(theNewNode)
                ' Each copy gets the start time plus its position in seconds, giving strictly
                ' rising times in source order. Example: the third node copied gets start time
                ' plus 2 seconds.
                theNewNode.InsertTime = theTime.AddSeconds(i)
                theNewNode.SuggestedLocation = theOldNode.SuggestedLocation
                If Not theOldNode.DisplayProperty Is Nothing Then
                    theNewNode.DisplayProperty = theOldNode.DisplayProperty.Clone(theNewNode)
                End If

                ' Add the copied root to the target root location.
                i = i + 1
                ' The copy of the source map's root becomes the group's Root, so the caller can
                ' locate the entry point of the inserted nodes.
                If theOldNode.ID = in_designMap.AutomaticRoot Then
                    out_designMapNodeGroup.Root = theNode.ID
                End If

                ' Hashtable.Add throws on a repeated key, so a source map listing the same node ID
                ' twice stops the copy at that point.
                srcIDtoCloneID.Add(theOldNode.ID, theNode.ID)

            Next

            Dim aDesignMapLink As KNLink, aNewDesignMapLink As KNLink
            Dim theSourceid As String, theTargetId As String

            ' Only the link type and both end IDs are carried over; other link fields start at
            ' their defaults. Each copied link goes into this map's Links and into the returned
            ' group.
            For Each aDesignMapLink In in_designMap.Links

                theSourceid = srcIDtoCloneID(aDesignMapLink.FromNodeID)
                theTargetId = srcIDtoCloneID(aDesignMapLink.ToNodeID)
                ' A Hashtable returns Nothing for an absent key, so a link with an end outside the
                ' copied nodes is skipped.
                If Not (theSourceid Is Nothing Or theTargetId Is Nothing) Then
                    aNewDesignMapLink = New KNLink
                    aNewDesignMapLink.LinkType = aDesignMapLink.LinkType
                    aNewDesignMapLink.FromNodeID = theSourceid
                    aNewDesignMapLink.ToNodeID = theTargetId

                    Links.Add(aNewDesignMapLink, False, False)
                    out_designMapNodeGroup.AddLink(aNewDesignMapLink)
                End If

            Next aDesignMapLink

            Dim theGroup As KNDesignMapNodeGroup
            Dim theCloneGroup As KNDesignMapNodeGroup
            ' Groups are keyed by their top node's ID, so a source group whose top node was copied
            ' becomes a new group with the copy's ID; groups whose top node was not copied are
            ' dropped.
            For Each theGroup In in_designMap.NodeGroups
                theCloneGroup = New KNDesignMapNodeGroup(Me)
                ' The new group object is created before this check, so for dropped groups it is
                ' simply discarded.
                theSourceid = srcIDtoCloneID(theGroup.ID)
                If Not (theSourceid Is Nothing) Then

                    theCloneGroup.ID = theSourceid
                    'clone nodes
                    Dim theNodeInGroup As KNDesignMapNode
                    ' Group members are looked up in this map by copy ID and skipped when either
                    ' the mapping or the node is absent.
                    For Each theNodeInGroup In theGroup.Nodes
                        theTargetId = srcIDtoCloneID(theNodeInGroup.ID)
                        If Not theTargetId Is Nothing Then
                            Dim theCloneNode As KNDesignMapNode
                            theCloneNode = m_nodes.Item(theTargetId)
                            If Not theCloneNode Is Nothing Then
                                theCloneGroup.AddNode(theCloneNode)
                            End If
                        End If
                    Next


                    'clone links
                    For Each aDesignMapLink In theGroup.Links
                        theSourceid = srcIDtoCloneID(aDesignMapLink.FromNodeID)
                        theTargetId = srcIDtoCloneID(aDesignMapLink.ToNodeID)
                        If Not (theSourceid Is Nothing Or theTargetId Is Nothing) Then
                            aNewDesignMapLink = New KNLink
                            aNewDesignMapLink.LinkType = aDesignMapLink.LinkType
                            aNewDesignMapLink.FromNodeID = theSourceid
                            aNewDesignMapLink.ToNodeID = theTargetId

                            theCloneGroup.AddLink(aNewDesignMapLink)
                        End If

                    Next aDesignMapLink

                    ' Group links are copied into the group only, not into this map's Links; the
                    ' map-level copies were already made above.
                    NodeGroups.Add(theCloneGroup)
                End If

            Next


        Else
            KNMsgBox("NotSupportedInTestMode")
        End If
    End Sub

    ' Creates clones of parameters.
    Private Function CloneDMParameters(ByVal in_dm As KNDesignMap, _
                                       ByVal out_paraIDMap As ArrayList) As KNParameters
        ' At this time we know we need to support clones through clone.

        Dim cloneParameters As New KNParameters

        ' Clones each distinct parameter of the source map once, including condition parameters.
        ' FindIDMap keeps a parameter shared by several nodes from being cloned twice. Example:
        ' nodes A and B both holding "P7" give one clone and one map entry.
        Dim srcParameters As KNParameters
        Dim srcParameter As KNParameter
        Dim cloneParameter As KNParameter
        Dim dmNode As KNDesignMapNode
        Dim theParaIDMap As KNIDMap

        For Each dmNode In in_dm.Nodes
            srcParameters = dmNode.KNNode.Parameters
            For Each srcParameter In srcParameters
                ' Linear search through the map list, so the cost grows with the number of
                ' parameters already mapped.
                theParaIDMap = FindIDMap(srcParameter.ID, out_paraIDMap)
                If theParaIDMap Is Nothing Then
                    theParaIDMap = New KNIDMap
                    cloneParameter = srcParameter.Clone()
                    cloneParameter.ID = "KNDB0"
                    ' The ID recorded as MappedID is read back from the collection after Add, so
                    ' whatever ID Add gives the clone is the one later lookups use.
                    Dim cloneParameterIdx As Integer = cloneParameters.Add(cloneParameter)
                    cloneParameter = cloneParameters.Item(cloneParameterIdx)
                    theParaIDMap.ID = srcParameter.ID
                    theParaIDMap.MappedID = cloneParameter.ID
                    out_paraIDMap.Add(theParaIDMap)
                End If
            Next srcParameter

            ' Add the condition parameter if needed.
            srcParameter = dmNode.KNNode.ConditionParameter
            If srcParameter IsNot Nothing Then
                theParaIDMap = FindIDMap(srcParameter.ID, out_paraIDMap)
                If theParaIDMap Is Nothing Then
                    theParaIDMap = New KNIDMap
                    cloneParameter = srcParameter.Clone()
                    cloneParameter.ID = "KNDB0"

                    Dim cloneParameterIdx As Integer = cloneParameters.Add(cloneParameter)
                    cloneParameter = cloneParameters.Item(cloneParameterIdx)

                    theParaIDMap.ID = srcParameter.ID
                    theParaIDMap.MappedID = cloneParameter.ID
                    out_paraIDMap.Add(theParaIDMap)
                End If
            End If

        Next dmNode

        Return cloneParameters

    End Function

    ''' <summary>
    ''' Copies the map by writing it to XML and loading that text into a new map, then sets the
    ''' store ID, name, URI and root directly. The Document reference and in-memory state not
    ''' written to XML are not carried over.
    ''' </summary>
    Public Function Clone() As KNDesignMap
        Dim clonedMap As New KNDesignMap

        ' The XML getter calls SaveToWriter, which first runs FixComponentGroups on this map, so
        ' cloning can add groups to the source as well; the load sets the clone's ID from the
        ' mapID attribute.
        clonedMap.XML = XML

        clonedMap.KnowledgeStoreID = KnowledgeStoreID
        clonedMap.Name = Name
        clonedMap.URI = URI
        clonedMap.m_automaticRoot = m_automaticRoot
        Return clonedMap
    End Function

    ' Clones the given node to the Current Design Map and adds it to the given
    ' KNDesignMapNodeGroup as the previous node.
    Public Function CloneNode(ByVal in_node As KNNode, _
                              ByVal out_paraIDMap As ArrayList, _
                              ByVal inout_docIDMap As Hashtable, _
                              ByVal inout_newParameters As KNParameters, _
                              ByVal in_cloneDocument As Boolean, _
                              ByVal in_reuseLegacy As Boolean) As KNNode

        ' Nodes.Add creates a node of the same type and returns its index, which is used to fetch
        ' the new design map node and its KNNode.
        Dim dm As KNDesignMapNode = Nodes(Nodes.Add(in_node.NodeType, False))
        Dim theNode As KNNode = dm.KNNode

        theNode.DisplayText = in_node.DisplayText
        theNode.ShortText = in_node.ShortText

        theNode.Status = in_node.Status


        ' Clone Parameters
        Dim srcNodeParameters As KNParameters = in_node.Parameters
        Dim srcNodeParameter As KNParameter
        Dim cloneNodeParameter As KNParameter
        Dim newParaIDMap As KNIDMap

        ' Clone Parameters
        For Each srcNodeParameter In srcNodeParameters
            ' Default parameters are left out, since the node type's profile adds them to the new
            ' node.
            If srcNodeParameter.IsDefault Then
                'ignore it, default parameter will be added by profile
                Continue For
            End If
            ' A mapped parameter is cloned only when its mapped counterpart exists in
            ' inout_newParameters and takes that counterpart's ID; otherwise nothing is added for
            ' it. A set ReferenceID is remapped through the same map, and a reference outside it
            ' clears the clone's value.
            newParaIDMap = FindIDMap(srcNodeParameter.ID, out_paraIDMap)
            If newParaIDMap IsNot Nothing Then
                ' Need to map to a cloned parameter.

                Dim secondNodeParameter As KNParameter = inout_newParameters.Item(newParaIDMap.MappedID)

                If secondNodeParameter IsNot Nothing Then
                    cloneNodeParameter = srcNodeParameter.Clone()
                    cloneNodeParameter.ID = secondNodeParameter.ID

                    ' Attach the clone to the node unless the source doesn't have it's references.
                    If srcNodeParameter.ReferenceID <> "" Then
                        ' Example: source ReferenceID "R1" mapped to "R9" gives the clone
                        ' ReferenceID "R9"; an unmapped "R1" leaves the reference as cloned but
                        ' clears the value.
                        Dim refParaIDMap As KNIDMap = FindIDMap(srcNodeParameter.ReferenceID, out_paraIDMap)
                        If refParaIDMap IsNot Nothing Then
                            ' Clone the value and relationship.
                            cloneNodeParameter.ReferenceID = refParaIDMap.MappedID
                        Else
                            'src parameter's reference parameter is not in the dm
                            cloneNodeParameter.Value = ""
                        End If
                    End If

                    theNode.Parameters.Add(cloneNodeParameter)
                End If
            Else
                ' We can directly add it to the node but need to add the mapping
                ' information so that we can map relationships correctly if needed.

                Dim realNodeParameter As KNParameter
                ' First time this parameter is seen: it is cloned into the node, the stored object
                ' is also pushed into inout_newParameters, and the ID pair is recorded so later
                ' nodes sharing it map to this clone.
                newParaIDMap = New KNIDMap
                cloneNodeParameter = srcNodeParameter.Clone()
                cloneNodeParameter.ID = "KNDB0"

                Dim realNodeParameterIdx As Integer = theNode.Parameters.Add(cloneNodeParameter)
                realNodeParameter = theNode.Parameters.Item(realNodeParameterIdx)
                inout_newParameters.Add(realNodeParameter)

                newParaIDMap.ID = srcNodeParameter.ID
                newParaIDMap.MappedID = realNodeParameter.ID
                out_paraIDMap.Add(newParaIDMap)
            End If

        Next srcNodeParameter

        ' The condition is parsed against the source node's parameters, then CloneCondition
        ' rewrites its parameter IDs through out_paraIDMap; this needs the parameter loop above to
        ' have filled the map first.
        Dim newCustomerizedCondition As New KNCondition
        newCustomerizedCondition.SetupCondition(in_node.Condition, in_node.Parameters)
        ' Conditional looks are cloned with the same ID map and attached to the new node, so they
        ' reference the cloned parameters.
        theNode.Condition = newCustomerizedCondition.CloneCondition(out_paraIDMap)
        ' Clone conditional looks if any.
        If in_node.ConditionalLooks IsNot Nothing Then
            Dim clonedConditionScenes As New ArrayList

            Dim srcConditionScene As KNBlockDynamicLook

            For Each srcConditionScene In in_node.ConditionalLooks
                If Not srcConditionScene Is Nothing Then
                    clonedConditionScenes.Add(srcConditionScene.Clone(out_paraIDMap, theNode))
                End If
            Next

            theNode.ConditionalLooks = clonedConditionScenes
        End If

        ' Clone condition parameter
        If in_node.ConditionParameter IsNot Nothing Then
            Dim theNewConditionPara As New KNParameter
            ' The condition parameter is recreated only when its ID was mapped; CloneDMParameters
            ' maps condition parameters, so copies made through AddDMNodes find it.
            Dim paraIDMapNew As KNIDMap = FindIDMap(in_node.ConditionParameter.ID, out_paraIDMap)
            If paraIDMapNew IsNot Nothing Then
                theNewConditionPara.ID = paraIDMapNew.MappedID
                theNewConditionPara.Name = in_node.ConditionParameter.Name
                theNewConditionPara.Value = in_node.ConditionParameter.Value
                theNode.ConditionParameter = theNewConditionPara
            End If


        End If

        ' Clone Link code
        Dim cloneDM As KNDocument = Nothing
        ' On Error Resume Next stays active from here to the end of the function, so a failure in
        ' document handling or in the version step below does not stop the clone from being
        ' returned.
        If in_node.LegacyObject IsNot Nothing And in_cloneDocument Then
            On Error Resume Next

            ' Check options on how to clone the document.
            If in_reuseLegacy Then
                ' Reusing shares the very same legacy object, so the new and the source node point
                ' at one object.
                theNode.LegacyObject = in_node.LegacyObject
            Else
                ' Without reuse, a cloned document must already be listed in inout_docIDMap under
                ' the source document's ID; with no map or no entry the new node gets no legacy
                ' object.
                If inout_docIDMap IsNot Nothing Then
                    Dim docForIDMap As KNDocument = in_node.LegacyObject.Document
                    cloneDM = inout_docIDMap.Item(docForIDMap.ID)
                    If cloneDM IsNot Nothing Then
                        ' Use the cloned document.
                        Dim theLeg As New KNLegacyObject
                        theLeg.LegacyObjectType = in_node.LegacyObject.LegacyObjectType
                        theLeg.Document = cloneDM
                        theLeg.Reference = in_node.LegacyObject.Reference
                        theNode.LegacyObject = theLeg

                    End If
                End If
            End If
        End If

        ' Userful direction information is not copied we are not cloning a document.          
        If cloneDM Is Nothing Then
            ' Runs whenever no cloned document was used, including the reuse case, because cloneDM
            ' is set only on the document map path; every parameter then loses its Direction and
            ' Reference.
            Dim aNodeParameter As KNParameter
            For Each aNodeParameter In theNode.Parameters()
                aNodeParameter.Direction = ""
                aNodeParameter.Reference = ""
            Next
        End If

        ' Ownership moves to this map before the new version is created, so the version belongs to
        ' this map's node.
        theNode.OwnerID = ID
        ' The design map node is pinned to the revision the new version produced.
        theNode.CreateNewVersion(False, New ArrayList)
        dm.Revision = theNode.LatestRevision
        Return theNode
    End Function

    ''' <summary>
    ''' Returns the first entry whose ID equals in_ID, or Nothing; a linear scan each call.
    ''' </summary>
    Private Function FindIDMap(ByVal in_ID As String, _
                                 ByVal in_map As ArrayList) As KNIDMap
        Dim newParaIDMap As KNIDMap
        Dim resultParaIDMap As KNIDMap = Nothing
        For Each newParaIDMap In in_map
            If in_ID = newParaIDMap.ID Then
                resultParaIDMap = newParaIDMap
                Exit For
            End If
        Next newParaIDMap
        Return resultParaIDMap
    End Function

    ''' <summary>
    ''' Linear scan returning the first document whose ID matches, or Nothing.
    ''' </summary>
    Private Function FindDocment(ByVal in_ID As String, _
                                 ByVal in_docs As ArrayList) As KNDocument
        Dim j As Integer
        For j = 0 To in_docs.Count - 1
            If CType(in_docs.Item(j), KNDocument).ID = in_ID Then
                Return in_docs.Item(j)
            End If
        Next

        Return Nothing
    End Function

    Private m_accessMaskResolved As Boolean = False
    Private m_accessMask As ObbeRix.DMAccessRightFlags = 0
    ''' <summary>
    ''' Answer from the access mask. A cached mask answers at once. Without a document or ID the
    ''' result is True and nothing is cached; an ID that System.Guid cannot parse caches a mask of
    ''' approve only; with no client the result is True uncached; a server answer is cached; a
    ''' server exception gives False uncached.
    ''' </summary>
    Public Function CanApprove() As Boolean
        ' Once resolved, the mask is reused for the life of this object even if the document
        ' changes.
        If m_accessMaskResolved Then
            Return ((m_accessMask And ObbeRix.DMAccessRightFlags.dmApprove) <> 0)
        End If

        ' Assigning the function name sets the value returned by each Exit Function below.
        CanApprove = True

        If Document Is Nothing OrElse Document.ID Is Nothing Then
            Exit Function
        End If

        ' A Guid value is needed for the server query; the Try below catches IDs that are not in
        ' Guid form.
        Dim g As New System.Guid
        Try
            g = New System.Guid(Document.ID)
        Catch ex As Exception
            ' Non-Guid document IDs are treated as approvable, and that decision is cached.
            m_accessMask = ObbeRix.DMAccessRightFlags.dmApprove
            m_accessMaskResolved = True
            Exit Function
        End Try

        ' Always give proxy client or when selecting client.        
        Dim theKNC As KNClient = g_system.GetClient()
        ' Without a client the function returns True without caching, so the next call tries
        ' again.
        If theKNC Is Nothing Then
            Exit Function
        Else
            Try
                ' Reach for the connected server.
                m_accessMask = theKNC.SelectAccessMaskByUser(-1, ObbeRix.DMAccessObjectType.dmObjDocument, g)

                ' Only a successful server answer is cached; the access right is then read from
                ' the dmApprove bit.
                m_accessMaskResolved = True
                Return ((m_accessMask And ObbeRix.DMAccessRightFlags.dmApprove) <> 0)
            Catch ex As Exception
                ' A failed query gives False and leaves the mask unresolved, so the next call asks
                ' the server again.
                Return False
            End Try
        End If
    End Function

#End Region

#Region "Notification Function"
    ''' <summary>
    ''' Suppressed during propagation, since PropagateChanges reports all updated node IDs in its
    ''' ChangePropagateEnd event.
    ''' </summary>
    Public Sub NotifyNodeChange(ByVal in_nodeID As String)
        'notify that revision of the node has changed, used in Linker
        If m_isPropagating Then
            'ignore, it will be handeled by prepagatechange
            Exit Sub
        End If
        RaiseEvent RevisionUpdated(in_nodeID)
    End Sub

    Public Sub NotifyNodeAppearanceChange(ByVal in_nodeID As String)

        RaiseEvent AppearanceChanged(in_nodeID)
    End Sub

#End Region

    ''' <summary>
    ''' Collects links whose source or target node is absent from m_nodes and removes them after the
    ''' scan, since removing inside the For Each would change the collection being walked. A link
    ''' with both ends absent is collected twice. Returns False on any exception; Commit ignores the
    ''' result.
    ''' </summary>
    Private Function CheckLinks() As Boolean
        Dim theLink As KNLink
        Dim theDeadLinks As New ArrayList
        Try
            For Each theLink In m_links
                If m_nodes.Item(theLink.FromNodeID) Is Nothing Then
                    theDeadLinks.Add(theLink)
                End If
                If m_nodes.Item(theLink.ToNodeID) Is Nothing Then
                    theDeadLinks.Add(theLink)
                End If
            Next

            'remove dead links
            For Each theLink In theDeadLinks
                ' The False argument is passed to every removal; what it selects lies in
                ' KNDesignMapLinks.
                m_links.Remove(theLink, False)
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "Design Map Methods"
    ''' <summary>
    ''' Every construction goes through Initialize, so a new map starts with bound empty collections
    ''' and ID "KNDB0".
    ''' </summary>
    Public Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Detaches and clears any previous node, link, component and group collections before
    ''' replacing them, so the old objects no longer point back at this map. Fields it does not
    ''' touch, such as views, filter, node trees, name, store ID, status, root and documents, keep
    ''' their values across a reload unless Load sets them.
    ''' </summary>
    Private Sub Initialize()
        If m_nodes IsNot Nothing Then
            m_nodes.Clear()
            m_nodes.DesignMap = Nothing
        End If
        m_nodes = New KNDesignMapNodes
        m_nodes.DesignMap = Me

        If m_links IsNot Nothing Then
            m_links.Clear()
            m_links.DesignMap = Nothing
        End If
        m_links = New KNDesignMapLinks
        m_links.DesignMap = Me

        ' Components get AssociatedDesignMap cleared first, matching what Dispose does.
        If m_components IsNot Nothing Then
            For Each theComp As KNComponent In m_components
                theComp.AssociatedDesignMap = Nothing
            Next
            m_components.Clear()
        End If
        m_components = New ArrayList

        If m_nodeGroups IsNot Nothing Then
            m_nodeGroups.Clear()
            m_nodeGroups.DesignMap = Nothing
        End If
        m_nodeGroups = New KNDesignMapNodeGroups(Me)

        ' This ID makes the Document getter return Nothing and IsAutoView return True until
        ' another ID is set.
        ID = "KNDB0"

        m_testMode = False

        ' Every map binds to the same global cache object.
        m_cache = g_nodeCache

        URI = "\designview"
        RevisionScheme = ""

        m_testMode = False
        m_isDashboard = False

    End Sub

    ''' <summary>
    ''' Returns False for auto-view maps, in test mode and for the dashboard. Otherwise it drops
    ''' dangling links, sends the map to the client, marks it Committed and saves it in full. Then,
    ''' per node, it commits each owned document once, commits components that need saving and
    ''' updates owned, up-to-date nodes. The result is True whenever it gets past the checks.
    ''' </summary>
    Public Function Commit() As Boolean
        ' Auto view covers ID "KNDB0", no document, and a document that reports a newer version,
        ' so stale local copies are not committed.
        If IsAutoView Then
            Return False
        End If
        If m_testMode Then
            KNMsgBox("NotSupportedInTestMode")
            Return False
        End If

        ' No commit of the Dashboard
        If IsDashBoard Then
            Return False
        End If

        Dim newCommitedDocs As New ArrayList

        'check if any empty link nodes
        CheckLinks()

        ' The client is used without a Nothing check, so a client must be available when Commit
        ' runs.
        Dim theClient As KNClient = g_client()

        ' The map goes to the client before the status changes, so the saved file only reads
        ' Committed after this call returns.
        theClient.CommitDesignMap(Me)

        ' Status is set before SaveMap, so the file written next carries "Committed"; partialSave
        ' False asks m_nodes for a full save.
        Me.Status = LocalStatus.Committed
        SaveMap(False)

        Dim theDoc As KNDocument
        Dim theRepository As Repository = g_repositories.GetDefaultRepository
        ' From here on errors are skipped statement by statement, so one node failing to commit
        ' does not stop the others and the function still returns True.
        On Error Resume Next
        For Each theNode As KNDesignMapNode In m_nodes
            ' Commit the document for script attached to this node if changed.
            Dim theNoded As KNNode = theNode.KNNode
            If theNoded.LegacyObject IsNot Nothing AndAlso theNoded.LegacyObject.Document IsNot Nothing Then
                ' newCommitedDocs tracks documents already committed in this call, so a document
                ' shared by several nodes is committed once; only nodes owned by this map commit
                ' their documents.
                theDoc = Me.FindDoc(newCommitedDocs, theNoded.LegacyObject.Document.ID)
                If (theDoc Is Nothing) And theNoded.OwnerID = Me.ID Then
                    theRepository.CommitChange(theNoded.LegacyObject.Document, "")

                    newCommitedDocs.Add(theNoded.LegacyObject.Document)
                End If
            End If

            ' Component nodes commit their component only when it reports NeedSave.
            If theNoded.NodeType.IsComponent Then
                Dim theComp As KNComponent = GetComponent(theNode.ID)
                If theComp.NeedSave Then
                    theComp.Commit()
                End If

            End If
            theNoded = Nothing
            ' Only nodes owned by this map and not out of date get UpdateAfterCommit.
            If theNode.KNNode.OwnerID = Me.ID And Not theNode.IsOutOfDate Then
                theNode.KNNode.UpdateAfterCommit()
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Walks every node and adds documents to inout_docs, using FindDoc to skip IDs already in the
    ''' list; any exception for a node is swallowed so the scan continues with the next one.
    ''' </summary>
    Public Sub GetDocumentsCheckedOut(ByVal inout_docs As ArrayList)

        Dim theNode As KNDesignMapNode
        For Each theNode In m_nodes
            Try
                Dim theNoded As KNNode = theNode.KNNode
                If theNoded.LegacyObject IsNot Nothing Then
                    ' Duplicates are found by document ID, not by object identity.
                    Dim theDoc As KNDocument = FindDoc(inout_docs, theNoded.LegacyObject.Document.ID)
                    theNoded.LegacyObject.Document.Editor = Nothing
                    If (theDoc Is Nothing) And theNoded.OwnerID = Me.ID AndAlso theNoded.LegacyObject.Document.Editor = g_currentUser.Name Then
                        inout_docs.Add(theNoded.LegacyObject.Document)
                    End If
                End If
                theNoded = Nothing
            Catch ex As System.Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Linear scan by document ID; returns Nothing when no entry matches.
    ''' </summary>
    Private Function FindDoc(ByVal in_docs As ArrayList, ByVal in_id As String) As KNDocument
        Dim theDoc As KNDocument
        For Each theDoc In in_docs
            If theDoc.ID = in_id Then
                Return theDoc
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing in test mode. Otherwise it adds the legacy document of each node that its
    ''' map owns, holds the parameter, has a legacy object and binds that parameter as an output,
    ''' skipping documents already listed, and returns the same list it was given.
    ''' </summary>
    Public Function GetAffectedDocument(ByVal in_parameterId As String, _
                                ByVal inout_affectedDocs As ArrayList) As ArrayList
        If m_testMode Then
            Return Nothing
        End If
        Dim theProject As KNProject
        theProject = Project
        Dim theDMNode As KNDesignMapNode
        For Each theDMNode In m_nodes
            Dim theNode As KNNode = theDMNode.KNNode


            If theNode IsNot Nothing Then
                If (theNode.OwnerID = theDMNode.DesignMap.ID) Then
                    With theNode
                        If .Parameters IsNot Nothing Then
                            If .Parameters.Has(in_parameterId) Then
                                Dim theParameter As KNParameter = .Parameters.Item(in_parameterId)
                                If Not (.LegacyObject Is Nothing) Then
                                    'check if parameter is bind with legacy object
                                    If theParameter.Reference <> "" Then
                                        ' check if parameter is a output parameter, if not, it's not a affected parameter
                                        If theParameter.Direction.ToLower = "out" Then
                                            ' Reached only when the parameter has a set Reference
                                            ' and its Direction equals "out" ignoring case, so
                                            ' input-bound parameters never mark a document.
                                            Dim aDoc As KNDocument = .LegacyObject.Document
                                            If Not (aDoc Is Nothing) Then
                                                If Not DocumentExists(aDoc.ID, inout_affectedDocs) Then
                                                    inout_affectedDocs.Add(aDoc)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End With
                End If
            End If
        Next
        Return inout_affectedDocs
    End Function


    ''' <summary>
    ''' Compares IDs and skips Nothing entries in the list.
    ''' </summary>
    Private Function DocumentExists(ByVal in_docID As String, _
                                    ByVal in_docs As ArrayList) As Boolean
        Dim theDoc As KNDocument
        For Each theDoc In in_docs
            If Not theDoc Is Nothing Then
                If in_docID = theDoc.ID Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Collects each node's parameters in node order, keeping the first parameter for each ID and
    ''' skipping those IsParameterFromOtherNode reports for that node.
    ''' </summary>
    Public Function GetAllParameters() As KNParameters

        Dim allParameters As New KNParameters
        Dim theDMNode As KNDesignMapNode
        Dim theNode As KNNode
        Dim theParameter As KNParameter
        For Each theDMNode In m_nodes
            theNode = theDMNode.KNNode
            For Each theParameter In theNode.Parameters
                ' Both conditions are evaluated with And, so IsParameterFromOtherNode is called
                ' even for IDs already collected.
                If Not allParameters.Has(theParameter.ID) And Not theDMNode.IsParameterFromOtherNode(theParameter) Then
                    allParameters.Add(theParameter)
                End If
            Next
        Next
        Return allParameters
    End Function

    ''' <summary>
    ''' Returns the cached component for the node ID or creates, binds and caches one when the
    ''' node's type is a component type. On Error Resume Next is active, so lookup failures do not
    ''' raise to the caller.
    ''' </summary>
    Public Function GetComponent(ByVal in_componentNodeID As String) As KNComponent
        Dim theComp As KNComponent
        On Error Resume Next
        theComp = CType(FindObject(m_components, in_componentNodeID), KNComponent)

        ' A non-component node gets no component, and the function returns Nothing for it.
        If theComp Is Nothing Then
            Dim theDMNode As KNDesignMapNode
            theDMNode = m_nodes.Item(in_componentNodeID)
            If theDMNode.KNNode.NodeType.IsComponent Then

                theComp = New KNComponent
                theComp.SetNode(theDMNode, Me)

                m_components.Add(theComp)

            End If
        End If
        Return theComp

    End Function

    ''' <summary>
    ''' Builds a new map with the first in_step nodes in creation order and only the links
    ''' m_links.GetSnapShot returns for the last included node's insert time. Nodes and links are
    ''' shared by reference with this map. Example: in_step 3 keeps the three earliest nodes, and
    ''' the third one's InsertTime selects the links.
    ''' </summary>
    Public Function GetSnapShot(ByVal in_step As Integer, _
                                ByRef out_snapShotTime As Date) As KNDesignMap

        Dim theDM As KNDesignMap
        theDM = New KNDesignMap
        With theDM
            .ID = "KNDB0"
            .CurrentLink = Nothing
            .CurrentNode = Nothing


            .Name = Me.Name
            .KnowledgeStoreID = KnowledgeStoreID
            .URI = Me.URI
            'don't clone all the nodes(which contain all parameters and linkers)
            .m_nodes = m_nodes.GetFirstNCreatedNodes(in_step)
            ' An empty node list sets the time to DateTime.MinValue before the links are taken.
            If .Nodes.Count > 0 Then
                out_snapShotTime = CType(.Nodes.Item(.Nodes.Count - 1), KNDesignMapNode).InsertTime
            Else
                out_snapShotTime = System.DateTime.MinValue
            End If
            ' Assigning through the Links setter binds the new collection to the snapshot map;
            ' links are then added by reference.
            .Links = New KNDesignMapLinks
            ' The time chosen above is what decides which links the snapshot contains.
            Dim theLinks As ArrayList = m_links.GetSnapShot(out_snapShotTime)
            Dim theLink As KNLink
            For Each theLink In theLinks
                .Links.AddReference(theLink)
            Next
        End With
        Return theDM
    End Function

    ' Links
    Public Property Links() As KNDesignMapLinks
        Get
            Return m_links
        End Get
        Set(ByVal Value As KNDesignMapLinks)
            ' Assigning Nothing installs an empty collection, and the collection is always bound
            ' to this map, so Links is never Nothing after the setter runs.
            m_links = Value
            If m_links Is Nothing Then
                m_links = New KNDesignMapLinks
            End If
            m_links.DesignMap = Me
        End Set
    End Property

    Public Property Nodes() As KNDesignMapNodes
        Get
            Return m_nodes
        End Get
        Set(ByVal Value As KNDesignMapNodes)
            ' Same rule as Links: Nothing becomes an empty bound collection, and the new
            ' collection's DesignMap is set to this map.
            m_nodes = Value
            If m_nodes Is Nothing Then
                m_nodes = New KNDesignMapNodes
            End If
            m_nodes.DesignMap = Me
        End Set
    End Property
    ''' <summary>
    ''' True for ID "KNDB0", when Document is Nothing, or when the document reports a newer version.
    ''' Commit refuses and SaveMap skips writing in each of these cases.
    ''' </summary>
    Private ReadOnly Property IsAutoView() As Boolean
        Get
            If ID = "KNDB0" Then
                Return True
            Else
                If Document Is Nothing Then
                    Return True
                Else
                    '   We might need to reach for the server if we are working disconnected from the server.
                    Return Document.HasNewerVersion()
                End If
            End If
        End Get
    End Property
#End Region


#Region "Propagate Change"
    ''' <summary>
    ''' Lets other classes in this assembly see whether PropagateChanges is running.
    ''' </summary>
    Friend ReadOnly Property IsPropagating() As Boolean
        Get
            Return m_isPropagating
        End Get
    End Property

    ''' <summary>
    ''' Records the changed node as up to date, may add its Word or Excel document to the affected
    ''' list, then updates every downstream node in the order GetPropagateList gives. On Error
    ''' Resume Next lets a failing step move on to the next one, so the end event is raised and the
    ''' flag is reset even after an error.
    ''' </summary>
    Friend Sub PropagateChanges( _
        ByVal in_node As KNDesignMapNode, _
        ByVal in_eventAnswer As ArrayList, _
        ByVal out_upToDateNodes As ArrayList, _
        ByVal out_affectedDocs As ArrayList, _
            Optional ByVal excelOnly As Boolean = False _
    )
        ' Active for the whole body, including the update loop, so one failing node update does
        ' not stop the rest.
        On Error Resume Next
        RaiseEvent ChangePropagateStart()

        ' Set before any node is updated so NotifyNodeChange calls made during the updates raise
        ' nothing.
        m_isPropagating = True

        Dim theNode As KNNode
        theNode = in_node.KNNode

        'note the importance of following statement, it notifies the main
        'that the status bar should be updated
        g_status.Status = GetLocalizedString("updatingNode") & theNode.ShortText
        'update, DE5994

        out_upToDateNodes.Add(theNode)


        ' Add LegacyObjectDocument as affected one if up-to-date.
        ' So that the document is checked out let the designer know that the document may need updates.
        If (Not theNode.LegacyObject Is Nothing) AndAlso (Not theNode.LegacyObject.Document Is Nothing) Then
            ' Excel linker nodes always qualify; Word linker nodes qualify only when excelOnly is
            ' False, since Not binds tighter than AndAlso and AndAlso tighter than OrElse.
            If theNode.LegacyObject.LegacyObjectType.ClassName = "ApplicationLinker.ExcelLinker" OrElse _
               Not excelOnly AndAlso theNode.LegacyObject.LegacyObjectType.ClassName = "ApplicationLinker.WordLinker" Then
                ' Outside test mode only the owning map adds the document; the node must also
                ' parse text or have output parameters.
                If (theNode.OwnerID = ID) Or m_testMode Then 'just let owner to modify the document, or, in test mode, everone can modify
                    ' Only for modifable nodes with legacy object of type word or excel
                    If theNode.NodeType.ParseText OrElse _
                        theNode.Parameters.HasOutParameters() Then

                        If Not DocumentExists( _
                        theNode.LegacyObject.Document.ID, _
                        out_affectedDocs) Then
                            out_affectedDocs.Add(theNode.LegacyObject.Document)
                        End If

                    End If
                End If
            End If
        End If

        Dim theUpdatedIDs As New ArrayList
        ' Update the root with ancestor parameters.
        Dim updateList As ArrayList = GetPropagateList(in_node)
        ' Nodes are updated in list order, and each update receives the same answer and affected
        ' document lists, so later nodes see what earlier ones added.
        If Not (updateList Is Nothing) Then
            Dim theUpdateNodeNext As KNDesignMapNode
            ' Every node's ID is collected in update order for the end event.
            For Each theUpdateNodeNext In updateList
                'restore the message in_eventAnswer and in_transferParaIDList
                theUpdateNodeNext.UpdateFromTransferedParamters(in_eventAnswer, out_affectedDocs)

                theUpdatedIDs.Add(theUpdateNodeNext.ID)
            Next theUpdateNodeNext
            updateList.Clear()
        End If

        'notify that propagaete has been changed
        RaiseEvent ChangePropagateEnd(theUpdatedIDs)
        m_isPropagating = False

    End Sub

    ''' <summary>
    ''' Depth-first search back along incoming transfer-parameter links until it reaches a node
    ''' where the parameter is native; visitedList holds node IDs so cycles end. Returns Nothing
    ''' when no owner is found. Example: links A to B to C with the parameter native to A; a call on
    ''' C visits C, then B, then A and returns A.
    ''' </summary>
    Public Function GetParameterOwner(ByVal param As KNParameter, ByVal node As KNDesignMapNode, _
                                      Optional ByVal visitedList As SortedList = Nothing) As KNDesignMapNode
        'get parameter owner of the given node
        If visitedList Is Nothing Then
            visitedList = New SortedList()
        End If
        ' The caller's list is shared down the recursion, so a node visited on one branch is
        ' skipped on every other branch.
        If Not visitedList.Contains(node.ID) Then
            visitedList.Add(node.ID, Nothing)
        End If
        Dim pRet As KNDesignMapNode
        Dim theLinks As KNDesignMapLinks = node.InLinks

        ' Checked before any link is followed, so a node that owns the parameter returns itself
        ' without searching.
        If node.IsParameterNative(param) Then
            Return node
        End If
        For Each aLink As KNLink In theLinks
            Dim pSrcNode As KNDesignMapNode

            ' Is it a parameter link and target is the given node.
            If aLink.LinkType.TransferParameter AndAlso aLink.ToNodeID = node.KNNode.ID Then
                ' The source node is looked up by the link's FromNodeID in this map's node
                ' collection.
                pSrcNode = Nodes.Item(aLink.FromNodeID)
                If visitedList.Contains(pSrcNode.ID) Then
                    ' Ignore already processed nodes.
                    Continue For
                End If

                ' Get parameter owner on this link originator.
                pRet = GetParameterOwner(param, pSrcNode, visitedList)
                If Not pRet Is Nothing Then
                    Exit For
                End If
            End If
        Next
        Return pRet
    End Function

    ''' <summary>
    ''' Returns "ShortText.Name" of the owner's parameter, for example short text X and parameter
    ''' name Y give "X.Y"; returns the empty string when the owner is Nothing or lacks the
    ''' parameter.
    ''' </summary>
    Friend Function GenerateTransferredParamName( _
        ByVal ownerNode As KNDesignMapNode, _
        ByVal paramID As String) As String

        If ownerNode Is Nothing Then
            Return ""
        End If

        Dim ownerParam As KNParameter = ownerNode.KNNode.Parameters(paramID)
        If ownerParam Is Nothing Then
            Return ""
        Else
            Return String.Format("{0}.{1}", _
                ownerNode.KNNode.ShortText, _
                ownerParam.Name)
        End If
    End Function

    ' Get property changes list of given in_node.
    Private Function GetPropagateList(ByVal in_node As KNDesignMapNode) As ArrayList
        ' Breadth-first walk along outgoing transfer-parameter links from in_node, taking only
        ' nodes this map owns, or any node in test mode. A node is added only once FromNodeAdded
        ' finds its linked-path predecessors already listed; otherwise it waits in theRedoLink and
        ' is retried after each step. Nodes still waiting at the end, such as those in cycles, are
        ' appended last, and in_node is removed from the front.
        Dim theUpdateList As New ArrayList
        Dim theRedoLink As New ArrayList


        ' Start off by adding the in_node to the node list.
        theUpdateList.Add(in_node)

        ' Register target count and check count.
        Dim theLinks As KNDesignMapLinks
        Dim theLink As KNLink
        Dim i As Integer

        i = 0
        Do While i < theUpdateList.Count
            theLinks = CType(theUpdateList.Item(i), KNDesignMapNode).OutLinks

            ' Example: links A to C, A to B and B to C, with C on A's list first. C waits because
            ' B is not yet listed, B is added, the retry adds C, and the result is B then C.
            For Each theLink In theLinks
                If theLink.LinkType.TransferParameter Then
                    Dim theNode As KNDesignMapNode
                    theNode = m_nodes.Item(theLink.ToNodeID)
                    If Not (theNode Is Nothing) Then
                        If m_testMode OrElse theNode.KNNode.OwnerID = ID Then  'only if in test mode or owner equals
                            ' Nodes already in the update list are skipped by ID, so each node is
                            ' updated at most once from this list.
                            If Not InList(theNode.ID, theUpdateList) Then
                                ' FromNodeAdded decides whether all upstream nodes reachable from
                                ' the change are already listed.
                                If FromNodeAdded(theNode, in_node, theUpdateList) Then
                                    theUpdateList.Add(theNode)
                                Else
                                    theRedoLink.Add(theNode)
                                End If
                            End If
                        End If
                    End If
                End If
            Next theLink

            ' Add nodes where we can add all from nodes.

            Dim nextList As New ArrayList

            ' Retries run after every expansion step, so a deferred node joins as soon as its last
            ' listed predecessor does.
            For Each theLinkedNodeNext As KNDesignMapNode In theRedoLink
                If FromNodeAdded(theLinkedNodeNext, in_node, theUpdateList) Then
                    theUpdateList.Add(theLinkedNodeNext)
                    nextList.Add(theLinkedNodeNext)
                End If
            Next theLinkedNodeNext

            For Each theLinkedNodeNext As KNDesignMapNode In nextList
                theRedoLink.Remove(theLinkedNodeNext)
            Next theLinkedNodeNext
            nextList.Clear()

            i = i + 1
        Loop

        ' Nodes still deferred after the walk are appended anyway, so no reachable owned node is
        ' left out.
        Dim aNode As KNDesignMapNode
        For Each aNode In theRedoLink
            theUpdateList.Add(aNode)
        Next
        theRedoLink.Clear()

        ' Index 0 is in_node itself, seeded at the start, and is dropped because its own update is
        ' handled by the caller.
        theUpdateList.RemoveAt(0)

        Return theUpdateList
    End Function

    ' Checks if all from nodes are added to the update list.
    Private Function FromNodeAdded(ByVal in_node As KNDesignMapNode, _
                                   ByVal in_orinigalNode As KNDesignMapNode, _
                                   ByVal in_list As ArrayList) As Boolean
        Dim isFromNodesAdded As Boolean

        isFromNodesAdded = False
        Dim theLink As KNLink
        ' Only the first unlisted source that lies on the path is needed to return False, so the
        ' loop stops there.
        For Each theLink In in_node.InLinks
            If Not InList(theLink.FromNodeID, in_list) Then
                If m_nodes.Item(theLink.FromNodeID).OnLinkedPathOf(in_orinigalNode, False) Then
                    isFromNodesAdded = True
                    Exit For
                End If
            End If
        Next theLink

        Return Not isFromNodesAdded
    End Function

    ''' <summary>
    ''' Matches by design map node ID with a linear scan of the list.
    ''' </summary>
    Private Function InList(ByVal in_id As String, ByVal in_arr As ArrayList) As Boolean
        Dim theNode As KNDesignMapNode

        For Each theNode In in_arr
            If theNode.ID = in_id Then
                Return True
            End If

        Next
        Return False
    End Function
#End Region

#Region "Search Function"

    ''' <summary>
    ''' Returns a new collection bound to this map holding, by reference, each node whose text
    ''' matches. Display text is searched when the search place equals the localized "strContent"
    ''' string, and short text otherwise.
    ''' </summary>
    Public Function Search(ByVal in_searchCriteria As KNSearchSetting) As KNDesignMapNodes
        Dim theNode As KNDesignMapNode

        Dim results As New KNDesignMapNodes
        results.DesignMap = Me

        For Each theNode In m_nodes
            ' The place is compared with the localized text, so callers must pass the value in the
            ' current UI language.
            If in_searchCriteria.SearchPlace = GetLocalizedString("strContent") Then
                ' We are serching display text in content view.
                If IsInStr(theNode.KNNode.DisplayText, in_searchCriteria.StringSought, in_searchCriteria.WholeWord, in_searchCriteria.MatchCase) Then
                    results.AddReference(theNode)
                End If
            Else
                ' We are serching short text in link view.
                If IsInStr(theNode.KNNode.ShortText, in_searchCriteria.StringSought, in_searchCriteria.WholeWord, in_searchCriteria.MatchCase) Then
                    results.AddReference(theNode)
                End If
            End If
        Next theNode

        Return results
    End Function

    ''' <summary>
    ''' Returns False for an empty search term. Whole word matches equality, or the term with a
    ''' space on either side, so a space is needed on one side only. Otherwise the term is split on
    ''' spaces and any part found gives True. Matching ignores case unless asked. Exceptions give
    ''' False.
    ''' </summary>
    Private Function IsInStr( _
        ByVal in_searchString As String, _
        ByVal in_soughtString As String, _
        ByVal in_wholeWord As Boolean, _
        ByVal in_macthCase As Boolean _
    ) As Boolean
        'in_searchString is the string to search in
        'in_soughtString is the string to search for
        Dim theResult As Boolean
        theResult = False

        ' Len of Nothing is 0, so a Nothing term also gives False.
        If Len(in_soughtString) = 0 Then
            Return False
        End If

        Dim theParts() As String
        Dim i As Integer
        Try
            If in_wholeWord Then
                If in_macthCase Then
                    ' Example: term "ab" in "xab cd" matches whole word because "ab " occurs, with
                    ' a space on the right only.
                    theResult = (in_searchString = in_soughtString) Or _
                        (InStr(in_searchString, in_soughtString & " ") > 0) Or _
                        (InStr(in_searchString, " " & in_soughtString) > 0)
                Else
                    theResult = (VB.UCase(in_searchString) = VB.UCase(in_soughtString)) Or _
                        (InStr(VB.UCase(in_searchString), " " & VB.UCase(in_soughtString)) > 0) Or _
                        (InStr(VB.UCase(in_searchString), VB.UCase(in_soughtString) & " ") > 0)
                End If
            Else
                ' Example: term "pump valve" in "valve A" is True because the part "valve" is
                ' found.
                theParts = Split(in_soughtString, " ")

                For i = 0 To UBound(theParts)
                    If in_macthCase Then
                        theResult = InStr(in_searchString, theParts(i)) > 0
                    Else
                        theResult = InStr(VB.UCase(in_searchString), VB.UCase(theParts(i))) > 0
                    End If
                    If theResult Then
                        Exit For
                    End If
                Next i
            End If
        Catch ex As System.Exception
        End Try
        Return theResult
    End Function


#End Region

#Region "Add Group as node tree "
    ''' <summary>
    ''' Rebuilds the "Groups" tree: drops any tree of that name, adds each node group recursively
    ''' under an empty parent ID, lets AddOtherNodes add what is left, and appends the tree at the
    ''' end of m_nodeTrees.
    ''' </summary>
    Public Sub AddGroupTree()
        Dim theTree As KNDesignMapNodeTree = Nothing
        ' determine tree not exists
        For Each atree As KNDesignMapNodeTree In m_nodeTrees
            If atree.Name = GROUPNAME Then
                theTree = atree
                Exit For
            End If
        Next
        ' The old tree is removed from the list so the rebuilt one replaces it rather than sitting
        ' beside it.
        If theTree IsNot Nothing Then
            'tree already exists(go thru this situation happens only when group name has been changed)
            m_nodeTrees.Remove(theTree)
        End If
        theTree = New KNDesignMapNodeTree(GROUPNAME, False)

        ' Every group, nested ones included, starts a top-level call; the HasID check in
        ' AddNodeGroupToTree keeps the same entry from being added twice under one parent.
        For Each aGp As KNDesignMapNodeGroup In Me.NodeGroups

            AddNodeGroupToTree(theTree, "", aGp)
        Next
        ' Runs after all groups are in the tree, so AddOtherNodes can add the nodes the groups did
        ' not cover.
        theTree.AddOtherNodes(Me, False)
        m_nodeTrees.Add(theTree)

    End Sub

    ''' <summary>
    ''' Adds one container entry for the group, named after its top node's short text, then one
    ''' entry per member. Members of a group type recurse into their own group, found in NodeGroups
    ''' by the member's ID. Groups whose top node has been deleted are skipped.
    ''' </summary>
    Private Sub AddNodeGroupToTree(ByVal in_tree As KNDesignMapNodeTree, ByVal in_parentID As String, ByVal in_group As KNDesignMapNodeGroup)
        Dim theDMNode As KNDesignMapNode = Me.Nodes(in_group.ID)
        If theDMNode Is Nothing Then
            'skip if nodegroup toplevel node has been deleted 
            Exit Sub
        End If
        Dim theContainerTreeNode As KNContainerTreeNode = New KNContainerTreeNode
        theContainerTreeNode.ParentID = in_parentID
        theContainerTreeNode.Name = Me.Nodes(in_group.ID).KNNode.ShortText
        theContainerTreeNode.DesignNodeID = in_group.ID
        ' HasID matches on parent ID, node ID and name; when an entry already exists, neither it
        ' nor its members are added again.
        If in_tree.HasID(theContainerTreeNode.ParentID, theContainerTreeNode.DesignNodeID, theContainerTreeNode.Name) Is Nothing Then
            in_tree.AddTreeNode(theContainerTreeNode)
            For Each aNode As KNDesignMapNode In in_group.Nodes
                ' Group members recurse with this group's ID as parent, so nesting in the tree
                ' follows nesting of groups.
                If aNode.KNNode.NodeType.IsGroup Then
                    AddNodeGroupToTree(in_tree, in_group.ID, NodeGroups(aNode.ID))
                Else
                    theContainerTreeNode = New KNContainerTreeNode
                    theContainerTreeNode.ParentID = in_group.ID
                    theContainerTreeNode.Name = aNode.KNNode.ShortText
                    theContainerTreeNode.DesignNodeID = aNode.ID
                    in_tree.AddTreeNode(theContainerTreeNode)
                End If
            Next
        End If
    End Sub

#End Region

#Region "Add circule nodes"
    ''' <summary>
    ''' Rebuilds the "Circular Refs" tree from GetCircularPaths: circles sorted largest first,
    ''' containment worked out, and one "Cir_i" entry per circle with contained circles nested
    ''' inside. The old tree is removed even when no circles are found, and a new tree is added only
    ''' if there is at least one circle.
    ''' </summary>
    Public Sub AddCircularPathToNodeTree()
        Dim theTree As KNDesignMapNodeTree = Nothing
        ' determine tree not exists
        For Each atree As KNDesignMapNodeTree In m_nodeTrees
            If atree.Name = CIRCULAR_PATH Then
                theTree = atree
                Exit For
            End If
        Next
        If theTree IsNot Nothing Then
            'tree already exists(go thru this situation happens only when group name has been changed)
            m_nodeTrees.Remove(theTree)
        End If
        theTree = New KNDesignMapNodeTree(CIRCULAR_PATH, False)
        ' group by path(cycle),sort the size desc
        'b. find circles which contain other circles
        Dim theCircles As ArrayList = GetCircularPaths()
        ' Sorting by size must come first, because CalcContainedCircles only checks circles at
        ' later indexes as candidates for being contained.
        theCircles.Sort(New CompareArraySize())
        Dim i As Integer = 0
        ' Entry i of the result lists the indexes of the circles directly inside circle i.
        Dim theContainedNode As ArrayList = CalcContainedCircles(theCircles)
        'route thru a.(if circlue1 contains circle 2, then circle 1's node tree will contain circle 2's node tree
        Dim theVisited As ArrayList = New ArrayList()
        ' Every circle is offered as a top-level entry, but AddCircleNode skips circles already
        ' placed under a containing circle.
        If theCircles.Count > 0 Then
            For Each circle As ArrayList In theCircles
                AddCircleNode(theTree, Nothing, theCircles, theVisited, i, theContainedNode)
                i += 1
            Next

            theTree.AddOtherNodes(Me, True)
            m_nodeTrees.Add(theTree)
        End If
    End Sub

    ''' <summary>
    ''' Adds circle in_current as entry "Cir_" plus its index, nests its contained circles under it,
    ''' then adds its own nodes, leaving out those that appear in a contained circle. in_visited
    ''' holds circle indexes so each circle is placed once. Any exception is swallowed.
    ''' </summary>
    Private Sub AddCircleNode(ByVal in_tree As KNDesignMapNodeTree, _
                              ByVal in_parent As KNContainerTreeNode, _
                              ByVal in_allCircle As ArrayList, _
                              ByVal in_visited As ArrayList, _
                              ByVal in_current As Integer, _
                              ByVal in_contained As ArrayList)

        Try
            ' A circle already placed, for example under a larger circle handled earlier, is not
            ' added again at top level.
            If in_visited.Contains(in_current) Then
                Exit Sub
            End If
            Dim containedCircles As ArrayList = in_contained(in_current)
            ' check if already contained
            Dim aNewTreeNode As KNContainerTreeNode = New KNContainerTreeNode
            If in_parent Is Nothing Then
                aNewTreeNode.ParentID = ""
            Else
                aNewTreeNode.ParentID = in_parent.ID
            End If
            aNewTreeNode.Name = "Cir_" & in_current
            aNewTreeNode.Visible = True
            ' The tree returns the stored entry; its ID is used as parent for the children added
            ' below.
            aNewTreeNode = in_tree.AddTreeNode(aNewTreeNode)
            in_visited.Add(in_current)
            'B.1. go thru each contained circle if top level, and check if any circle contains it
            ' for this new node(by pass any circle visited already)
            If containedCircles.Count > 0 Then
                ' The For Each variable holds circle indexes, although it is named size.
                For Each size As Integer In containedCircles
                    Me.AddCircleNode(in_tree, aNewTreeNode, in_allCircle, in_visited, size, in_contained)
                Next

            End If

            Dim theNodes As ArrayList
            ' The circle's nodes come from the full list by index.
            theNodes = in_allCircle(in_current)

            ' then go thru each design map nodes in this track if it is circular part
            If theNodes.Count > 1 Then
                ' Only circles with more than one node get leaf entries.
                For Each theDMNode As KNDesignMapNode In theNodes
                    ' Nodes shown inside a contained circle are left out here, so each node
                    ' appears under the smallest circle listed for it.
                    If InContainedCircle(theDMNode, containedCircles, in_allCircle) Then
                        Continue For
                    End If
                    Dim aNewTreeNode2 As KNContainerTreeNode = New KNContainerTreeNode
                    aNewTreeNode2.ParentID = aNewTreeNode.ID
                    aNewTreeNode2.Name = theDMNode.KNNode.ShortText
                    aNewTreeNode2.DesignNodeID = theDMNode.ID
                    '(Following line should be, but right now we use veiw nodes (only theNodes at top level will be visible)
                    aNewTreeNode2.Visible = True
                    in_tree.AddTreeNode(aNewTreeNode2)
                Next

            End If

        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a list parallel to the circles: entry j holds the indexes k &gt; j whose nodes all
    ''' belong to circle j, reduced by PurgeCircles to direct containment. Example: circles 0
    ''' {A,B,C,D}, 1 {A,B,C}, 2 {A,B} give [1] for 0 and [2] for 1, because 2 sits inside 1.
    ''' </summary>
    Private Function CalcContainedCircles(ByVal in_allCircles As ArrayList) As ArrayList
        'Populate contained circle array, and mark as contained circles
        Dim j As Integer = 0
        Dim k As Integer
        Dim theArrayContained As ArrayList
        Dim theContainedNode As New ArrayList()
        For j = 0 To in_allCircles.Count - 1
            theContainedNode.Add(New ArrayList())
        Next
        For j = 0 To in_allCircles.Count - 2 'last one can't contain others
            ' check array j contains if circle j + 1... in_allCircles.count
            Dim theTestArray As ArrayList = in_allCircles(j)
            theArrayContained = theContainedNode(j)
            ' Only later circles are tested, which relies on the list being sorted largest first.
            For k = j + 1 To in_allCircles.Count - 1
                Dim iExistsArray As ArrayList = in_allCircles(k)
                ' Containment compares node IDs, not object identity.
                If ArrayContaining(theTestArray, iExistsArray) Then
                    theArrayContained.Add(k)
                End If
            Next
            'now remove all circles which are fully contained by other circle in the array contained
            PurgeCircles(theArrayContained, in_allCircles)
        Next
        Return theContainedNode
    End Function

    ''' <summary>
    ''' True when the node's ID occurs in any of the circles whose indexes are listed; False for an
    ''' empty list.
    ''' </summary>
    Private Function InContainedCircle(ByVal in_node As KNDesignMapNode, _
                                       ByVal in_arrayContained As ArrayList, _
                                       ByVal in_allCircles As ArrayList) As Boolean
        'route thru each circle in in_arrayContained, and if in_node is member of it somehow
        If in_arrayContained.Count <= 0 Then
            Return False
        End If
        For Each index As Integer In in_arrayContained
            Dim theCircle As ArrayList = in_allCircles(index)
            For Each aCircleNode As KNDesignMapNode In theCircle
                If aCircleNode.ID = in_node.ID Then
                    Return True
                End If
            Next

        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes from inout_array every index whose circle lies wholly inside an earlier listed
    ''' circle. Example: [1, 2] where circle 1 contains circle 2 becomes [1].
    ''' </summary>
    Private Sub PurgeCircles(ByVal inout_array As ArrayList, ByVal in_allCircles As ArrayList) 'array of arraylists
        'mark all elemts (i + 1 to count) which are completely contained in i th element
        Dim theElementsToRemove As New ArrayList
        Dim i, j, count As Int32
        If inout_array.Count > 1 Then
            'sort indices ascending, which is size descending since the circles are sorted that way
            inout_array.Sort()
            ' The last entry has nothing after it to contain, so i stops one short.
            For i = 0 To inout_array.Count - 2 'last one can't contain others
                For j = i + 1 To inout_array.Count - 1
                    If ArrayContaining(in_allCircles(inout_array(i)), in_allCircles(inout_array(j))) Then
                        theElementsToRemove.Add(inout_array(j))
                    End If
                Next
            Next
            For Each count In theElementsToRemove
                inout_array.Remove(count)
            Next
        End If
    End Sub

    ''' <summary>
    ''' True when every node of in_next has an ID match in in_arr; an empty in_next gives True.
    ''' </summary>
    Private Function ArrayContaining(ByVal in_arr As ArrayList, ByVal in_next As ArrayList) As Boolean
        'in_next contained by in_arr ?
        Dim isExists As Boolean = False
        For Each aNode As KNDesignMapNode In in_next 'loop until founded node in set
            isExists = False
            For Each anode1 As KNDesignMapNode In in_arr
                If aNode.ID = anode1.ID Then
                    isExists = True
                    Exit For
                End If
            Next

            If Not isExists Then
                ArrayContaining = False
                Exit Function
            End If
        Next
        ArrayContaining = True
    End Function

    ''' <summary>
    ''' Finds cycles among node groups. Group links are read into a "from.to" key table marked
    ''' "Connect" or "Both". A breadth-first walk runs from each group, keeping each entry's parent
    ''' index. When an edge leads back to the start group, the parent chain gives the cycle's top
    ''' nodes. Cycles with more than one node are kept once each through GetPath.
    ''' </summary>
    Public Function GetCircularPaths() As ArrayList
        ' sort out group links no connections added
        Dim theTrack As ArrayList
        Dim theCircularLink As New ArrayList
        Dim thePaths As ArrayList = New ArrayList
        Dim theStack As ArrayList
        Dim theStations As Hashtable
        Dim theSingleCycle As ArrayList

        ' Returns an empty list when NodeGroups is Nothing.
        If Not Me.NodeGroups Is Nothing Then
            ' Moved links.
            theStations = New Hashtable()
            ' Only links tagged with a KNGroupLink count; all other links are skipped.
            For Each theLink As KNLink In Me.Links
                If theLink.Tag Is Nothing OrElse Not TypeOf (theLink.Tag) Is KNGroupLink Then
                    ' Ignore none group links.
                    Continue For
                End If
                ' Traffic both ways marks the key "Both"; traffic in one direction marks "Connect"
                ' under the key in that direction. Example: links only from G2 to G1 give key
                ' "G2.G1" set to "Connect".
                If (CType(theLink.Tag, KNGroupLink)).FromToLinks.Count > 0 Then
                    If CType(theLink.Tag, KNGroupLink).ToFromLinks.Count > 0 Then
                        theStations(theLink.FromNodeID & "." & theLink.ToNodeID) = "Both"
                    Else
                        theStations(theLink.FromNodeID & "." & theLink.ToNodeID) = "Connect"
                    End If
                Else
                    If CType(theLink.Tag, KNGroupLink).ToFromLinks.Count > 0 Then
                        theStations(theLink.ToNodeID & "." & theLink.FromNodeID) = "Connect"
                    End If
                End If
            Next theLink

            ' theCircularLink is cleared for each start group, since it holds parent indexes for
            ' that walk only.
            For Each theGroup As KNDesignMapNodeGroup In Me.NodeGroups
                theSingleCycle = New ArrayList()
                theCircularLink.Clear()
                ' if not connected, and not visited then do:
                theStack = New ArrayList()
                theStack.Add(theGroup)
                ' -1 marks the start group as having no parent, which ends the chain walk below.
                theCircularLink.Add(-1)
                Dim i As Integer = 0
                ' The stack grows while it is read, so the index loop covers every group reached
                ' from the start.
                Do While i < theStack.Count
                    Dim theGrp2 As KNDesignMapNodeGroup

                    For Each theGrp2 In Me.NodeGroups
                        Dim AddLink As Boolean
                        ' The forward key is tried first; a reverse key only counts when it is
                        ' "Both", since "Connect" there means traffic toward the current group.
                        Dim theConnectionFrom As String = theStations((CType(theStack.Item(i), KNDesignMapNodeGroup).ID) & "." & theGrp2.ID)
                        If theConnectionFrom Is Nothing Then
                            theConnectionFrom = theStations((theGrp2.ID) & "." & CType(theStack.Item(i), KNDesignMapNodeGroup).ID)
                            AddLink = theConnectionFrom = "Both"
                        Else
                            AddLink = ((theConnectionFrom = "Connect") Or (theConnectionFrom = "Both"))
                        End If

                        ' Each group enters the stack once; an edge to a group already present
                        ' only matters when it leads back to the start group.
                        If AddLink Then
                            If Not theStack.Contains(theGrp2) Then
                                theStack.Add(theGrp2)
                                theCircularLink.Add(i)
                            Else
                                If theGrp2.ID = theGroup.ID Then
                                    theTrack = New ArrayList()
                                    theTrack.Add(Me.Nodes.Item(CType(theStack.Item(i), KNDesignMapNodeGroup).ID))
                                    Dim MyIndex As Integer = CType(theCircularLink.Item(i), Integer)
                                    ' Follows parent indexes from the current entry back to the
                                    ' start. Example: stack [G1, G2] with parents [-1, 0] and G2
                                    ' linked back to G1 gives the track of G2's node then G1's
                                    ' node.
                                    While MyIndex <> -1
                                        theTrack.Add(Me.Nodes.Item(CType(theStack.Item(MyIndex), KNDesignMapNodeGroup).ID))
                                        MyIndex = CType(theCircularLink.Item(MyIndex), Integer)
                                    End While
                                    ' A track of one node, from a group linked to itself, is not
                                    ' recorded.
                                    If theTrack.Count > 1 Then
                                        theSingleCycle.Add(GetPath(thePaths, theTrack))
                                    End If

                                End If
                            End If

                        End If

                    Next theGrp2
                    i = i + 1
                Loop
            Next theGroup
        End If
        Return thePaths
    End Function
    ''' <summary>
    ''' Returns an existing path with the same count whose nodes all occur in the new path,
    ''' otherwise stores and returns the new one, so one cycle found from different start groups or
    ''' in another order is kept once.
    ''' </summary>
    Private Function GetPath(ByVal in_existPaths As ArrayList, ByVal in_path As ArrayList) As ArrayList
        Dim isExists As Boolean = True
        For Each existpath As ArrayList In in_existPaths
            If existpath.Count = in_path.Count Then
                isExists = True
                For Each node As KNDesignMapNode In existpath
                    If Not in_path.Contains(node) Then
                        isExists = False
                        Exit For
                    End If
                Next
                If isExists Then
                    Return existpath
                End If
            End If
        Next
        in_existPaths.Add(in_path)
        Return in_path
    End Function

    ''' <summary>
    ''' Reports whether any node of the parent group has an outgoing link to a node of the child
    ''' group, caching True or False in inout_visited under "parent.child" so the same pair is
    ''' answered from the table next time.
    ''' </summary>
    Private Function GroupsOneWayConntected(ByVal in_parentGroup As KNDesignMapNodeGroup, ByVal in_childGroup As KNDesignMapNodeGroup, ByVal inout_visited As Hashtable) As Boolean
        Dim theStreamOut As Boolean
        If in_parentGroup IsNot Nothing And in_childGroup IsNot Nothing Then
            If inout_visited(in_parentGroup.ID & "." & in_childGroup.ID) IsNot Nothing Then
                theStreamOut = inout_visited(in_parentGroup.ID & "." & in_childGroup.ID)
                Return theStreamOut
            End If
            For Each parentNode As KNDesignMapNode In in_parentGroup.Nodes
                Dim parentNode2 As KNDesignMapNode = in_parentGroup.DesignMap.Nodes(parentNode.ID)
                ' get nodes out links, if one of out links points to a nodes in group then it is connected
                For Each aoutlink As KNLink In parentNode2.OutLinks
                    If in_childGroup.Nodes(aoutlink.ToNodeID) IsNot Nothing Then
                        inout_visited(in_parentGroup.ID & "." & in_childGroup.ID) = True
                        Return True
                    End If
                Next
            Next
        End If
        inout_visited(in_parentGroup.ID & "." & in_childGroup.ID) = False
        Return False
    End Function

    ''' <summary>
    ''' Comparer for order by desinmapnode array size desc
    ''' </summary>
    ''' <remarks></remarks>
    Private Class CompareArraySize
        Implements IComparer

        ''' <summary>
        ''' y.Count minus x.Count sorts larger lists first. Example: lists of 2 and 5 nodes compare
        ''' to 3, so the 5-node list comes first.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            ' native comapre of arraylist count, returns county difference descending order
            Return CType(y, ArrayList).Count - CType(x, ArrayList).Count
        End Function
    End Class
#End Region

#Region "Public Serialization"
    ''' <summary>
    ''' The getter writes a partial save into memory and decodes the bytes with the system default
    ''' encoding, the same encoding the writer used. The setter encodes with that encoding and loads
    ''' from the start of the stream; the setter gives no sign when Load returns False.
    ''' </summary>
    Public Property XML() As String
        Get
            Dim theStream As New IO.MemoryStream
            Dim theXML As String = ""
            Dim theXMLWriter As New System.Xml.XmlTextWriter(theStream, System.Text.Encoding.Default)

            ' SaveToWriter closes the writer, and ToArray on a MemoryStream still works after it
            ' is closed, so the bytes can be read here.
            If SaveToWriter(theXMLWriter, True) Then
                Dim theBytes() As Byte
                ' If the save fails, the function returns the initial value of theXML.
                theBytes = theStream.ToArray()
                theXML = System.Text.Encoding.Default.GetString(theBytes)
            End If

            Return theXML
        End Get
        Set(ByVal Value As String)
            ' Loading runs Initialize first, so setting XML replaces the map's nodes, links and
            ' groups rather than merging.
            Dim theStream As New IO.MemoryStream
            Dim theBytes() As Byte = System.Text.Encoding.Default.GetBytes(Value)
            theStream.Write(theBytes, 0, theBytes.Length)
            theStream.Seek(0, IO.SeekOrigin.Begin)
            Dim theReader As New System.Xml.XmlTextReader(theStream)

            Load(theReader)
        End Set
    End Property

    ''' <summary>
    ''' Clears the map with Initialize, reads the root attributes, then reads nodes, links, groups
    ''' and filter in that fixed order, followed by optional views and node trees; SaveToWriter
    ''' writes in the same order. FixComponentGroups runs afterwards. Any exception gives False, and
    ''' the reader is always closed, including readers opened by the caller.
    ''' </summary>
    Private Function Load(ByVal in_xmlReader As System.Xml.XmlTextReader) As Boolean

        Try
            ' Runs inside the Try, so a reload discards earlier nodes and links even when the read
            ' then fails.
            Initialize()
            ' No resolver means external DTDs and entities are not fetched while reading.
            in_xmlReader.XmlResolver = Nothing
            in_xmlReader.MoveToContent()

            ' Do not preserve white space.
            in_xmlReader.WhitespaceHandling = System.Xml.WhitespaceHandling.None

            If in_xmlReader.Name = "designMap" Then
                ' Root attributes are read while the reader is on the designMap element, before
                ' ReadStartElement moves past it.
                ID = in_xmlReader.GetAttribute("mapID")
                Try
                    m_loadedProjectId = in_xmlReader.GetAttribute("projectID")
                    m_loadedDocumentId = in_xmlReader.GetAttribute("documentID")
                Catch ex As Exception
                    m_loadedProjectId = Nothing
                    m_loadedDocumentId = Nothing
                End Try

                m_automaticRoot = in_xmlReader.GetAttribute("root")

                Dim theStatusString As String
                theStatusString = in_xmlReader.GetAttribute("status")
                ' Both status spellings map to Committed; any other value, a Nothing attribute
                ' included, maps to LocallyModified.
                If theStatusString = "Local Commited" Or theStatusString = "Committed" Then
                    Status = LocalStatus.Committed
                Else
                    Status = LocalStatus.LocallyModified
                End If
                ' Captured before the views are read, so each view can be compared with it by name
                ' as it loads.
                Dim defaultViewName As String = in_xmlReader.GetAttribute("defaultView")

                in_xmlReader.ReadStartElement("designMap")

                'm_nodes is directly used to avoid resetting the DesignMap 
                m_nodes.Load(in_xmlReader)
                'm_links is directly used to avoid resetting the DesignMap
                m_links.Load(in_xmlReader)

                ' Each section reader must leave the reader on the next section, since the
                ' sections are read in sequence without searching.
                m_nodeGroups.Load(in_xmlReader)

                m_filter = New KNDesignMapFilter
                m_filter.Load(in_xmlReader)

                ' Views and node trees are optional; when absent, the earlier lists stay, because
                ' Initialize does not clear them.
                If in_xmlReader.Name = "views" Then
                    m_views = New ArrayList()
                    in_xmlReader.ReadStartElement()

                    If Not in_xmlReader.IsEmptyElement Then
                        ' Each KNDesignMapView.Load must advance the reader past its element,
                        ' otherwise this loop would not end.
                        While Not in_xmlReader.EOF And in_xmlReader.Name = "designMapView"
                            Dim aView As New KNDesignMapView(Me)
                            aView.Load(in_xmlReader)
                            m_views.Add(aView)
                            If defaultViewName = aView.Name Then
                                m_defaultView = aView
                            End If
                        End While
                        in_xmlReader.ReadEndElement()
                    Else
                        in_xmlReader.Skip()
                    End If
                End If

                If in_xmlReader.Name = "designMapNodeTrees" Then
                    m_nodeTrees = New ArrayList()
                    in_xmlReader.ReadStartElement()

                    If Not in_xmlReader.IsEmptyElement Then
                        ' Same pattern as the views: one tree per designMapNodeTree element, while
                        ' the reader stays on those elements.
                        While Not in_xmlReader.EOF And in_xmlReader.Name = "designMapNodeTree"
                            Dim aNodeTree As New KNDesignMapNodeTree()
                            aNodeTree.Load(in_xmlReader)
                            m_nodeTrees.Add(aNodeTree)
                        End While
                        in_xmlReader.ReadEndElement()
                    Else
                        in_xmlReader.Skip()
                    End If
                End If


            End If

            ' The closing designMap tag is consumed unless the reader already reached the end.
            If Not in_xmlReader.EOF Then
                in_xmlReader.ReadEndElement()
            End If

            ' Runs after the groups are read, so groups stored in the file take precedence and
            ' only absent component groups are built.
            FixComponentGroups()
            Return True
        Catch ex As System.Exception
            Return False

        Finally
            If in_xmlReader IsNot Nothing Then
                in_xmlReader.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' For each component node without a group keyed by its ID, it builds one from the component's
    ''' own design map, adding that map's node and link objects without copying them. Any exception
    ''' ends the pass silently. Load and SaveToWriter both call it.
    ''' </summary>
    Private Sub FixComponentGroups()
        Try
            For Each theNode As KNDesignMapNode In Me.Nodes
                ' The Nothing checks on KNNode and NodeType let nodes whose content has not been
                ' fetched yet pass without error.
                If theNode.KNNode IsNot Nothing AndAlso theNode.KNNode.NodeType IsNot Nothing AndAlso theNode.KNNode.NodeType.IsComponent AndAlso _
                    Me.NodeGroups(theNode.ID) Is Nothing Then
                    'Create a gropu for this node group
                    Dim theComponent As KNComponent = GetComponent(theNode.ID)
                    If theComponent IsNot Nothing Then
                        Dim theCompDM As KNDesignMap = theComponent.GetDesignMap()
                        If theCompDM IsNot Nothing Then
                            Dim theGroup As New KNDesignMapNodeGroup(Me)
                            theGroup.ID = theNode.ID
                            ' The group receives the component map's node objects, so they are
                            ' shared between the two maps.
                            For Each compnode As KNDesignMapNode In theCompDM.Nodes
                                theGroup.AddNode(compnode)
                            Next
                            For Each clink As KNLink In theCompDM.Links
                                theGroup.AddLink(clink)

                            Next
                            Me.NodeGroups.Add(theGroup)

                        End If

                    End If
                End If
            Next

        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the file and delegates to the reader overload, which closes the reader; failures
    ''' opening the file give False.
    ''' </summary>
    Public Function Load(ByVal in_fileName As String) As Boolean
        Try
            Dim theReader As New System.Xml.XmlTextReader(in_fileName)

            Return (Load(theReader))
        Catch ex As System.Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Loads the document's local file, then sets name, store ID, Document and URI from the
    ''' document. If the file's mapID is "KNDB0", the server's stub and links replace the nodes and
    ''' links read from the file. Finally the node cache fills the nodes' content.
    ''' </summary>
    Public Function Load(ByVal in_doc As KNDocument) As Boolean
        ' Load information from file
        If in_doc Is Nothing Then
            Return False
        End If

        ' Nothing is changed on the map except by the XML load itself when it fails; the document
        ' fields are set only after success.
        If Not Load(in_doc.GetLocalPath()) Then
            Return False
        End If


        Name = in_doc.DisplayName
        KnowledgeStoreID = in_doc.KnowledgeStoreID
        Document = in_doc
        ' The map stands in the DM database under its document's ID (AddDesignMap, GetDesignMapByURI),
        ' which Initialize replaced while the file was read.
        URI = in_doc.ID
        'for test mode, need to get a version and dmstub with person relavant 
        'for acl object and comp object in case of test mode 
        If ID = "KNDB0" Then
            ' Looked up by document ID, matching the URI set just above; the Stub setter replaces
            ' m_nodes and m_links, and the Links setter then replaces the links again with the
            ' server list.
            Dim theDM As KNDesignMap = g_client.GetDesignMapByURI(in_doc.ID)
            Stub = theDM.Stub
            Links = g_client.GetDesignMapLinks(theDM.ID)
        End If

        g_nodeCache.GetNodes(m_nodes, False, False)
        Return True


    End Function
    ''' <summary>
    ''' Load design map but in AntTest module
    ''' </summary>
    ''' <param name="in_doc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadAntTestStatus(ByVal in_doc As KNDocument) As KNDesignMapLoadStatus
        ' Loads like Load(KNDocument) and classifies the result. Alien: the server knows neither
        ' the document ID nor the recorded one. InvalidFile: the recorded document ID differs from
        ' a known document. Otherwise a project change gives CopyInProject, or ForeignMoved and
        ' ForeignCopy when project roots differ. Valid with another document ID becomes
        ' CopyInProject, and CopyInProject with the same ID becomes Valid.
        If in_doc Is Nothing Then
            Return KNDesignMapLoadStatus.Invalid
        End If

        If Not Load(in_doc.GetLocalPath()) Then
            Return KNDesignMapLoadStatus.Invalid
        End If

        Name = in_doc.DisplayName

        KnowledgeStoreID = in_doc.KnowledgeStoreID
        Document = in_doc

        LoadAntTestStatus = KNDesignMapLoadStatus.Valid

        ' The server is asked by the document's ID first; the recorded ID from the file is the
        ' fallback.
        Dim theDM As KNDesignMap = g_client.GetDesignMapByURI(in_doc.ID)

        ' When the fallback finds a map, loading continues with it; the status stays as set so
        ' far.
        If theDM Is Nothing Then
            theDM = g_client.GetDesignMapByURI(m_loadedDocumentId)
            If theDM IsNot Nothing Then
                '   This is a repository document, renamed on server and not coped on client folder.
            Else
                '   Document loaded on server and not loaded on client folder.
                LoadAntTestStatus = KNDesignMapLoadStatus.Alien
                Exit Function
            End If

        ElseIf Not m_loadedDocumentId Is Nothing AndAlso m_loadedDocumentId <> in_doc.ID Then
            '   Check if user tries to load the map in Repository with the same name
            LoadAntTestStatus = KNDesignMapLoadStatus.InvalidFile
            'no need to continue load 
            g_nodeCache.GetNodes(m_nodes, False, True)
            Exit Function
        End If


        ' Example: a file moved to another project with the same root and the same document ID
        ' becomes CopyInProject here, and the check below turns it back to Valid.
        If in_doc.KnowledgeStoreID <> m_loadedProjectId Then
            'Document is copied in another project
            'verify if Project is moved to a new location or is not copy of the project
            LoadAntTestStatus = KNDesignMapLoadStatus.CopyInProject
            Dim loadedProject As KNProject = New KNProject()
            loadedProject.ID = m_loadedProjectId
            ' A temporary KNProject carrying only the recorded ID is used so both projects' root
            ' IDs can be compared.
            If g_repository.GetProjectRootID(loadedProject) <> g_repository.GetProjectRootID(in_doc.Project) Then
                If m_loadedDocumentId = in_doc.ID Then
                    LoadAntTestStatus = KNDesignMapLoadStatus.ForeignMoved
                Else
                    LoadAntTestStatus = KNDesignMapLoadStatus.ForeignCopy
                End If
            End If
        End If

        ' Reached with Valid only when the project matched, so a differing document ID here means
        ' the same project with a renamed file.
        If LoadAntTestStatus = KNDesignMapLoadStatus.Valid And m_loadedDocumentId <> in_doc.ID Then
            'The map is renamed 
            LoadAntTestStatus = KNDesignMapLoadStatus.CopyInProject
        End If

        ' This check runs last, so it overrides the rename case above whenever the IDs match.
        If LoadAntTestStatus = KNDesignMapLoadStatus.CopyInProject And m_loadedDocumentId = in_doc.ID Then
            'The map is moved back
            LoadAntTestStatus = KNDesignMapLoadStatus.Valid
        End If

        'for test mode, need to get a version and dmstub with person relavant 
        'for acl object and comp object in case of test mode 
        If ID = "KNDB0" Then
            ' theDM is the map found by document ID or by the recorded ID, so the stub may come
            ' from the fallback lookup.
            Stub = theDM.Stub
            Links = g_client.GetDesignMapLinks(theDM.ID)

        End If

        ' Unlike Load(KNDocument), the node cache is called with its third argument True here.
        g_nodeCache.GetNodes(m_nodes, False, True)
    End Function

    ''' <summary>
    ''' Partial save to the document's local path; returns False without writing for an auto-view
    ''' map.
    ''' </summary>
    Public Function Save() As Boolean

        Return SaveMap(True)

    End Function

    ''' <summary>
    ''' Partial save to a path the caller chooses, written even for an auto-view map.
    ''' </summary>
    Public Function Save(ByVal in_fileName As String) As Boolean
        Return Me.SaveMap(in_fileName, True)
    End Function

    ''' <summary>
    ''' Auto-view maps are not written, and the function then returns its default False.
    ''' </summary>
    Private Function SaveMap(ByVal partialSave As Boolean) As Boolean
        If Not IsAutoView Then
            Return SaveMap(Document.GetLocalPath(), partialSave)
        End If
    End Function

    ''' <summary>
    ''' Opens the file without an encoding argument; any failure opening or writing the file gives
    ''' False.
    ''' </summary>
    Private Function SaveMap(ByVal in_fileName As String, ByVal partialSave As Boolean) As Boolean
        Dim theSuccess As Boolean = True
        Try
            Dim theXMLWriter As System.Xml.XmlTextWriter

            'avoid saving BOM
            theXMLWriter = New System.Xml.XmlTextWriter(in_fileName, Nothing)

            ' SaveToWriter closes the writer, so the file is released before this returns.
            theSuccess = SaveToWriter(theXMLWriter, partialSave)

        Catch ex As System.Exception
            theSuccess = False
        End Try

        Return theSuccess
    End Function

    ''' <summary>
    ''' Builds absent component groups first so they are written, then writes the designMap element
    ''' with its attributes followed by nodes, links, groups, filter and views, in the order Load
    ''' reads them. The writer is closed in Finally, so it cannot be reused by the caller; any
    ''' exception gives False.
    ''' </summary>
    Private Function SaveToWriter(ByVal in_xmlWriter As System.Xml.XmlWriter, _
                                  ByVal partialSave As Boolean) As Boolean

        ' Save map information to file
        Dim theSuccess As Boolean

        ' Runs outside the Try, so an exception there reaches the caller instead of returning
        ' False, although FixComponentGroups catches its own errors.
        FixComponentGroups()
        Try
            ' Created once and kept, so m_nodes.Save sees the same table on every save of this
            ' instance.
            If m_partialSaveHash Is Nothing Then
                m_partialSaveHash = New SortedList
            End If

            ' With no root element written before it, this is the document element of the output.
            in_xmlWriter.WriteStartElement("designMap")
            If Not g_system Is Nothing Then
                in_xmlWriter.WriteAttributeString("server", g_system.ServerUrl)
            End If


            in_xmlWriter.WriteAttributeString("mapID", ID)
            ' With no document, the project and document attributes are left out, and a later Load
            ' reads them as Nothing.
            If Not Document Is Nothing Then
                in_xmlWriter.WriteAttributeString("projectID", Document.KnowledgeStoreID)
                in_xmlWriter.WriteAttributeString("documentID", Document.ID)
                in_xmlWriter.WriteAttributeString("createTime", Document.CreateTime.ToString)
                in_xmlWriter.WriteAttributeString("createUser", Document.Editor)
            End If

            in_xmlWriter.WriteAttributeString("formatVersion", "1.0")
            in_xmlWriter.WriteAttributeString("root", AutomaticRoot)
            ' Only two values are written; Load reads "Modified" back as LocallyModified, and
            ' Impacted is not written.
            in_xmlWriter.WriteAttributeString("status", CStr(IIf(Status = LocalStatus.Committed, "Committed", "Modified")))
            If m_defaultView Is Nothing Then
                in_xmlWriter.WriteAttributeString("defaultView", "")
            Else
                in_xmlWriter.WriteAttributeString("defaultView", m_defaultView.Name)
            End If


            ' Each section is written only when its collection exists, while Load expects them in
            ' sequence.
            If Not m_nodes Is Nothing Then
                m_nodes.Save(in_xmlWriter, m_partialSaveHash, partialSave)
            End If
            If Not m_links Is Nothing Then
                m_links.Save(in_xmlWriter)
            End If

            If Not m_nodeGroups Is Nothing Then
                m_nodeGroups.Save(in_xmlWriter)
            End If

            If Not m_filter Is Nothing Then
                m_filter.Save(in_xmlWriter)
            End If

            ' The views element is always written, even when empty, so Load finds it after the
            ' filter.
            in_xmlWriter.WriteStartElement("views")
            Dim aView As KNDesignMapView
            For Each aView In m_views
                aView.Save(in_xmlWriter)
            Next
            in_xmlWriter.WriteEndElement()  ' views


            in_xmlWriter.WriteEndElement() ' designMap

            theSuccess = True
        Catch ex As System.Exception
            theSuccess = False

        Finally
            ' Closing here also closes the stream behind the writer, which the XML getter relies
            ' on being readable afterwards.
            If in_xmlWriter IsNot Nothing Then
                in_xmlWriter.Close()
            End If
        End Try

        Return theSuccess

    End Function

#End Region

#Region "Dispose"
    ' The following code was added by VB.NET to support the Dispose pattern
    Private m_disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The first call does the work and later calls do nothing. With disposing True it drops
        ' node backgrounds, detaches and clears the node, link and group collections, and detaches
        ' the components. With disposing False only the flag is set.
        If Not m_disposedValue Then
            If disposing Then
                'need  remove appearances, otherwise  dispose will rise another exception  and the commited file can be modified
                For Each theNode As KNDesignMapNode In m_nodes
                    If theNode.DisplayProperty IsNot Nothing AndAlso theNode.DisplayProperty.Background IsNot Nothing Then
                        theNode.DisplayProperty.Background = Nothing
                    End If
                Next
                ' Back-pointers are cleared before clearing, so detached collections no longer
                ' reference this map.
                m_nodes.DesignMap = Nothing
                m_nodes.Clear()
                m_links.DesignMap = Nothing
                m_links.Clear()
                m_nodeGroups.DesignMap = Nothing
                m_nodeGroups.Clear()
                For Each theComp As KNComponent In m_components
                    theComp.AssociatedDesignMap = Nothing
                Next
                m_components.Clear()

            End If

            ' Set even when disposing is False, so a later call does no cleanup either.
            m_disposedValue = True
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region


#Region "Apply Filter Definition"

    ''' <summary>
    ''' Just keep nodes in the filter,
    ''' remove all relations in both directions
    ''' </summary>
    ''' <param name="in_filter">The filter</param>
    ''' <remarks>
    ''' Following filters should be supported:
    ''' Fix #A3. FILTERS not applied correctly when multiple filters are chained together
    ''' Filter remove Nodes that has been filterd but keep links
    ''' </remarks>
    ''' 
    ''' <history>
    ''' #DE1259. test mode should not keep transfer links which connects to nodes not in node lists
    ''' </history>
    Public Sub ApplyFilter(ByVal in_filter As KNFilter, Optional ByVal in_startNodes As ArrayList = Nothing)
        ' Only a KNCustomziedFilter is applied; other filter types leave the map unchanged.
        ' Starting from the start nodes or the root, it grows a list breadth-first through
        ' out-links and in-links whose type the filter lists and whose neighbour satisfies it.
        ' m_nodes is then replaced by that list, and links touching removed nodes are taken out of
        ' the kept nodes' link lists. Example: root R, R to A (A passes), A to B (B fails) keeps R
        ' and A.
        Dim theCustomerizedFilter As KNCustomziedFilter
        Dim satisfiedList As New ArrayList

        ' Walk links to create a new chart that only contains nodes that satisfied the filter condition.

        If TypeOf in_filter Is KNCustomziedFilter Then
            theCustomerizedFilter = CType(in_filter, KNCustomziedFilter)

            Dim theNode As KNDesignMapNode
            ' Start nodes are kept whether or not they satisfy the filter, since they are added
            ' before any check.
            If in_startNodes Is Nothing Then
                ' Set the automatic root to the first node on the first design map view.
                If Not (m_nodes(m_automaticRoot) Is Nothing) Then
                    satisfiedList.Add(m_nodes(m_automaticRoot))
                End If
            Else
                For Each theNode In in_startNodes
                    satisfiedList.Add(theNode)
                Next
            End If

            Dim theLink As KNLink
            ' Look for any nodes that should be added to the new nodes collection.
            Dim i As Integer = 0
            ' The list grows while it is read, so the index loop reaches every node added along
            ' the way.
            Do While i < satisfiedList.Count

                theNode = satisfiedList.Item(i)

                If Not theNode Is Nothing Then
                    ' Both directions are followed, so nodes upstream and downstream of a kept
                    ' node are considered.
                    For Each theLink In theNode.OutLinks()
                        'out links, do we need to search the next node's out link?
                        If Not InList(theLink.ToNodeID, satisfiedList) Then
                            If theCustomerizedFilter.LinkTypes.IndexOf(theLink.LinkType) >= 0 Then
                                Dim theDesignMapNode As KNDesignMapNode
                                theDesignMapNode = m_nodes.Item(theLink.ToNodeID)
                                If theDesignMapNode IsNot Nothing AndAlso theDesignMapNode.IsFilterSatisfied(theCustomerizedFilter) Then
                                    satisfiedList.Add(theDesignMapNode)
                                End If
                            End If
                        End If
                    Next

                    ' Look for other nodes that are not directed by link out from this node
                    For Each theLink In theNode.InLinks
                        ' If missing the from node then check to see if filter works and then add to the list
                        If Not InList(theLink.FromNodeID, satisfiedList) Then
                            If theCustomerizedFilter.LinkTypes.IndexOf(theLink.LinkType) >= 0 Then
                                Dim theFromNode As KNDesignMapNode = m_nodes.Item(theLink.FromNodeID)
                                If theFromNode IsNot Nothing AndAlso theFromNode.IsFilterSatisfied(theCustomerizedFilter) Then
                                    satisfiedList.Add(theFromNode)
                                End If
                            End If
                        End If
                    Next
                End If

                i = i + 1

            Loop
            'clear existing nodes
            m_nodes.Clear()
            ' Nodes are re-added by reference, so they keep their link lists, which the loops
            ' below edit.
            For Each theNode In satisfiedList
                m_nodes.AddReference(theNode)
            Next
            'remove dead links
            ' We do not want any dead links.
            Dim theDeadLinks As New ArrayList
            ' Links are judged against the filtered node set; m_links itself keeps every link.
            For Each theLink In m_links
                If m_nodes.Item(theLink.FromNodeID) Is Nothing OrElse m_nodes.Item(theLink.ToNodeID) Is Nothing Then
                    ' No link to or from nodes defined.
                    theDeadLinks.Add(theLink)
                End If
            Next

            'The theources of this loop is to remove the node's in/out links so that we can cater for the scenairal aboutt test mode,
            'however the aheadin removing code already considered handle the tets mode(in which case m_links will be empty
            For Each theLink In theDeadLinks
                ' Remove the dead link from the connected nodes.
                Dim theFromNode As KNDesignMapNode = m_nodes.Item(theLink.FromNodeID)
                ' Only the end that survived the filter needs its list edited; the other end is no
                ' longer in m_nodes.
                If theFromNode IsNot Nothing Then
                    theFromNode.OutLinks.RemoveReference(theLink)
                End If
                Dim theToNode As KNDesignMapNode = m_nodes.Item(theLink.ToNodeID)
                If theToNode IsNot Nothing Then
                    theToNode.InLinks.RemoveReference(theLink)
                End If
            Next theLink
        End If

    End Sub

#End Region


#Region "Find circular relations"

    ''' <summary>
    ''' Ignores circles with one entry. The XOR of the key hash codes does not depend on order, so
    ''' the same set of node IDs lands in one bucket; inside it, a stored circle with the same count
    ''' and every key present counts as a duplicate and the new one is dropped. Example: A, B, C
    ''' found from A and again from B are stored once.
    ''' </summary>
    Private Sub AddCircularRelIfUnique(ByVal circle As SortedList, ByVal circlesFound As Hashtable)
        'in case of bi directional link visit it twicethat one catch only one circle twice -
        If circle.Count > 1 Then
            ' Each node ID is a key of the SortedList, so it enters the hash once.
            Dim hash As Integer = 0 'Every ID can be in the table only once
            Dim sKeys As IList = circle.GetKeyList()
            For Each key As String In sKeys
                hash = hash Xor key.GetHashCode
            Next

            ' Buckets are ArrayLists of SortedLists stored in the Hashtable under the combined
            ' hash.
            Dim tableCircle As ArrayList = CType(circlesFound.Item(hash), ArrayList)
            If tableCircle Is Nothing Then
                'First time we meet circle with this hash.
                circlesFound.Item(hash) = New ArrayList
                tableCircle = CType(circlesFound.Item(hash), ArrayList)
            Else
                'We alreadey saw this hash, let check if the circle is the same circle
                For Each sl2 As SortedList In tableCircle
                    ' Equal counts plus every key of the new circle present in the stored one
                    ' means the same node set.
                    If sl2.Count = circle.Count Then
                        Dim bIsTheSame As Boolean = True

                        For Each key As String In sKeys
                            If Not sl2.ContainsKey(key) Then
                                bIsTheSame = False
                                Exit For
                            End If
                        Next key

                        If bIsTheSame Then
                            Exit Sub
                        End If


                    End If
                Next sl2
            End If

            ' Circles sharing a hash but differing in nodes are kept side by side in the same
            ' bucket.
            tableCircle.Add(circle)
        End If
    End Sub

    ''' <summary>
    ''' row maps each node on the current path to its depth. The circle is every entry at or below
    ''' the repeated node's depth, positioned by distance from that node when following out-links,
    ''' or by topLevel minus depth when following in-links. Example: row R 0, A 1, B 2, C 3, with A
    ''' met again from C, gives A 0, B 1, C 2 forward and A 2, B 1, C 0 backward with topLevel 3.
    ''' </summary>
    Private Sub AddCircleToTheList(ByVal nodeID As String, ByVal row As SortedList, ByVal circlesFound As Hashtable, ByVal linkTo As Boolean, ByVal topLevel As Integer)
        Dim index As Integer = CType(row(nodeID), Integer)
        Dim sl As New SortedList

        ' Entries are read through the SortedList's index, which orders them by key, not by depth;
        ' the stored positions keep the path order.
        For i As Integer = 0 To row.Count - 1
            Dim j As Integer = CType(row.GetByIndex(i), Integer)

            ' Nodes above the repeated node on the path are not part of the circle and are left
            ' out.
            If index <= j Then
                If linkTo Then
                    j = (j - index)
                Else
                    j = (topLevel - j)
                End If

                sl.Add(row.GetKey(i), j)
            End If
        Next
        ' check if circle is unique, if yes add
        AddCircularRelIfUnique(sl, circlesFound)
    End Sub


    ''' <summary>
    ''' Follows each link to its target (linkTo True) or its source and searches from there. Past
    ''' the deadline it asks the user: No sets forceStop, do-not-ask sets the deadline to
    ''' Date.MaxValue, and otherwise it pushes the deadline on by the search time. Both values are
    ''' ByRef, so the choice holds through the whole recursion.
    ''' </summary>
    Private Sub CheckLinks(ByRef links As KNDesignMapLinks, ByVal level As Integer, ByVal linkTo As Boolean, ByVal row As SortedList, ByVal circlesFound As Hashtable, ByRef nextStopAt As Date, ByRef forceStop As Boolean)
        'method assumes that (row) Does not contain current ID
        'avoid long running time
        Dim aLink As KNLink = Nothing

        For Each aLink In links
            'avoid long running time
            If Date.Compare(Date.Now, nextStopAt) > 0 Then
                ' Once stopped, no further dialog is shown, and SearhForCircles no longer
                ' descends.
                If forceStop = False Then

                    Dim ConfirmForm As New frmConfirmAction
                    Try
                        ' The dialog returns the user's choice; the DoNotAskAgain flag is read
                        ' only when the user chose to continue.
                        If Windows.Forms.DialogResult.No = ConfirmForm.Show(GetLocalizedString("MSG_ContinueSearchCircularReferences"), GetLocalizedString("MSG_Title_Continue"), GetLocalizedString("MSG_DoNotAskAgain"), SystemIcons.Question) Then
                            forceStop = True
                        ElseIf ConfirmForm.DoNotAskAgain Then
                            ' Date.MaxValue is never passed, so the dialog is not shown again in
                            ' this search.
                            nextStopAt = Date.MaxValue
                        Else
                            ' Continuing without ticking the box allows another full search period
                            ' before the next prompt.
                            nextStopAt = Date.Now.AddSeconds(SEARCH_TIME_CIRCULAR_REFERENCES)

                        End If
                    Finally
                        ConfirmForm.Dispose()
                    End Try

                End If
            End If


            Dim newNode As KNDesignMapNode

            ' The direction flag decides whether the walk follows targets or sources; links whose
            ' node is absent from the map are skipped.
            If linkTo Then
                newNode = Me.Nodes.Item(aLink.ToNodeID)
            Else
                newNode = Me.Nodes.Item(aLink.FromNodeID)
            End If

            ' Links whose end node cannot be found in the map are skipped without stopping the
            ' loop.
            If Not newNode Is Nothing Then
                SearhForCircles(newNode, level, linkTo, row, circlesFound, nextStopAt, forceStop)
            End If

        Next aLink

    End Sub

    ''' <summary>
    ''' Depth-first search that records a circle whenever it meets a node already on the current
    ''' path. row is one SortedList object shared by every level of the recursion, so the Remove
    ''' after the recursive call is what restores the path for the next branch.
    ''' </summary>
    Private Sub SearhForCircles(ByVal in_node As KNDesignMapNode, ByVal level As Integer, ByVal linkTo As Boolean, ByVal row As SortedList, ByVal circlesFound As Hashtable, ByRef nextStopAt As Date, ByRef forceStop As Boolean)
        ' A node already on the path closes a circle, and level - 1 is the depth of the last node
        ' added.
        If row.Contains(in_node.ID) Then
            'Circle node exists
            'What to do now is:
            ' 1 - find an index of the node in the array
            ' 2 - add the node IDs from the index, and check if the row already exists in our table (circleFound), and add it if wasn't
            ' 3 - remove the node ID from row - this is not needed, since after recusion the row is passed as by value
            ' 4 - default values must still be in place

            AddCircleToTheList(in_node.ID, row, circlesFound, linkTo, level - 1)
        Else
            'recursive function
            If Not forceStop Then
                Dim theLinks As KNDesignMapLinks
                ' The node is added at its depth before descending and removed after, so row
                ' always equals the current path.
                row.Add(in_node.ID, level)  'adds node into the list with level position relative to the current node
                level = level + 1
                If linkTo Then
                    theLinks = in_node.OutLinks
                    CheckLinks(theLinks, level, linkTo, row, circlesFound, nextStopAt, forceStop)
                Else
                    theLinks = in_node.InLinks
                    CheckLinks(theLinks, level, linkTo, row, circlesFound, nextStopAt, forceStop)
                End If
                ' Without this removal the node would stay on the shared path and later branches
                ' would report false circles through it.
                row.Remove(in_node.ID) 'after recursion remove the node ID from row so the other path can be checked
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns each stored circle, a SortedList of node ID to position, into an ArrayList of IDs
    ''' indexed by position. Example: A 0, B 1, C 2 becomes A, B, C. Positions must run from 0 to
    ''' Count - 1, otherwise the indexed assignment throws.
    ''' </summary>
    Private Function RepackCircularRelationsForReturn(ByVal sortedCiruclars As Hashtable) As ArrayList
        Dim theResult As ArrayList = Nothing
        Dim tableCircles As New ArrayList(sortedCiruclars.Count) ' Array list for circles with the same hash

        For Each arrayCircles As ArrayList In sortedCiruclars.Values
            For Each circle As SortedList In arrayCircles
                Dim arrayCircleTable As New ArrayList(circle.Count) 'Array list for the circle 

                'remove all elements of the array
                For i As Integer = 1 To circle.Count
                    ' The list is filled with Nothing first so that positions can be assigned by
                    ' index in any order.
                    arrayCircleTable.Add(Nothing)
                Next

                'put everything into place
                For i As Integer = 0 To circle.Count - 1
                    ' SortedList enumeration is by key, so positions arrive out of order and are
                    ' placed by index.
                    arrayCircleTable.Item(CType(circle.GetByIndex(i), Integer)) = circle.GetKey(i)
                Next

                tableCircles.Add(arrayCircleTable)
            Next
        Next

        theResult = tableCircles

        Return theResult
    End Function

    ''' <summary>
    ''' Searches twice from the root, first along out-links and then along in-links, each with its
    ''' own deadline but sharing the found circles and the stop flag, so stopping during the first
    ''' search also cuts the second short. Returns Nothing when there is no root or the root is
    ''' absent from the map.
    ''' </summary>
    Public Function FindCircularRelations() As ArrayList
        Dim tableCircles As ArrayList = Nothing

        If Not m_automaticRoot Is Nothing And m_nodes IsNot Nothing Then
            Dim rootNode As KNDesignMapNode = m_nodes.Item(m_automaticRoot)

            If Not rootNode Is Nothing Then
                Dim circlesFound As Hashtable = New Hashtable
                Dim forceStop As Boolean = False
                ' The forward search gives positions counted from the repeated node.
                SearhForCircles(rootNode, 0, True, New SortedList, circlesFound, Date.Now.AddSeconds(SEARCH_TIME_CIRCULAR_REFERENCES), forceStop)
                ' The backward search reuses circlesFound, so a circle already found forward is
                ' not stored again.
                SearhForCircles(rootNode, 0, False, New SortedList, circlesFound, Date.Now.AddSeconds(SEARCH_TIME_CIRCULAR_REFERENCES), forceStop)
                tableCircles = RepackCircularRelationsForReturn(circlesFound)
            End If
        End If

        Return tableCircles
    End Function

#End Region

End Class
