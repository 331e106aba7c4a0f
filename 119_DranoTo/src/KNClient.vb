Imports System.IO
Imports System.Text
Imports ObbeRix

''' <summary>
''' Class provided for backward compatability.
''' </summary>
''' <remarks></remarks>
Public Class KNClient
    ''' <summary>
    ''' dmDB Nothing means not connected. Every method then returns its type's default (Nothing,
    ''' False or 0) or throws, and IsConnected simply tests this field.
    ''' </summary>
    Private client As NorteVo.ZenteBex
    Private dmDB As DMDatabase
    Private m_local As Boolean
    Private m_imageHash As New Dictionary(Of String, Image)

    

    ''' <summary>
    ''' Returns the live dictionary, not a copy, so all callers share and may change one image
    ''' cache.
    ''' </summary>
    Public ReadOnly Property ImageHashtable() As Dictionary(Of String, Image)
        Get
            Return m_imageHash
        End Get
    End Property

    Public ReadOnly Property IsLocal() As Boolean
        Get
            Return m_local
        End Get
    End Property

#Region "DBClient - OO to Procedural Interface Translation"
    ''' <summary>
    ''' Converts KN Id to DMDB ID
    ''' Interface helper
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function KNIDToPWID(ByVal id As String) As Integer
        ' Maps a KN ID string to the integer key the database uses. Nothing, the unassigned
        ' marker and the empty string all map to 0, which the rest of this class treats as "no
        ' row yet".
        If id Is Nothing Then Return 0
        If KNSystem.UnassignedDBID = id Or "" = id Then Return 0
        ' An ID with a dash is a compound key and has no single integer form, so it also maps
        ' to 0 instead of failing in Convert.ToInt32.
        If 0 <= id.IndexOf("-") Then ' compound keys
            Return 0
        Else
            ' An ID containing "B" has its first character dropped before conversion, so both
            ' "B42" and "42" give 42. Any other non-numeric text makes Convert.ToInt32 throw a
            ' FormatException. Callers with a Try block turn that into a server error message;
            ' the others pass it on.
            If (0 > id.IndexOf("B")) Then
                Return Convert.ToInt32(id)
            Else
                Return Convert.ToInt32(id.Remove(0, 1))
            End If
        End If
    End Function

    ''' <summary>
    ''' Converts a list of KN Ids to list of DMDB Ids
    ''' Interface helper       
    ''' </summary>
    ''' <param name="ids"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function KNIDArrayToPWIDArray(ByVal ids() As String) As Integer()
        ' Nothing passes through as Nothing, not as an empty array. Unassigned or compound IDs
        ' appear as 0 in the result.
        If ids Is Nothing Then Return Nothing
        Dim retVal(ids.Length - 1) As Integer
        For i As Integer = 0 To ids.Length - 1
            retVal(i) = KNIDToPWID(ids(i))
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Converts DMDB ID to KN ID
    ''' Interface helper       
    ''' </summary>
    ''' <param name="id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PWIDToKNID(ByVal id As Integer) As String
        ' Plain decimal text with no prefix, so 42 becomes "42". An ID "B42" sent through
        ' KNIDToPWID therefore comes back as "42".
        Return Convert.ToString(id)
    End Function

    ''' <summary>
    ''' Converts boolean to 1 or 0 for DMDB
    ''' </summary>
    ''' <param name="b"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function KNBoolToPWInt(ByVal b As Boolean) As Integer
        ' The database stores flags as integers, True as 1 and False as 0. Readers in this
        ' class treat any nonzero value as True.
        Dim in_int As Integer = 0
        If b Then
            in_int = 1
        Else
            in_int = 0
        End If
        Return in_int
    End Function

    ''' <summary>
    ''' Creates a container bypassing the server Do not use!!!!!!!!!!!!!!!!!
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_storeID"></param>
    ''' <param name="in_name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddContainer(ByRef in_storeID As String, ByRef in_name As String) As KNContainerTreeNode
        ' Without a database the result stays Nothing. A DB error is shown to the user and
        ' also gives Nothing, so callers cannot tell the two apart.
        Dim resultingNode As KNContainerTreeNode
        If Not dmDB Is Nothing Then
            Try
                Dim newNodeItem As ContainerTreeNodeItem = dmDB.CreateContainer(in_storeID, in_name)

                ' CreateContainer may return Nothing, which is passed on without a message.
                If newNodeItem Is Nothing Then
                    Return Nothing
                End If
                Dim newNodeStub As New NorteVo.ContainerTreeNode
                newNodeStub.ID = PWIDToKNID(newNodeItem.ID)
                newNodeStub.parentID = PWIDToKNID(newNodeItem.ParentID)
                newNodeStub.name = newNodeItem.Name
                newNodeStub.designNodeID = ""
                ' A NodeID of 0 means the folder is not tied to a design node; the KN stub
                ' shows that as an empty designNodeID.
                If newNodeItem.NodeID <> 0 Then newNodeStub.designNodeID = PWIDToKNID(newNodeItem.NodeID)

                resultingNode = New KNContainerTreeNode()
                resultingNode.Stub = newNodeStub
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                resultingNode = Nothing
            End Try
        End If
        Return resultingNode
    End Function

    Public Function AddContainerTreeNode(ByRef in_node As KNContainerTreeNode) As KNContainerTreeNode
        Dim resultingNode As KNContainerTreeNode
        If Not dmDB Is Nothing Then
            Try
                Dim nodeItem As New ContainerTreeNodeItem
                ' ID 0 marks a new row, and NodeID 0 means no linked design node until one is
                ' set below.
                nodeItem.ID = 0
                nodeItem.ParentID = KNIDToPWID(in_node.Stub.parentID)
                nodeItem.ProjectGuid = Nothing
                nodeItem.NodeID = 0
                nodeItem.Name = in_node.Stub.name
                ' if name is longer than 50 characters truncate the rest
                If 50 < nodeItem.Name.Length() Then
                    ' For example, a 60-character name is stored as its first 50, and the
                    ' returned stub carries the shortened name, not the caller's. A Nothing
                    ' name throws on Length and ends in the Catch, which shows a message and
                    ' returns Nothing.
                    nodeItem.Name = in_node.Stub.name.Substring(0, 50)
                End If
                ' Only a non-empty designNodeID links the folder to a node; Nothing or ""
                ' leaves NodeID at 0.
                If Not in_node.Stub.designNodeID Is Nothing Then
                    If (0 < in_node.Stub.designNodeID.Length) Then
                        nodeItem.NodeID = KNIDToPWID(in_node.Stub.designNodeID)
                    End If
                End If
                dmDB.InsertContainerNode(nodeItem)

                ' nodeItem.ID has been modified to hold the new Id
                Dim newNodeStub As New NorteVo.ContainerTreeNode
                newNodeStub.ID = PWIDToKNID(nodeItem.ID)
                newNodeStub.parentID = PWIDToKNID(nodeItem.ParentID)
                newNodeStub.name = nodeItem.Name
                newNodeStub.designNodeID = ""
                If Not nodeItem.NodeID = 0 Then newNodeStub.designNodeID = PWIDToKNID(nodeItem.NodeID)

                resultingNode = New KNContainerTreeNode()
                resultingNode.Stub = newNodeStub
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                resultingNode = Nothing
            End Try
        End If
        Return resultingNode
    End Function

    ''' <summary>
    ''' Adds a new CPMTreeNode using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_cpmNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddCPMNode(ByRef in_cpmNode As KNCPMTreeNode) As KNCPMTreeNode
        ' Always returns Nothing; no CPM node is stored.
        Return Nothing
    End Function
    ' helper
    Private Function AddDesignMap(ByRef in_storeID As String, ByRef in_name As String, ByRef in_guid As String, ByRef in_type As String) As KNDesignMap
        ' Shared by the design, container and component map creators; only in_type differs.
        ' Returns Nothing without a database, or after a DB error that is shown to the user.
        AddDesignMap = Nothing
        If Not dmDB Is Nothing Then
            Try
                Dim mapItem As New DesignMapItem
                mapItem.ID = 0
                mapItem.Name = in_name
                mapItem.ProjectGuid = in_storeID
                mapItem.GuidID = in_guid
                mapItem.Type = in_type
                dmDB.InsertDesignMap(mapItem)

                ' The stub is built from mapItem after the insert, so it reflects the values
                ' mapItem holds at that point.
                Dim stubDM As NorteVo.DesignMap = DesignMapStubFromPWDesignMap(mapItem)
                AddDesignMap = New KNDesignMap()
                AddDesignMap.Stub = stubDM
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                AddDesignMap = Nothing
            End Try
        End If
    End Function
    ''' <summary>
    ''' Builds a KN stub from a database map item. The nodes array is always left empty; map
    ''' membership is carried only in nodeRevisions. Missing Nodes or Links give empty arrays,
    ''' never Nothing.
    ''' </summary>
    Private Function DesignMapStubFromPWDesignMap(ByVal pwStub As DESIGNMAPITEM) As NorteVo.DesignMap
        Dim tmpKnDesignMap As New NorteVo.DesignMap
        tmpKnDesignMap.ID = PWIDToKNID(pwStub.ID)
        ' An AutomaticRoot of 0 becomes the text "0", not an empty ID.
        tmpKnDesignMap.automaticRoot = PWIDToKNID(pwStub.AutomaticRoot)
        tmpKnDesignMap.knowledgeStoreID = pwStub.ProjectGuid
        tmpKnDesignMap.name = pwStub.Name
        tmpKnDesignMap.revisionScheme = pwStub.RevisionScheme
        tmpKnDesignMap.URI = pwStub.GuidID
        tmpKnDesignMap.type = pwStub.Type
        ' in these cases leave arrays empty
        tmpKnDesignMap.links = New NorteVo.DesignMapLink() {}
        tmpKnDesignMap.nodes = New NorteVo.DesignMapNode() {}
        tmpKnDesignMap.nodeRevisions = New NorteVo.DesignMapNodeRevision() {} ' empty array
        If Not pwStub.Nodes Is Nothing Then
            tmpKnDesignMap.nodeRevisions = MakeKNNodeRevArray(pwStub.Nodes)
        End If
        If Not pwStub.Links Is Nothing Then
            tmpKnDesignMap.links = MakeKNLinkStubArray(pwStub.Links)
        End If
        Return tmpKnDesignMap
    End Function
    ''' <summary>
    ''' Creates a designmap
    ''' </summary>
    ''' <param name="in_storeID"></param>
    ''' <param name="in_name"></param>
    ''' <param name="in_guid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddDesignMap(ByRef in_storeID As String, ByRef in_name As String, ByRef in_guid As String) As KNDesignMap
        Return AddDesignMap(in_storeID, in_name, in_guid, ObbeRix.DesignMapType.DesignMap)
    End Function

    ''' <summary>
    ''' Creates a containermap
    ''' </summary>
    ''' <param name="in_storeID"></param>
    ''' <param name="in_name"></param>
    ''' <param name="in_guid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddContainerMap(ByRef in_storeID As String, ByRef in_name As String, ByRef in_guid As String) As KNDesignMap
        Return AddDesignMap(in_storeID, in_name, in_guid, ObbeRix.DesignMapType.Container)
    End Function

    ''' <summary>
    ''' Creates a componentmap
    ''' </summary>
    ''' <param name="in_storeID"></param>
    ''' <param name="in_name"></param>
    ''' <param name="in_guid"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddComponentMap(ByRef in_storeID As String, ByRef in_name As String, ByRef in_guid As String) As KNDesignMap
        Return AddDesignMap(in_storeID, in_name, in_guid, ObbeRix.DesignMapType.Component)
    End Function

    ''' <summary>
    ''' Obsolete. don't do anything
    ''' </summary>
    ''' <param name="in_document"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddDocument(ByRef in_document As KNDocument) As KNDocument
        ' Nothing is stored; the same object is handed back.
        Return in_document
    End Function

    ''' <summary>
    ''' The event type "OnSet" marks a status action; any other event type is stored as a
    ''' keyword action. RemoveKeywordAction uses the same rule, so both must change together, or
    ''' removal will not find the row.
    ''' </summary>
    Public Function AddKeywordAction(ByRef in_keywordId As String, ByRef in_legacyObjectTypeID As String, ByRef in_eventType As String) As Boolean
        If Not dmDB Is Nothing Then
            Dim action As New KeywordActionItem
            action.KeywordId = KNIDToPWID(in_keywordId)
            action.TypeId = KeywordActionType.Keyword
            If "OnSet" = in_eventType Then
                action.TypeId = KeywordActionType.Status
            End If
            action.LegacyObjTypeId = KNIDToPWID(in_legacyObjectTypeID)
            action.EventType = in_eventType
            ' DB errors give False with no message, unlike most methods here. Without a
            ' database the function falls through and returns False, the Boolean default.
            Try
                dmDB.InsertKeywordAction(action)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds a new Project using DMDB
    ''' Deprecated - ObbeRix3.5
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_project"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddKnowledgeStore(ByVal in_project As KNProject) As KNProject
        ' Nothing is stored; the same project is handed back.
        Return in_project
    End Function

    ''' <summary>
    ''' Adds a new legacy object type using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_legacyObjectType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddLegacyObjectType(ByRef in_legacyObjectType As KNLegacyObjectType) As KNLegacyObjectType
        ' There is no Try here, so DB errors reach the caller. Without a database the result
        ' is Nothing.
        If Not dmDB Is Nothing Then
            Dim newLegacyObjectTypeItem As New LegacyObjectTypeItem
            newLegacyObjectTypeItem.ClassName = in_legacyObjectType.Stub.className
            newLegacyObjectTypeItem.ID = 0
            newLegacyObjectTypeItem.Type = in_legacyObjectType.Stub.type
            newLegacyObjectTypeItem.Name = in_legacyObjectType.Stub.name
            newLegacyObjectTypeItem.OriginalType = in_legacyObjectType.Stub.originalType
            ' The setupData string is split on "|" into ordered rows keyed by the type's ID.
            newLegacyObjectTypeItem.SetupData = UnpackActionData( _
                                in_legacyObjectType.Stub.setupData, in_legacyObjectType.Stub.ID)
            dmDB.InsertLegacyObjectType(newLegacyObjectTypeItem)

            Dim newLegacyObjectTypeStub As New NorteVo.LegacyObjectType
            newLegacyObjectTypeStub.className = newLegacyObjectTypeItem.ClassName
            newLegacyObjectTypeStub.ID = PWIDToKNID(newLegacyObjectTypeItem.ID)
            newLegacyObjectTypeStub.name = newLegacyObjectTypeItem.Name
            newLegacyObjectTypeStub.originalType = newLegacyObjectTypeItem.OriginalType
            ' Packing joins the rows with "|" again, so an empty setupData string comes back
            ' as Nothing.
            newLegacyObjectTypeStub.setupData = PackActionData(newLegacyObjectTypeItem.SetupData)
            newLegacyObjectTypeStub.type = newLegacyObjectTypeItem.Type

            Dim newKNLegacyObjectType As KNLegacyObjectType = New KNLegacyObjectType
            newKNLegacyObjectType.Stub = newLegacyObjectTypeStub

            Return newKNLegacyObjectType
        End If
    End Function

    Public Function UpdateLegacyObjectType(ByRef in_legacyObjectType As KNLegacyObjectType)
        If Not dmDB Is Nothing Then
            Dim newLegacyObjectTypeItem As New LegacyObjectTypeItem
            newLegacyObjectTypeItem.ClassName = in_legacyObjectType.Stub.className
            ' The row key comes from in_legacyObjectType.ID, while the setup rows are keyed
            ' from Stub.ID. Both go through KNIDToPWID.
            newLegacyObjectTypeItem.ID = KNIDToPWID(in_legacyObjectType.ID)
            newLegacyObjectTypeItem.Type = in_legacyObjectType.Stub.type
            newLegacyObjectTypeItem.Name = in_legacyObjectType.Stub.name
            newLegacyObjectTypeItem.OriginalType = in_legacyObjectType.Stub.originalType
            newLegacyObjectTypeItem.SetupData = UnpackActionData( _
                                in_legacyObjectType.Stub.setupData, in_legacyObjectType.Stub.ID)
            dmDB.UpdateLegacyObjectType(newLegacyObjectTypeItem)
        End If
    End Function

    Public Function UpdateLegacyObjectType(ByRef in_legacyObjectType As KNLegacyObjectType, _
                    ByRef in_setupData As KNLegacyObjectSetupItem()) As Boolean
        ' The items are packed into their "|" form on the object before the single-argument
        ' overload stores them. Always returns True, even without a database.
        in_legacyObjectType.SetupData = PackActionData(MakeLegacyObjectSetupItemArray(in_setupData))
        UpdateLegacyObjectType(in_legacyObjectType)
        Return True
    End Function

    Public Function RemoveLegacyObjectType(ByRef in_legacyObjectType As KNLegacyObjectType)
        If Not dmDB Is Nothing Then
            dmDB.DeleteLegacyObjectType(KNIDToPWID(in_legacyObjectType.ID))
        End If
    End Function

#Region "SetLinkAction"
    ''' <summary>
    ''' Sets the link to fire actions for a legacy object type
    ''' </summary>
    ''' <param name="in_linkTypeID"></param>
    ''' <param name="in_legacyObjectTypeID"></param>
    ''' <param name="in_eventType"></param>
    ''' <returns></returns>
    ''' <remarks>function was needed to put together KNLinkAction object</remarks>
    Public Function AddLinkAction(ByRef in_linkTypeID As String, ByRef in_legacyObjectTypeID As String, _
                                            ByRef in_eventType As String) As KNLinkAction
        ' The legacy object type is looked up first. If it does not exist, no action row is
        ' inserted and Nothing is returned. Its class name, name and original type fill the
        ' returned stub.
        If Not dmDB Is Nothing Then
            Dim legObjType As LegacyObjectTypeItem = _
                                    dmDB.SelectLegacyObjectType(KNIDToPWID(in_legacyObjectTypeID))
            If legObjType Is Nothing Then Return Nothing
            Dim action As New KeywordActionItem
            action.KeywordId = KNIDToPWID(in_linkTypeID)
            ' TypeId Link separates link actions from keyword and status actions. KeywordId
            ' holds the link type ID here.
            action.TypeId = KeywordActionType.Link
            action.LegacyObjTypeId = KNIDToPWID(in_legacyObjectTypeID)
            action.EventType = in_eventType
            dmDB.InsertKeywordAction(action)

            Dim resultAction As New NorteVo.LinkAction
            resultAction.linkTypeID = PWIDToKNID(action.KeywordId)
            resultAction.className = legObjType.ClassName
            resultAction.actionName = legObjType.Name
            ' documentID is always "1", the same value MakeKeywordActionArray sets, so stubs
            ' from both paths look alike.
            resultAction.documentID = "1"
            resultAction.originalType = legObjType.OriginalType
            resultAction.eventType = action.EventType
            Dim newKNLinkAction As New KNLinkAction
            newKNLinkAction.Stub = resultAction
            Return newKNLinkAction
        Else
            Return Nothing
        End If
    End Function
#End Region

    ''' <summary>
    ''' Adds a new link using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_link"></param>
    ''' <returns>true if succeeded</returns>
    ''' <remarks></remarks>
    Public Function AddLinkToDB(ByRef in_link As KNLink) As Boolean
        ' The link is identified by map, from node, to node and link type. RemoveLinkFromDB
        ' builds the same four values to find it.
        If Not dmDB Is Nothing Then
            Try
                Dim linkItem As New DesignMapLinkItem
                linkItem.DesignMapID = KNIDToPWID(in_link.DesignMapID)
                linkItem.FromNodeID = KNIDToPWID(in_link.FromNodeID)
                linkItem.ToNodeID = KNIDToPWID(in_link.ToNodeID)
                linkItem.TypeID = KNIDToPWID(in_link.LinkType.ID)
                linkItem.Status = Nothing ' Not Supported

                dmDB.InsertDesignMapLink(linkItem)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds a new link type using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_linkType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddLinkType(ByRef in_linkType As KNLinkType) As KNLinkType
        ' The three flags are stored as 1 or 0 and read back with nonzero meaning True. There
        ' is no Try, so DB errors reach the caller.
        If Not dmDB Is Nothing Then
            Dim linkTypeItem As New LinkTypeItem
            linkTypeItem.ID = 0
            linkTypeItem.Name = in_linkType.Stub.name
            linkTypeItem.IsCritical = KNBoolToPWInt(in_linkType.Stub.criticalPath)
            linkTypeItem.TransferParams = KNBoolToPWInt(in_linkType.Stub.transferParameter)
            linkTypeItem.Direction = KNBoolToPWInt(in_linkType.Stub.affectAsDirection)
            dmDB.InsertLinkType(linkTypeItem)

            Dim outStub As New NorteVo.DesignMapLinkType
            outStub.ID = PWIDToKNID(linkTypeItem.ID)
            outStub.name = linkTypeItem.Name
            outStub.criticalPath = (Not linkTypeItem.IsCritical = 0)
            outStub.transferParameter = (Not linkTypeItem.TransferParams = 0)
            outStub.affectAsDirection = (Not linkTypeItem.Direction = 0)
            Dim outKNLinkType As New KNLinkType
            outKNLinkType.Stub = outStub

            Return outKNLinkType
        Else
            ' no dmDB so return nothing
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds a new node using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMapID"></param>
    ''' <param name="in_nodeType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddNode(ByRef in_designMapID As String, ByRef in_nodeType As String) As NorteVo.DesignMapNode
        ' NextRevision 1 means no revision has been written yet. The stub's revisions are
        ' NextRevision - 1, so 0 for a fresh node. StatusID 0 means no status.
        If Not dmDB Is Nothing Then
            Try
                Dim newKnNode As NorteVo.DesignMapNode
                Dim nodeItem As New DesignNodeItem()
                nodeItem.MasterMapID = KNIDToPWID(in_designMapID)
                nodeItem.NextRevision = 1
                nodeItem.TypeID = KNIDToPWID(in_nodeType)
                nodeItem.StatusID = 0       ' no status
                nodeItem.ID = 0
                dmDB.InsertDesignNode(nodeItem)
                ' return KN version of the NodeItem            
                newKnNode = New NorteVo.DesignMapNode()
                newKnNode.nodeType = PWIDToKNID(nodeItem.TypeID)
                newKnNode.ownerID = PWIDToKNID(nodeItem.MasterMapID)
                newKnNode.latestRevision = nodeItem.NextRevision - 1
                newKnNode.currentRevision = nodeItem.NextRevision - 1
                newKnNode.ID = PWIDToKNID(nodeItem.ID)
                newKnNode.insertTime = KNTime.GetSecondsFromTime(nodeItem.InsertTime)
                newKnNode.status = Convert.ToString(nodeItem.StatusID)
                newKnNode.condition = ""
                ' The creator comes from g_repository's current user, while AddNodeRevision
                ' reads g_system.CurrentUser.
                newKnNode.createUserID = g_repository.GetCurrentUser.ID
                newKnNode.displayText = ""
                newKnNode.formattedDisplayText = ""
                newKnNode.shortText = ""
                newKnNode.condition = ""
                newKnNode.parameters = New NorteVo.Parameter() {}
                newKnNode.eventAnswers = New NorteVo.EventAnswer() {}
                ' The node is also added to its own map. If that step fails, it shows its own
                ' message, but the node is still returned.
                AddNodeToDB(in_designMapID, newKnNode.ID)

                Return newKnNode
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adds a new node revision using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_node"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddNodeRevision(ByRef in_node As KNNode) As NorteVo.DesignMapNode
        ' Writes a new revision of in_node and updates in_node.Stub in place with the stored
        ' revision numbers, then returns that same stub. On a DB error the user sees a message
        ' and Nothing comes back, but parameter names in the stub may already have been
        ' changed.
        If Not dmDB Is Nothing Then
            Try
                Dim stub As NorteVo.DesignMapNode = in_node.Stub
                Dim nodeRevItem As New NodeRevisionItem
                ' ChangeTime, ID and LegacyObjectID start at 0; the row read back below
                ' supplies the stored change time.
                nodeRevItem.ChangeTime = 0
                nodeRevItem.NodeID = KNIDToPWID(in_node.ID)
                nodeRevItem.ID = 0
                nodeRevItem.LegacyObjectID = 0
                nodeRevItem.UserID = g_system.CurrentUser.ID
                ' A legacy object in test mode is never linked to the revision.
                If (Not in_node.LegacyObject Is Nothing) Then
                    If Not in_node.LegacyObject.IsTestMode Then
                        nodeRevItem.LegacyObjectID = KNIDToPWID(in_node.LegacyObject.ID)
                        ' An ID that maps to 0 means the legacy object is not in the database
                        ' yet. A full LegacyObj is then attached so it can be inserted
                        ' together with the revision.
                        If (nodeRevItem.LegacyObjectID = 0) Then
                            nodeRevItem.LegacyObj = New LegacyObjectItem
                            nodeRevItem.LegacyObj.ID = 0
                            nodeRevItem.LegacyObj.DocumentGuid = in_node.LegacyObject.Document.ID
                            nodeRevItem.LegacyObj.Reference = in_node.LegacyObject.Reference
                            nodeRevItem.LegacyObj.TypeID = KNIDToPWID(in_node.LegacyObject.LegacyObjectType.ID)
                            nodeRevItem.LegacyObj.LinkStatus = in_node.LegacyObject.LinkStatus
                        End If
                    End If
                End If
                nodeRevItem.ShortText = in_node.ShortText
                nodeRevItem.Text = in_node.DisplayText
                nodeRevItem.FormatedText = in_node.Rtf
                If Not stub.parameters Is Nothing Then
                    ' One parameter slot per input parameter, in the same order.
                    nodeRevItem.Parameters = New NodeRevisionParamItem(stub.parameters.GetLength(0) - 1) {}
                    Dim cnt As Integer = 0
                    ' Numbering restarts at 1 on every call: the first two unnamed parameters
                    ' become "Unknown_1" and "Unknown_2".
                    Dim unknownCount As Integer = 1
                    For Each param As NorteVo.Parameter In stub.parameters
                        nodeRevItem.Parameters(cnt) = New NodeRevisionParamItem
                        nodeRevItem.Parameters(cnt).ParamID = KNIDToPWID(param.ID)
                        nodeRevItem.Parameters(cnt).DefaultParamRefID = KNIDToPWID(param.defaultIdRef)
                        nodeRevItem.Parameters(cnt).Name = param.name
                        nodeRevItem.Parameters(cnt).Value = param.value
                        nodeRevItem.Parameters(cnt).Unit = param.unit
                        nodeRevItem.Parameters(cnt).Reference = param.reference
                        nodeRevItem.Parameters(cnt).Direction = param.direction
                        If String.IsNullOrEmpty(nodeRevItem.Parameters(cnt).Name) Then
                            ' Database parameter name cannot be null - substitute unknown string for null name.
                            nodeRevItem.Parameters(cnt).Name = "Unknown_" & Convert.ToString(unknownCount)
                            param.name = nodeRevItem.Parameters(cnt).Name   ' Need to change original KN parameter name as well.
                            unknownCount = unknownCount + 1
                        End If
                        cnt = cnt + 1
                    Next
                End If
                ' Condition slots are one for a non-empty main condition plus one per
                ' conditional look. Example: a condition and two looks give 3 items, with the
                ' condition at index 0 and the looks at 1 and 2.
                Dim cdsCount As Object = 0

                If in_node.Condition IsNot Nothing AndAlso 0 < in_node.Condition.Length Then
                    cdsCount = 1
                End If

                If Not in_node.ConditionalLooks Is Nothing Then
                    cdsCount += in_node.ConditionalLooks.Count
                End If

                ' With no condition and no looks, Conditions is left unset rather than set to
                ' an empty array.
                If 0 < cdsCount Then
                    Dim x As Integer = 0
                    nodeRevItem.Conditions = New ConditionItem(cdsCount - 1) {}
                    If Not in_node.Condition Is Nothing AndAlso 0 < in_node.Condition.Length Then
                        nodeRevItem.Conditions(x) = New ConditionItem
                        nodeRevItem.Conditions(x).TypeID = ConditionType.Condition
                        nodeRevItem.Conditions(x).Condition = in_node.Condition
                        nodeRevItem.Conditions(x).NodeRevisionID = 0
                        nodeRevItem.Conditions(x).ColorRGB = 0
                        nodeRevItem.Conditions(x).Name = ""
                        nodeRevItem.Conditions(x).ConditionParamId = 0
                        ' Only the main condition carries a parameter name and ID. Looks
                        ' always get an empty name and a parameter ID of 0.
                        If Not in_node.ConditionParameter Is Nothing Then
                            nodeRevItem.Conditions(x).Name = in_node.ConditionParameter.Name
                            nodeRevItem.Conditions(x).ConditionParamId = KNIDToPWID(in_node.ConditionParameter.ID)
                        End If
                        x += 1
                    End If
                    If Not in_node.ConditionalLooks Is Nothing AndAlso 0 < in_node.ConditionalLooks.Count Then
                        Dim block As KNBlockDynamicLook
                        For Each block In in_node.ConditionalLooks
                            nodeRevItem.Conditions(x) = New ConditionItem
                            nodeRevItem.Conditions(x).TypeID = ConditionType.DynamicLook
                            nodeRevItem.Conditions(x).Condition = block.Condition
                            nodeRevItem.Conditions(x).Name = ""
                            nodeRevItem.Conditions(x).NodeRevisionID = 0
                            ' Colors are stored as the signed ARGB integer from Color.ToArgb.
                            nodeRevItem.Conditions(x).ColorRGB = block.BlockColor.ToArgb()
                            nodeRevItem.Conditions(x).ConditionParamRef = ""
                            nodeRevItem.Conditions(x).ConditionParamId = 0
                            x += 1
                        Next
                    End If
                End If


                ' Event answers are split from their "|" strings; a missing or empty list is
                ' sent as Nothing.
                nodeRevItem.EventAnswers = KNEvtAnswersToPWEvtAnswers(stub.eventAnswers)
                ' The node status string must be numeric. Convert.ToInt32 throws otherwise,
                ' and the Catch returns Nothing.
                dmDB.InsertNodeRevision(nodeRevItem, Convert.ToInt32(in_node.Status))
                ' read back the latest revision to fill out all forigen keys
                Dim completeRevisionItem() As CompleteNodeRevisionItem = _
                    dmDB.SelectNodeRevision(nodeRevItem.NodeID, nodeRevItem.Revision)
                ' The stub's revision fields change only when exactly one row comes back; zero
                ' or several rows leave them as they were. When the read gives Nothing,
                ' latestRevision takes nodeRevItem.Revision, and currentRevision and
                ' createTime stay unchanged.
                If Not completeRevisionItem Is Nothing Then
                    If 1 = completeRevisionItem.Length Then
                        stub.latestRevision = completeRevisionItem(0).RevisionItem.Revision
                        stub.currentRevision = completeRevisionItem(0).RevisionItem.Revision
                        stub.createTime = KNTime.GetSecondsFromTime( _
                                                completeRevisionItem(0).RevisionItem.ChangeTime)
                    End If
                Else
                    stub.latestRevision = nodeRevItem.Revision
                End If
                ' The new legacy object's ID is copied to the stub only while the stub still
                ' holds an unassigned ID, so an existing ID is never overwritten.
                If (Not nodeRevItem.LegacyObj Is Nothing) _
                    And Not stub.legacyObject Is Nothing Then
                    If 0 = KNIDToPWID(stub.legacyObject.ID) Then
                        stub.legacyObject.ID = PWIDToKNID(nodeRevItem.LegacyObj.ID)
                    End If
                End If

                Return stub
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns NextRevision - 1, for example 4 when NextRevision is 5. Without a database, or
    ''' when the ID matches zero or several nodes, it returns 0, the same value as a node with
    ''' no revisions.
    ''' </summary>
    Public Function GetNodeLastRevisionNum(ByVal in_nodeId As String) As Long
        If dmDB Is Nothing Then Return 0
        Dim nodeArray As DesignNodeItem() = dmDB.SelectDesignNodesByID(KNIDToPWID(in_nodeId))
        If nodeArray Is Nothing OrElse 1 <> nodeArray.Length Then
            Return 0 ' assume it wasn't on the server
        End If

        Return (nodeArray(0).NextRevision - 1)
    End Function

    ''' <summary>
    ''' Adds a new node status using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeStatus"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddNodeStatus(ByRef in_nodeStatus As KNStatus) As KNStatus
        ' There is no Try, so DB errors reach the caller. Without a database the result is
        ' Nothing.
        If Not dmDB Is Nothing Then
            Dim nodeStatusItem As New NodeStatusItem
            nodeStatusItem.ID = 0
            nodeStatusItem.Name = in_nodeStatus.Stub.name
            nodeStatusItem.PictureName = in_nodeStatus.Stub.pictureName
            dmDB.InsertNodeStatus(nodeStatusItem)

            Dim outStub As New NorteVo.NodeStatus
            outStub.name = nodeStatusItem.Name
            outStub.pictureName = nodeStatusItem.PictureName
            Dim outKNNodeStatus As New KNStatus()
            outKNNodeStatus.Stub = outStub
            outKNNodeStatus.ID = Convert.ToString(nodeStatusItem.ID)
            Return outKNNodeStatus
        End If
    End Function

    Public Function UpdateNodeStatus(ByRef in_nodeStatus As KNStatus) As KNStatus
        If Not dmDB Is Nothing Then
            Dim nodeStatusItem As New NodeStatusItem
            ' The ID is converted with Convert.ToInt32 directly, not KNIDToPWID, so only plain
            ' numeric IDs work here. An empty or "B"-prefixed ID throws.
            nodeStatusItem.ID = Convert.ToInt32(in_nodeStatus.ID)
            nodeStatusItem.Name = in_nodeStatus.Stub.name
            nodeStatusItem.PictureName = in_nodeStatus.Stub.pictureName
            dmDB.UpdateNodeStatus(nodeStatusItem)

            Dim outStub As New NorteVo.NodeStatus
            outStub.name = nodeStatusItem.Name
            outStub.pictureName = nodeStatusItem.PictureName
            Dim outKNNodeStatus As New KNStatus()
            outKNNodeStatus.Stub = outStub
            outKNNodeStatus.ID = Convert.ToString(nodeStatusItem.ID)
            Return outKNNodeStatus
        End If
    End Function

    ''' <summary>
    ''' Membership is checked first, so an existing map-node pair is not inserted twice. Any
    ''' matching row counts as present.
    ''' </summary>
    Public Function AddNodeToDBIfNotExists(ByRef in_designMapID As String, ByRef in_nodeID As String) As Boolean
        If Not dmDB Is Nothing Then
            Dim dmID As Integer = KNIDToPWID(in_designMapID)
            Dim nodeID As Integer = KNIDToPWID(in_nodeID)
            Dim nodeItems() As DesignMapNodeItem = dmDB.SelectDesignMapNode(dmID, nodeID)
            If Not nodeItems Is Nothing AndAlso 0 < nodeItems.Length Then
                ' if found just set result to true
                Return True
            End If
            Return AddNodeToDB(in_designMapID, in_nodeID)
        End If
    End Function

    ''' <summary>
    ''' Adds a new node to a designmap using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMapID"></param>
    ''' <param name="in_nodeID"></param>
    ''' <returns>true if succeed</returns>
    ''' <remarks></remarks>
    Public Function AddNodeToDB(ByRef in_designMapID As String, ByRef in_nodeID As String) As Boolean
        If Not dmDB Is Nothing Then
            Try
                Dim newDesignMapNodeItem As New DesignMapNodeItem
                newDesignMapNodeItem.DesignMapID = KNIDToPWID(in_designMapID)
                newDesignMapNodeItem.NodeID = KNIDToPWID(in_nodeID)
                ' A new membership row always starts at revision 0.
                newDesignMapNodeItem.NodeRevision = 0
                newDesignMapNodeItem.Status = Nothing ' Not Supported
                dmDB.InsertDesignMapNode(newDesignMapNodeItem)

                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Not used.  Decomissioned Function
    ''' Adds a new node to the database.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_viewID"></param>
    ''' <param name="in_nodeID"></param>
    ''' <remarks></remarks>
    Public Sub AddNodeToView(ByRef in_viewID As String, ByRef in_nodeID As String)
        ' The view ID is used as a design map ID.
        AddNodeToDB(in_viewID, in_nodeID)
    End Sub

    ''' <summary>
    ''' Adds a new node type using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddNodeType(ByRef in_nodeType As NorteVo.NodeType) As KNNodeType
        If Not dmDB Is Nothing Then
            Dim nodeTypeItem As New NodeTypeItem
            nodeTypeItem.ID = 0
            nodeTypeItem.Name = in_nodeType.name
            nodeTypeItem.Shape = in_nodeType.shape
            nodeTypeItem.Feature = in_nodeType.feature
            nodeTypeItem.PictureName = in_nodeType.pictureName
            nodeTypeItem.AllowedStatus = in_nodeType.allowedStatus
            dmDB.InsertNodeType(nodeTypeItem)

            Dim outStub As New NorteVo.NodeType
            outStub.name = nodeTypeItem.Name
            outStub.shape = nodeTypeItem.Shape
            outStub.feature = nodeTypeItem.Feature
            outStub.pictureName = nodeTypeItem.PictureName
            outStub.allowedStatus = nodeTypeItem.AllowedStatus

            Dim out_nodeType As New KNNodeType
            out_nodeType.Stub = outStub
            ' The ID is read from nodeTypeItem after the insert.
            out_nodeType.ID = PWIDToKNID(nodeTypeItem.ID)

            Return out_nodeType
        Else
            ' no dmDB so return nothing
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Adds a new parameter using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_parameter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddParameter(ByRef in_parameter As KNParameter) As KNParameter
        ' Only the name is stored. The returned parameter carries just the new ID, not the
        ' name.
        If Not dmDB Is Nothing Then
            Try
                Dim nodeParameterItem As New NodeParameterItem
                nodeParameterItem.ID = 0
                nodeParameterItem.Name = in_parameter.Name
                dmDB.InsertNodeParameter(nodeParameterItem)

                Dim outKNParameter As New KNParameter
                outKNParameter.ID = PWIDToKNID(nodeParameterItem.ID)

                Return outKNParameter
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Commit changes for component map
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMap"></param>
    ''' <returns>true if succeeded</returns>
    ''' <remarks></remarks>
    Public Function CommitComponent(ByRef in_designMap As KNDesignMap) As Boolean
        ' Same commit path as design maps; only the stored map type differs.
        Return CommitDesignMap(in_designMap, ObbeRix.DesignMapType.Component)
    End Function

    ''' <summary>
    ''' Updates the Database with the new designmap data using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMap"></param>
    ''' <returns>true if succeeded</returns>
    ''' <remarks></remarks>
    Public Function CommitDesignMap(ByRef in_designMap As KNDesignMap) As Boolean
        Return CommitDesignMap(in_designMap, ObbeRix.DesignMapType.DesignMap)
    End Function

    ''' <summary>
    ''' Updates the Database with the new designmap data using DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMap">designmap to commit</param>
    ''' <param name="in_mapType">designmap type</param>
    ''' <returns>true if succeeded</returns>
    ''' <remarks></remarks>
    Public Function CommitDesignMap(ByRef in_designMap As KNDesignMap, ByVal in_mapType As String) As Boolean
        ' The full link and node lists go to the database in one CommitDesignMapChanges call.
        ' A Nothing list in the stub is sent as an empty array.
        If Not dmDB Is Nothing Then
            Try
                Dim designMapItem As New DesignMapItem
                Dim stub As NorteVo.DesignMap = in_designMap.Stub
                designMapItem.ID = KNIDToPWID(in_designMap.ID)
                designMapItem.Name = in_designMap.Name
                designMapItem.ProjectGuid = in_designMap.KnowledgeStoreID
                designMapItem.GuidID = in_designMap.URI
                designMapItem.Type = in_mapType
                designMapItem.Links = MakeDMLinkArray(stub.links, in_designMap.ID)
                designMapItem.Nodes = MakeDMNodeRevArray(stub.nodeRevisions, in_designMap.ID)
                dmDB.CommitDesignMapChanges(designMapItem)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Query server database to check if we can safely delete the given maps.
    ''' </summary>
    ''' <param name="in_mapsIDs">Map guids to evaluate.</param>
    ''' <param name="numericIds">Used to return corresponding numeric ids to the caller.</param>
    ''' <returns>True if the maps can be safely deleted, false if errors occur or the
    ''' maps cannot be safely deleted.</returns>
    ''' <remarks></remarks>
    Public Function ValidateDeleteMaps(ByVal in_mapsIDs() As String, ByRef numericIds() As Integer) As Boolean

        ' Without a database nothing blocks the delete, so the answer is True. Callers pass
        ' the numericIds returned here on to RemoveDesignMaps, which takes the integer IDs,
        ' not the guids.
        If dmDB Is Nothing Then
            Return True
        End If

        Try

            numericIds = dmDB.MapGuidsToIds(in_mapsIDs)
            ' No matching IDs means there is nothing to delete, which also counts as safe.
            ' numericIds may then be Nothing or empty.
            If numericIds Is Nothing Then
                Return True
            End If

            If 0 = numericIds.Length Then
                Return True
            End If

            Return dmDB.ValidateDeleteMaps(numericIds)
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the Designmaps from the DB. Does not remove referring nodes which
    ''' have to be handled before.
    ''' </summary>
    ''' <param name="numericIds">Array of map guids to delete.</param>
    ''' <param name="out_affectedLegacyObjets">Legacy objects affected by the deletion.</param>
    ''' 
    ''' <returns>True if successful, false otherwise.</returns>
    ''' <remarks></remarks>
    Public Function RemoveDesignMaps(ByVal numericIds() As Integer, _
                            ByRef out_affectedLegacyObjets() As KNLegacyObject) As Boolean
        ' If the array is nothing, no maps are being deleted, successfully return true.

        If numericIds Is Nothing Then
            Return True
        End If

        If 0 = numericIds.Length Then
            Return True
        End If

        ' Nothing or empty input counts as success before the connection is even checked. With
        ' IDs but no database the result is False.
        Dim bDeletionStarted As Boolean = False
        If dmDB Is Nothing Then
            Return False
        End If
        Try
            ' Cleared first, so the caller never sees an earlier value when no legacy objects
            ' are affected or when an error occurs.
            out_affectedLegacyObjets = Nothing
            Dim compLegacyObjects() As LegacyObjectComplItem
            compLegacyObjects = dmDB.RemoveMapsGetAffectedLegacyObjets(numericIds)
            ' Set only after the delete call returns, so the Catch reports True once the
            ' deletion itself has completed and False if it failed.
            bDeletionStarted = True

            If Not compLegacyObjects Is Nothing Then
                If 0 < compLegacyObjects.Length Then
                    out_affectedLegacyObjets = MakeLegacyObjectArray(compLegacyObjects)
                End If
            End If

            Return True

        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
            Return bDeletionStarted
        End Try

    End Function

    ''' <summary>
    ''' Commit node to the database using DMDB.
    ''' Commiting a node changes the Node status to commited, sets
    ''' the current revision equal to the latest revision.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CommitNode(ByRef in_nodeID As String) As Boolean
        ' The DB call takes an array, so a single node is wrapped in a one-element array.
        If Not dmDB Is Nothing Then
            Try
                Dim numNodeIDs(0) As Integer
                numNodeIDs(0) = KNIDToPWID(in_nodeID)
                dmDB.CommitLatestRevisions(numNodeIDs)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Selects legacy actions for a legacy object type from DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_blockTypeId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActionsForBlockType(ByVal in_blockTypeId As String) As KNLinkAction()
        ' An empty result gives Nothing, not an empty array, so callers must test for Nothing.
        If Not dmDB Is Nothing Then
            Dim dmLinkActions() As KeywordActionLegacyItem
            dmLinkActions = dmDB.SelectKeywordLegacyActions(KNIDToPWID(in_blockTypeId), KeywordActionType.Keyword)
            If dmLinkActions Is Nothing Then
                ' no links found
                Return Nothing
            ElseIf 0 = dmLinkActions.Length Then
                ' no links found
                Return Nothing
            Else
                ' return results
                Return MakeKeywordActionArray(dmLinkActions)
            End If
        End If
    End Function

    ''' <summary>
    ''' Selects legacy actions for a link type from DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_linkTypeId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActionsForLinkType(ByVal in_linkTypeId As String) As KNLinkAction()
        If Not dmDB Is Nothing Then
            Dim dmLinkActions() As KeywordActionLegacyItem
            ' Same as GetActionsForBlockType, but KeywordActionType.Link selects link actions.
            dmLinkActions = dmDB.SelectKeywordLegacyActions(KNIDToPWID(in_linkTypeId), KeywordActionType.Link)
            If dmLinkActions Is Nothing Then
                ' no links found
                Return Nothing
            ElseIf 0 = dmLinkActions.Length Then
                ' no links found
                Return Nothing
            Else
                ' return results
                Return MakeKeywordActionArray(dmLinkActions)
            End If
        End If
    End Function

    ''' <summary>
    ''' Selects legacy actions for a status from DMDB
    ''' Keywords used as Status.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_statusId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActionsForStatus(ByVal in_statusId As String) As KNLinkAction()
        If Not dmDB Is Nothing Then
            Dim dmLinkActions() As KeywordActionLegacyItem
            ' Selects the actions AddKeywordAction stored as status actions for "OnSet".
            dmLinkActions = dmDB.SelectKeywordLegacyActions(KNIDToPWID(in_statusId), KeywordActionType.Status)
            If dmLinkActions Is Nothing Then
                ' no links found
                Return Nothing
            ElseIf 0 = dmLinkActions.Length Then
                ' no links found
                Return Nothing
            Else
                ' return results
                Return MakeKeywordActionArray(dmLinkActions)
            End If
        End If
    End Function
    ''' <summary>
    ''' Creates an array of KNLinkActions from an Array of KeywordActionLegacyItem
    ''' Interface Helper 
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeKeywordActionArray(ByVal in_objs() As KeywordActionLegacyItem) As KNLinkAction()
        ' in_objs must not be Nothing, because UBound throws on it. The callers here check for
        ' Nothing and empty first.
        Dim outKnKeyWAct(UBound(in_objs)) As KNLinkAction
        For i As Integer = 0 To UBound(in_objs)
            outKnKeyWAct(i) = New KNLinkAction
            Dim outStub As New NorteVo.LinkAction
            outStub.actionName = in_objs(i).ActionName
            outStub.className = in_objs(i).ClassName
            outStub.documentID = "1"
            outStub.eventType = in_objs(i).EventType
            outStub.linkTypeID = PWIDToKNID(in_objs(i).KeywordId)
            outStub.originalType = in_objs(i).OriginalType
            outKnKeyWAct(i).Stub = outStub
        Next
        Return outKnKeyWAct
    End Function

    ''' <summary>
    ''' Gets a set of active nodes from DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_ids"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActiveNodes(ByRef in_ids() As String) As NorteVo.DesignMapNode()
        If dmDB Is Nothing Then Return Nothing
        ' The query result goes straight into MakeKnNodeStubArray, which throws if it is
        ' Nothing.
        Dim activeNodes() As CompleteNodeRevisionItem = dmDB.SelectActiveNodesForSet(KNIDArrayToPWIDArray(in_ids))
        Return MakeKnNodeStubArray(activeNodes)
    End Function

    ''' <summary>
    ''' Gets nodes affected by a set of nodes from DMDB 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeIDs"></param>
    ''' <param name="in_depth"></param>
    ''' <param name="in_maps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAffected(ByRef in_nodeIDs() As String, ByRef in_depth As Integer, ByRef in_maps() As String) As KNDesignMap
        ' in_maps is not used; only the node IDs and the depth go to the query.
        If dmDB Is Nothing Then Return Nothing
        Dim affectedDM As DesignMapItem = _
                        dmDB.GetNodesAffectedBy(KNIDArrayToPWIDArray(in_nodeIDs), in_depth)
        If affectedDM Is Nothing Then Return Nothing
        Dim outStub As NorteVo.DesignMap = DesignMapStubFromPWDesignMap(affectedDM)
        Dim outKNDesignMap As New KNDesignMap()
        outKNDesignMap.Stub = outStub
        Return outKNDesignMap
    End Function

    ''' <summary>
    ''' Gets nodes affecting a set of nodes from DMDB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeIDs"></param>
    ''' <param name="in_depth"></param>
    ''' <param name="in_maps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAffecting(ByRef in_nodeIDs() As String, ByRef in_depth As Integer, ByRef in_maps() As String) As KNDesignMap
        ' in_maps is not used; only the node IDs and the depth go to the query.
        If dmDB Is Nothing Then Return Nothing
        Dim affectingDM As DesignMapItem = _
                        dmDB.GetAffectingNodes(KNIDArrayToPWIDArray(in_nodeIDs), in_depth)
        If affectingDM Is Nothing Then Return Nothing
        Dim outStub As NorteVo.DesignMap = DesignMapStubFromPWDesignMap(affectingDM)
        Dim outDesignMap As New KNDesignMap()
        outDesignMap.Stub = outStub
        Return outDesignMap
    End Function

    ''' <summary>
    ''' Gets related nodes within a set of levels for a set of nodes
    ''' Using RelatedNodes as opposed to closure
    ''' </summary>
    ''' <param name="in_nodeIDs"></param>
    ''' <param name="in_level"></param>
    ''' <param name="in_filters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetClosure(ByRef in_nodeIDs() As String, ByRef in_level As Integer, ByRef in_filters() As String) As KNDesignMap
        If dmDB Is Nothing Then Return Nothing
        ' A level of 0 returns Nothing without querying.
        If (in_level = 0) Then Return Nothing
        Dim relatedDM As DesignMapItem = _
            dmDB.GetRelatedNodes(KNIDArrayToPWIDArray(in_nodeIDs), in_level, _
                KNIDArrayToPWIDArray(in_filters), ClosureType.Both)
        If relatedDM Is Nothing Then Return Nothing
        Dim outStub As NorteVo.DesignMap = DesignMapStubFromPWDesignMap(relatedDM)
        Dim outDesignMap As New KNDesignMap()
        outDesignMap.Stub = outStub
        Return outDesignMap
    End Function

    ''' <summary>
    ''' Gets a designmap from DMDB
    ''' Used for Components and Container maps
    ''' </summary>
    ''' <param name="in_mapID">the ID of the map</param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Function GetComponent(ByRef in_mapID As String) As KNDesignMap
        ' Loads the map row only; nodes and links are not included.
        Return GetDesignMapByID(in_mapID)
    End Function

    Public Function GetContainerFolders(ByRef in_storeID As String, ByRef in_path As String) _
                                                                                As KNContainerTreeNode()
        If Not dmDB Is Nothing Then
            Return MakeContainerTreeNodeArray(dmDB.SelectContainerFolders(in_storeID, in_path))
        End If
    End Function
    ' helper
    Private Function DmdbContainerTreeNodeToKNTreeNode(ByVal dmContainerNode As ContainerTreeNodeItem) As KNContainerTreeNode
        Dim treeNodeStub As New NorteVo.ContainerTreeNode
        treeNodeStub.ID = PWIDToKNID(dmContainerNode.ID)
        treeNodeStub.parentID = PWIDToKNID(dmContainerNode.ParentID)
        treeNodeStub.name = dmContainerNode.Name
        treeNodeStub.designNodeID = ""
        If Not dmContainerNode.NodeID = 0 Then treeNodeStub.designNodeID = PWIDToKNID(dmContainerNode.NodeID)

        Dim treeNode As New KNContainerTreeNode()
        treeNode.Stub = treeNodeStub
        Return treeNode
    End Function
    ' helper
    Private Function MakeContainerTreeNodeArray(ByVal in_nodes() As ContainerTreeNodeItem) As KNContainerTreeNode()
        Try
            ' Nothing from the database gives an empty array; a conversion error gives
            ' Nothing.
            If (in_nodes Is Nothing) Then

                Return New KNContainerTreeNode() {}
            End If
            Dim tnArr(UBound(in_nodes)) As KNContainerTreeNode
            For i As Integer = 0 To UBound(in_nodes)
                tnArr(i) = DmdbContainerTreeNodeToKNTreeNode(in_nodes(i))
            Next
            Return tnArr
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function GetContainerFoldersForNode(ByRef in_nodeID As String) As KNContainerTreeNode()
        If Not dmDB Is Nothing Then
            Return MakeContainerTreeNodeArray(dmDB.SelectContainerContentForNode(KNIDToPWID(in_nodeID)))
        End If
    End Function

    ''' <summary>
    ''' Gets the container information based on the ID that is passed in.
    ''' The ID is expected to be the InstaceId.
    ''' </summary>
    ''' <param name="in_ID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetContainerFolderByID(ByRef in_ID As String) As KNContainerTreeNode
        If Not dmDB Is Nothing Then
            Return DmdbContainerTreeNodeToKNTreeNode(dmDB.SelectContainerContentByID(KNIDToPWID(in_ID)))
        End If
    End Function

    ''' <summary>
    ''' Gets all cpmNodes and returns in an array of KNCPMTreeNode
    ''' Interface Implementation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCPMNodes() As KNCPMTreeNode()
        ' Always returns Nothing.
        Return Nothing
    End Function

    Public Function GetDesignMap(ByVal in_storeID As String, ByVal in_uri As String) As KNDesignMap
        ' in_storeID is not used; the URI alone finds the map.
        Return GetDesignMapByURI(in_uri)
    End Function

    Public Function GetDesignMapByURI(ByVal in_uri As String) As KNDesignMap
        Return GetDesignMapByURI(in_uri, False)
    End Function

    ''' <summary>
    ''' Gets a designmap based on the uri
    ''' </summary>
    ''' <param name="in_uri">The uri of the map.</param>
    ''' <param name="addContent">true if you want to include the associated nodes, 
    ''' and false if just the designmap is wanted</param>
    ''' <returns>the resulting designmap or nothing if not found, or multiple found</returns>
    ''' <remarks></remarks>
    Public Function GetDesignMapByURI(ByVal in_uri As String, ByVal addContent As Boolean) As KNDesignMap
        If Not dmDB Is Nothing Then
            Dim dmArray() As DesignMapItem = dmDB.SelectDesignMapsByGuidId( _
                                                            Nothing, in_uri)
            ' Exactly one match is required; duplicate URIs are treated as not found.
            If dmArray Is Nothing OrElse 1 <> dmArray.Length Then
                Return Nothing
            End If
            Dim stub As NorteVo.DesignMap = DesignMapStubFromPWDesignMap(dmArray(0))
            ' Content costs two more queries, one for node membership and one for links.
            If addContent Then
                stub.nodeRevisions = MakeKNNodeRevArray(dmDB.SelectDesignMapNodes(dmArray(0).ID))
                stub.links = GetDesignStubMapLinks(dmArray(0).ID)
            End If
            Dim designMap As New KNDesignMap
            designMap.Stub = stub
            Return designMap
        End If
    End Function

    ''' <summary>
    ''' Gets a designmap from DMDB based on a designmap ID
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMapID">the KNId of the designmap</param>
    ''' <returns>designmap object</returns>
    ''' <remarks></remarks>
    Public Function GetDesignMapByID(ByVal in_designMapID As String) As KNDesignMap
        Return GetDesignMapByID(in_designMapID, False)
    End Function

    Public Function GetDesignMapByID(ByVal in_designMapID As String, ByVal addContent As Boolean) As KNDesignMap
        If Not dmDB Is Nothing Then
            Dim dmArray() As DesignMapItem = _
                            dmDB.SelectDesignMapsById(KNIDToPWID(in_designMapID))
            ' Exactly one match is required; duplicate IDs are treated as not found.
            If dmArray Is Nothing OrElse 1 <> dmArray.Length Then
                Return Nothing
            End If
            Dim stub As NorteVo.DesignMap = DesignMapStubFromPWDesignMap(dmArray(0))
            If addContent Then
                stub.nodeRevisions = MakeKNNodeRevArray(dmDB.SelectDesignMapNodes(dmArray(0).ID))
                stub.links = GetDesignStubMapLinks(in_designMapID)
            End If
            Dim designMap As New KNDesignMap
            designMap.Stub = stub
            Return designMap
        End If

    End Function

    Public Function IsDesignMapContainer(ByVal in_designMapID As String) As Boolean
        ' Returns False without a database, for no match and for duplicates, as well as for
        ' maps that are not containers.
        If dmDB Is Nothing Then Return False
        Dim dmArray() As DesignMapItem = dmDB.SelectDesignMapsById(KNIDToPWID(in_designMapID))
        If dmArray Is Nothing Then Return False
        If 1 <> dmArray.Length Then Return False
        If DesignMapType.Container = dmArray(0).Type Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A helper, Not used, replaced by CommitDesignMap
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_target"></param>
    ''' <param name="in_src"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MergeDesignMap(in_target As KNDesignMap, in_src As KNDesignMap) As Boolean
        ' The target keeps its URI, name and store but takes the source's ID and content. The
        ' old target row is deleted first. The source row is then updated to carry the
        ' target's URI, name and store, so the merged map lives under the source's ID.
        If dmDB Is Nothing Then Return False
        ' quick and dirty short term implementation
        Try
            ' These values are saved before the stub is replaced, because the assignment below
            ' overwrites them.
            Dim oldId As String = in_target.ID
            Dim targetURI As String = in_target.URI
            Dim targetName As String = in_target.Name
            Dim targetStoreID As String = in_target.KnowledgeStoreID
            in_target.Stub = _
                GetDesignMapByID(in_src.ID, True).Stub
            in_target.URI = targetURI
            in_target.Name = targetName
            in_target.KnowledgeStoreID = targetStoreID

            ' map item to delete
            Dim targetDMI As New DesignMapItem
            targetDMI.ID = KNIDToPWID(oldId)
            dmDB.DeleteDesignMap(targetDMI)

            targetDMI.GuidID = in_target.URI
            targetDMI.ID = KNIDToPWID(in_target.ID)
            targetDMI.Name = in_target.Name
            targetDMI.ProjectGuid = in_target.KnowledgeStoreID
            targetDMI.Type = DesignMapType.DesignMap
            dmDB.UpdateDesignMap(targetDMI)

            Return True
        Catch ex As Exception
            ' Any error gives False with no message, including a source map that cannot be
            ' found.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the designmap in the database using DMS, Not used, replaced by CommitDesignMap
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_src"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateDesignMap(in_src As KNDesignMap) As KNDesignMap
        ' Writes only the map row's ID, URI, name, store and type. Nodes and links are not
        ' touched, and the type is always DesignMap.
        If dmDB Is Nothing Then Return Nothing
        Try
            Dim targetDMI As New DesignMapItem
            targetDMI.ID = KNIDToPWID(in_src.ID)
            targetDMI.GuidID = in_src.URI
            targetDMI.Name = in_src.Name
            targetDMI.ProjectGuid = in_src.KnowledgeStoreID
            targetDMI.Type = DesignMapType.DesignMap
            dmDB.UpdateDesignMap(targetDMI)
            Return in_src
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gets the project system map from DMDB
    ''' </summary>
    ''' <param name="in_projectIdID">The KnId of the project</param>
    ''' <returns>project map object</returns>
    ''' <remarks></remarks>
    Public Function GetProjectSysMap(ByRef in_projectIdID As String) As KNDesignMap
        If dmDB Is Nothing Then Return Nothing
        ' Each project has one container map. If none exists, it is created on first access,
        ' named "SYSMAP." plus the project ID and with the project ID as its URI. For example,
        ' project "P1" gets "SYSMAP.P1".
        Dim sysMap As DesignMapItem = dmDB.SelectProjectContainerDesignMap(in_projectIdID)
        Dim stub As NorteVo.DesignMap
        If sysMap Is Nothing Then
            ' The created map is returned directly; a creation error gives Nothing.
            Return AddContainerMap(in_projectIdID, "SYSMAP." & in_projectIdID, in_projectIdID)
        Else
            stub = DesignMapStubFromPWDesignMap(sysMap)
        End If
        Dim projectMap As New KNDesignMap()
        projectMap.Stub = stub
        Return projectMap
    End Function

    ''' <summary>
    ''' A helper.
    ''' Used to Create a DMLinkArray from KNLinks
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_links"></param>
    ''' <param name="in_designMapId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeDMLinkArray(ByVal in_links() As NorteVo.DesignMapLink, _
                        ByVal in_designMapId As String) As DesignMapLinkItem()
        ' Nothing gives an empty array. Every link is stamped with in_designMapId, not its own
        ' designMapID.
        If in_links Is Nothing Then
            Return New DesignMapLinkItem() {}
        End If
        Dim lnkArr(in_links.Length - 1) As DesignMapLinkItem
        For i As Integer = 0 To in_links.Length - 1
            lnkArr(i) = New DesignMapLinkItem
            lnkArr(i).DesignMapID = KNIDToPWID(in_designMapId)
            lnkArr(i).FromNodeID = KNIDToPWID(in_links(i).fromNodeID)
            lnkArr(i).ToNodeID = KNIDToPWID(in_links(i).toNodeID)
            lnkArr(i).TypeID = KNIDToPWID(in_links(i).linkType.ID)
        Next
        Return lnkArr
    End Function

    ''' <summary>
    ''' A helper
    ''' Used to create a DMDBNodeArray from KnNodes
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_designMapNodes"></param>
    ''' <param name="in_designMapId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeDMNodeRevArray(ByVal in_designMapNodes() As NorteVo.DesignMapNodeRevision, _
                        ByVal in_designMapId As String) As DesignMapNodeItem()
        If in_designMapNodes Is Nothing Then
            Return New DesignMapNodeItem() {}
        End If
        Dim nodeArr(in_designMapNodes.Length - 1) As DesignMapNodeItem
        For i As Integer = 0 To in_designMapNodes.Length - 1
            nodeArr(i) = New DesignMapNodeItem
            nodeArr(i).NodeID = KNIDToPWID(in_designMapNodes(i).nodeID)
            ' CInt throws if the revision does not fit in an Integer; CommitDesignMap's Catch
            ' then returns False.
            nodeArr(i).NodeRevision = CInt(in_designMapNodes(i).nodeRevision)
            nodeArr(i).DesignMapID = KNIDToPWID(in_designMapId)
            ' UpToDate True is stored as Committed; anything else is stored as OutOfDate.
            If in_designMapNodes(i).UpToDate Then
                nodeArr(i).Status = DesignMapNodeStatus.Committed
            Else
                nodeArr(i).Status = DesignMapNodeStatus.OutOfDate
            End If
        Next
        Return nodeArr
    End Function

    ''' <summary>
    ''' Helper
    ''' Creates an array of KnNodes from an array of DMDBNodes
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_designMapNodes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeKNNodeRevArray(ByVal in_designMapNodes() As DesignMapNodeItem) As NorteVo.DesignMapNodeRevision()
        ' Nothing gives an empty array. Only node ID and revision are carried over; the status
        ' is dropped.
        If in_designMapNodes Is Nothing Then
            Return New NorteVo.DesignMapNodeRevision() {}
        End If
        Dim nodeArr(in_designMapNodes.Length - 1) As NorteVo.DesignMapNodeRevision
        For i As Integer = 0 To in_designMapNodes.Length - 1
            nodeArr(i) = New NorteVo.DesignMapNodeRevision
            nodeArr(i).nodeID = PWIDToKNID(in_designMapNodes(i).NodeID)
            nodeArr(i).nodeRevision = in_designMapNodes(i).NodeRevision
        Next
        Return nodeArr
    End Function

    ''' <summary>
    ''' Gets the links for a designmap and returns them in an array of links. 
    ''' Queries the linkstable where designmapId is equal to id passed in
    ''' for each row found, creates a KnLink and puts it into an Arry of links
    ''' </summary>
    ''' <param name="in_designMapID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDesignStubMapLinks(ByRef in_designMapID As String) As NorteVo.DesignMapLink()
        ' Without a database this returns Nothing. A Nothing query result still gives an empty
        ' array.
        If Not dmDB Is Nothing Then
            Return MakeKNLinkStubArray(dmDB.SelectDesignMapLinks(KNIDToPWID(in_designMapID)))
        End If
    End Function

    ''' <summary>
    ''' Creates stubs from DMDB links, Public for Remote access
    ''' Interface Helper
    ''' </summary>
    ''' <param name="links"></param>
    ''' <returns></returns>
    ''' <remarks>It may be useful to convert the GetDesignMapLinks function. and get rid of that.</remarks>
    Public Function MakeKNLinkStubArray(ByRef links() As DESIGNMAPLINKITEM) As NorteVo.DesignMapLink()

        ' Check for links equal to nothing, which is slightly different from an empty array.
        If links Is Nothing Then
            ' Each link's type is replaced by the full type from g_linkTypes when the IDs
            ' match, so the name and flags come along. With no match, only the ID is set.
            Return New NorteVo.DesignMapLink() {}
        End If

        Dim CLinks(links.Length - 1) As NorteVo.DesignMapLink
        Dim CLink As NorteVo.DesignMapLink
        For i As Integer = 0 To links.Length - 1
            CLink = New NorteVo.DesignMapLink
            CLink.designMapID = PWIDToKNID(links(i).DesignMapID)
            CLink.fromNodeID = PWIDToKNID(links(i).FromNodeID)
            CLink.toNodeID = PWIDToKNID(links(i).ToNodeID)
            CLink.status = links(i).Status
            CLink.linkType = New NorteVo.DesignMapLinkType
            CLink.linkType.ID = PWIDToKNID(links(i).TypeID)
            ' g_linkTypes is fetched again for every link.
            Dim lTypes As KNLinkTypes = g_linkTypes()
            If Not lTypes Is Nothing Then
                Dim lType As KNLinkType = Nothing
                For j As Integer = 0 To lTypes.Count - 1
                    lType = lTypes.Item(j)
                    If lType.ID = CLink.linkType.ID Then
                        CLink.linkType = lType.Stub
                        Exit For
                    End If
                Next
            End If
            CLinks(i) = CLink
        Next i
        Return CLinks
    End Function

    ''' <summary>
    ''' Gets the links for a designmap and returns them in a collection of links. 
    ''' Queries a list of links for a given designmapId
    ''' For each found it puts a KnLink into a KnLinkCollection.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMapID"></param>
    ''' <returns></returns>
    ''' <remarks>It may be useful to convert the function that uses this one and just use the results there.</remarks>
    Public Function GetDesignMapLinks(ByRef in_designMapID As String) As KNDesignMapLinks
        If Not dmDB Is Nothing Then
            Dim linkstubs() As NorteVo.DesignMapLink = GetDesignStubMapLinks(in_designMapID)
            If linkstubs Is Nothing Then
                Return Nothing
            End If
            Dim links As New KNDesignMapLinks
            ' Each stub is wrapped in a KNLink and added in the order the query returned.
            For i As Integer = 0 To linkstubs.Length - 1
                Dim link As New KNLink
                link.Stub = linkstubs(i)
                links.AddReference(link)
            Next
            Return links
        End If
    End Function

    ''' <summary>
    ''' Makes an array of KNDesignMaps from and array of DMDBDesignMaps
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_maps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeDesignMapArray( _
                    ByVal in_maps() As DESIGNMAPITEM) As KNDesignMap()
        Dim dMapArr() As KNDesignMap = Nothing
        Try
            ' Nothing gives an empty array; any conversion error is swallowed and gives
            ' Nothing.
            If (in_maps Is Nothing) Then
                Return New KNDesignMap() {}
            End If
            Dim dmInfoArr(UBound(in_maps)) As KNDesignMap
            For i As Integer = 0 To UBound(in_maps)
                Dim outStub As NorteVo.DesignMap = DesignMapStubFromPWDesignMap(in_maps(i))
                dmInfoArr(i) = New KNDesignMap
                dmInfoArr(i).Stub = outStub
            Next
            dMapArr = dmInfoArr
        Catch ex As Exception
        End Try
        Return dMapArr
    End Function

    ''' <summary>
    ''' Makes an array of KNDesignMapStruct from and array of KnDesignMapStructs.
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_maps"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeDesignMapInfoArray( _
                    ByVal in_maps() As NorteVo.DesignMap) As KNDesignMap()
        Dim dMapArr() As KNDesignMap = Nothing
        Try
            ' Copies only ID, name, store and node IDs. Any error, including Nothing input,
            ' gives Nothing.
            Dim dmInfoArr(UBound(in_maps)) As KNDesignMap
            For i As Integer = 0 To UBound(in_maps)
                dmInfoArr(i) = New KNDesignMap
                With dmInfoArr(i)
                    .ID = in_maps(i).ID
                    .Name = in_maps(i).name
                    .KnowledgeStoreID = in_maps(i).knowledgeStoreID
                    For Each tmap As NorteVo.DesignMapNode In in_maps(i).nodes
                        .Nodes.Add(tmap.ID, False)
                    Next
                End With
            Next
            dMapArr = dmInfoArr
        Catch ex As Exception
            ' nop
        End Try
        Return dMapArr
    End Function

    ''' <summary>
    ''' Gets the designmaps for a knowledgestore and returns them in an array. 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_storeID">The KNId of the store</param>
    ''' <returns>An array of designmap objects</returns>
    ''' <remarks></remarks>
    Public Function GetDesignMaps(ByRef in_storeID As String) As KNDesignMap()
        If Not dmDB Is Nothing Then
            Return MakeDesignMapArray( _
                    dmDB.SelectDesignMapsForProject(in_storeID, Nothing))
        End If
    End Function

    Public Function GetDesignMapsForProjectArray(ByRef in_storeIDs As ArrayList) As KNDesignMap()
        If Not dmDB Is Nothing Then
            ' Only maps of type DesignMap are returned for the listed projects.
            Dim IDs(in_storeIDs.Count - 1) As String
            For i As Integer = 0 To in_storeIDs.Count - 1
                IDs(i) = CType(in_storeIDs(i), String)
            Next
            Return MakeDesignMapArray( _
                    dmDB.SelectDesignMapsForProjectArray(IDs, DesignMapType.DesignMap))
        End If
    End Function

    ''' <summary>
    ''' Gets a list of designmaps for a node within a store
    ''' </summary>
    ''' <param name="in_nodeID">The id of node searched for</param>
    ''' <param name="in_dmxOnly">If true only designmaps will be returned else all map and components</param>
    ''' <returns>A list of designmap objects</returns>
    ''' <remarks></remarks>
    Public Function GetDesignMapsForNode(ByRef in_nodeID As String, Optional ByVal in_dmxOnly As Boolean = False) As KNDesignMap()
        If Not dmDB Is Nothing Then
            Dim type As String = Nothing
            ' A type of Nothing leaves the query unfiltered, so components and container maps
            ' come back too.
            If in_dmxOnly Then
                type = DesignMapType.DesignMap
            End If
            Return MakeDesignMapArray(dmDB.SelectDesignMapsForNode(KNIDToPWID(in_nodeID), type))
        End If
    End Function

    ''' <summary>
    ''' Gets the designmaps that use the given map
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMapUri"></param>
    ''' <returns>An array of KNDesignMaps</returns>
    ''' <remarks></remarks>
    Public Function GetDesignMapsIAffect(ByRef in_designMapUri As String) As KNDesignMap()
        If Not dmDB Is Nothing Then
            Return MakeDesignMapArray(dmDB.SelectDesignMapsAffectedByMap(in_designMapUri))
        End If
    End Function

    ''' <summary>
    ''' Gets the designmaps that affect the given map
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_designMapUri"></param>
    ''' <returns>An array of KNDesignMaps</returns>
    ''' <remarks></remarks>
    Public Function GetDesignMapsAffectMe(ByRef in_designMapUri As String) As KNDesignMap()
        If Not dmDB Is Nothing Then
            Return MakeDesignMapArray(dmDB.SelectDesignMapsWhoAffectMap(in_designMapUri))
        End If
    End Function

    ''' <summary>
    ''' Gets the contents of a folder. 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_projectID"></param>
    ''' <param name="in_path"></param>
    ''' <returns>An array of containerTreeNodes</returns>
    ''' <remarks></remarks>
    Public Function GetFolderContent(ByRef in_projectID As String, ByRef in_path As String) As KNContainerTreeNode()
        If Not dmDB Is Nothing Then
            Return MakeContainerTreeNodeArray( _
                    dmDB.SelectContainerContent(in_projectID, in_path))
        End If
    End Function

    ''' <summary>
    ''' Get the stores to which this user has access.
    ''' Interface Implementation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    ''' This has been deprecated for now, so we return nothing.
    ''' </remarks>
    Public Function GetKnowledgeStores() As KNProject()
        ' Always returns Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the latest nodes out of a list of ids
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_ids"></param>
    ''' <returns>An array of KnNodes</returns>
    ''' <remarks></remarks>
    Public Function GetLatestNodes(ByRef in_ids() As String) As NorteVo.DesignMapNode()
        If dmDB Is Nothing Then Return Nothing
        Dim activeNodes() As CompleteNodeRevisionItem = _
                        dmDB.SelectLatestNodesForSet(KNIDArrayToPWIDArray(in_ids))
        Return MakeKnNodeStubArray(activeNodes)
    End Function

    ''' <summary>
    ''' Gets the legacy object by its document Id, and reference values
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_documentID"></param>
    ''' <param name="in_ref"></param>
    ''' <returns>A KnLegacyObject</returns>
    ''' <remarks></remarks>
    Public Function GetLegacyObjectByName(ByRef in_documentID As String, ByRef in_ref As String) As KNLegacyObject
        If Not dmDB Is Nothing Then
            Dim LO() As KNLegacyObject = _
                    MakeLegacyObjectArray( _
                        dmDB.SelectComplLegacyObjectsForDocument(in_documentID, in_ref))
            ' Zero or several matches for the document and reference both give Nothing.
            If LO Is Nothing OrElse 1 <> LO.Length Then
                ' not found or multiple occurances 
                Return Nothing
            End If
            Return LO(0)
        End If
    End Function


    ''' <summary>
    ''' Gets a legacyobject by the LegacyObjectID
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_legacyObjId"></param>
    ''' <returns>A KNLegacyObject</returns>
    ''' <remarks></remarks>
    Public Function GetLegacyObjectById(ByRef in_legacyObjId As String) As KNLegacyObject
        If Not dmDB Is Nothing Then
            Dim LO() As KNLegacyObject = _
                    MakeLegacyObjectArray( _
                        dmDB.SelectComplLegacyObject(KNIDToPWID(in_legacyObjId)))
            If LO Is Nothing OrElse 1 <> LO.Length Then
                ' not found or multiple occurances 
                Return Nothing
            End If
            Return LO(0)
        End If
    End Function

    ''' <summary>
    ''' Remove a legacy object from the DB
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_legacyObjId"></param>
    ''' <remarks></remarks>
    Public Sub RemoveLegacyObjectFromDB(in_legacyObjId As String)
        ' Unlike most methods here, these throw when not connected instead of returning a
        ' default.
        If dmDB Is Nothing Then
            Throw New Exception(GetLocalizedString("Error_NoDBConn"))
        End If
        dmDB.DeleteLegacyObject(KNIDToPWID(in_legacyObjId))
    End Sub


    Public Sub SetLegacyObjectStatusToBroken(in_legacyObjId As String)
        If dmDB Is Nothing Then
            Throw New Exception(GetLocalizedString("Error_NoDBConn"))
        End If
        dmDB.SetLegacyObjectLinkStatus(KNIDToPWID(in_legacyObjId), LegacyObjLinkStatus.Broken)
    End Sub

    Public Sub SetLegacyObjectStatusToBreakPending(in_legacyObjId As String)
        If dmDB Is Nothing Then
            Throw New Exception(GetLocalizedString("Error_NoDBConn"))
        End If
        dmDB.SetLegacyObjectLinkStatus(KNIDToPWID(in_legacyObjId), LegacyObjLinkStatus.BreakPending)
    End Sub

    ''' <summary>
    ''' creates legacy object array
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns>An array of KnLegacyObjects</returns>
    ''' <remarks></remarks>
    Private Function MakeLegacyObjectArray(ByVal in_objs() As LegacyObjectComplItem) As KNLegacyObject()
        ' Nothing input or any conversion error gives Nothing, not an empty array.
        Try
            If in_objs Is Nothing Then Return Nothing
            Dim outKNLegObjArray(UBound(in_objs)) As KNLegacyObject
            For i As Integer = 0 To UBound(in_objs)
                outKNLegObjArray(i) = New KNLegacyObject
                Dim outStub As New NorteVo.LegacyObject
                outStub.ID = PWIDToKNID(in_objs(i).ID)
                outStub.reference = in_objs(i).Reference
                outStub.legacyObjectType = New NorteVo.LegacyObjectType
                outStub.legacyObjectType.ID = in_objs(i).TypeID
                outStub.legacyObjectType.name = in_objs(i).LegObjName
                outStub.legacyObjectType.originalType = in_objs(i).LegObjOrigType
                outStub.legacyObjectType.className = in_objs(i).LegObjClassName
                outStub.LinkStatus = in_objs(i).LinkStatus
                ' The document is looked up per object through g_repository. If it is unknown,
                ' the stub's document stays unset.
                Dim doc As KNDocument = g_repository.GetDocumentForLegacyObj(in_objs(i).DocumentGuid)
                If doc IsNot Nothing Then
                    outStub.document = doc.Stub
                End If
                outKNLegObjArray(i).Stub = outStub
            Next
            Return outKNLegObjArray
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets legacy objects for a given Document returns them in an array of KnLegacyObjects 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_documentID"></param>
    ''' <returns>An array of KnLegacyObjects</returns>
    ''' <remarks></remarks>
    Public Function GetLegacyObjectForDocument(ByRef in_documentID As String) As KNLegacyObject()
        If Not dmDB Is Nothing Then
            Return MakeLegacyObjectArray( _
                    dmDB.SelectComplLegacyObjectsForDocument(in_documentID, Nothing))
        End If
    End Function

    ''' <summary>
    ''' Gets the Invalid Legacy Objects for a given Document returns them in an array of KnLegacyObjects 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_documentID"></param>
    ''' <returns>An array of KnLegacyObjects</returns>
    ''' <remarks></remarks>
    Public Function GetInvalidLegacyObjectForDocument(ByRef in_documentID As String) As KNLegacyObject()
        If Not dmDB Is Nothing Then
            Return MakeLegacyObjectArray( _
                    dmDB.SelectInvalidComplLegacyObjectsForDocument(in_documentID))
        End If
    End Function

    ''' <summary>
    ''' Gets a LegacyObjectType from its ClassName and Name
    ''' </summary>
    ''' <param name="in_type"></param>
    ''' <param name="in_name"></param>
    ''' <returns>a KnLegacyObjectType</returns>
    ''' <remarks></remarks>
    Public Function GetLegacyObjectType(ByRef in_type As String, ByRef in_name As String) As KNLegacyObjectType
        If Not dmDB Is Nothing Then
            ' The setup rows are packed into one "|" string for the stub.
            Dim legacyObjectTypeItem As LegacyObjectTypeItem = dmDB.SelectLegacyObjectType(in_type, in_name)
            If Not legacyObjectTypeItem Is Nothing Then
                Dim outStub As New NorteVo.LegacyObjectType
                outStub.className = legacyObjectTypeItem.ClassName
                outStub.ID = PWIDToKNID(legacyObjectTypeItem.ID)
                outStub.name = legacyObjectTypeItem.Name
                outStub.originalType = legacyObjectTypeItem.OriginalType
                outStub.setupData = PackActionData(legacyObjectTypeItem.SetupData)
                outStub.type = legacyObjectTypeItem.Type
                Dim out_legacyObjectType As New KNLegacyObjectType
                out_legacyObjectType.Stub = outStub
                Return out_legacyObjectType
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets a LegacyObjectType from its Id
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_id"></param>
    ''' <returns>A KnLegacyObjectType</returns>
    ''' <remarks></remarks>
    Public Function GetLegacyObjectType(ByRef in_id As String) As KNLegacyObjectType
        If Not dmDB Is Nothing Then
            Dim legacyObjectTypeItem As LegacyObjectTypeItem = dmDB.SelectLegacyObjectType(KNIDToPWID(in_id))
            If Not legacyObjectTypeItem Is Nothing Then
                Dim outStub As New NorteVo.LegacyObjectType
                outStub.className = legacyObjectTypeItem.ClassName
                outStub.ID = PWIDToKNID(legacyObjectTypeItem.ID)
                outStub.name = legacyObjectTypeItem.Name
                outStub.originalType = legacyObjectTypeItem.OriginalType
                outStub.setupData = PackActionData(legacyObjectTypeItem.SetupData)
                outStub.type = legacyObjectTypeItem.Type
                Dim out_legacyObjectType As New KNLegacyObjectType
                out_legacyObjectType.Stub = outStub
                Return out_legacyObjectType
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Makes an array of KnLegacyObjectTypes from and array of DMDBLegacyObjectTypes
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns>an array of KNLegacyObjectTypes</returns>
    ''' <remarks></remarks>
    Private Function MakeLegacyObjectTypeArray(ByVal in_objs() As LegacyObjectTypeItem) As KNLegacyObjectType()
        ' in_objs must not be Nothing. UBound throws, and nothing here catches it.
        Dim out_LegObjTypeArray(UBound(in_objs)) As KNLegacyObjectType
        For i As Integer = 0 To UBound(in_objs)
            out_LegObjTypeArray(i) = New KNLegacyObjectType
            Dim LegObjSt As New NorteVo.LegacyObjectType
            LegObjSt.className = in_objs(i).ClassName
            LegObjSt.ID = PWIDToKNID(in_objs(i).ID)
            LegObjSt.name = in_objs(i).Name
            LegObjSt.originalType = in_objs(i).OriginalType
            LegObjSt.setupData = PackActionData(in_objs(i).SetupData)
            LegObjSt.type = in_objs(i).Type
            out_LegObjTypeArray(i).Stub = LegObjSt
        Next
        Return out_LegObjTypeArray
    End Function

    ''' <summary>
    ''' Gets all legacyobjecttypes and returns them in an array of KnLegacyObjectTypes
    ''' Interface Implementation
    ''' </summary>
    ''' <returns>An array of KnLegacyObjectTypes</returns>
    ''' <remarks></remarks>
    Public Function GetLegacyObjectTypes() As KNLegacyObjectType()
        If Not dmDB Is Nothing Then
            Return MakeLegacyObjectTypeArray(dmDB.SelectLegacyObjectTypes())
        End If
    End Function

    ''' <summary>
    ''' Converts complete revision rows to node stubs. in_objs must not be Nothing, because
    ''' UBound throws on it.
    ''' </summary>
    Private Function MakeKnNodeStubArray(ByVal in_objs() As CompleteNodeRevisionItem) As NorteVo.DesignMapNode()
        Dim out_KnNodeArr(UBound(in_objs)) As NorteVo.DesignMapNode
        For i As Integer = 0 To UBound(in_objs)
            out_KnNodeArr(i) = New NorteVo.DesignMapNode

            ' When both counters are positive, they are used as they are, for example active 3
            ' and latest 5. Otherwise the row's own revision is used for both, for example 4
            ' and 4.
            If 0 < in_objs(i).RevisionItem.LatestRevision And
                0 < in_objs(i).RevisionItem.ActiveRevision Then
                out_KnNodeArr(i).currentRevision = in_objs(i).RevisionItem.ActiveRevision
                out_KnNodeArr(i).latestRevision = in_objs(i).RevisionItem.LatestRevision
            Else
                ' autocommit means there is only one revision
                out_KnNodeArr(i).currentRevision = in_objs(i).RevisionItem.Revision
                out_KnNodeArr(i).latestRevision = out_KnNodeArr(i).currentRevision
            End If
            out_KnNodeArr(i).createTime = KNTime.GetSecondsFromTime(in_objs(i).RevisionItem.ChangeTime)
            out_KnNodeArr(i).createUserID = Convert.ToString(in_objs(i).RevisionItem.UserID)
            out_KnNodeArr(i).ID = in_objs(i).NodeItem.ID
            out_KnNodeArr(i).legacyObjectDocRevision = ""
            out_KnNodeArr(i).nodeType = PWIDToKNID(in_objs(i).NodeItem.TypeID)
            out_KnNodeArr(i).ownerID = PWIDToKNID(in_objs(i).NodeItem.MasterMapID)
            out_KnNodeArr(i).shortText = in_objs(i).RevisionItem.ShortText
            out_KnNodeArr(i).displayText = in_objs(i).RevisionItem.Text
            out_KnNodeArr(i).formattedDisplayText = in_objs(i).RevisionItem.FormatedText
            out_KnNodeArr(i).status = Convert.ToString(in_objs(i).NodeItem.StatusID)
            out_KnNodeArr(i).eventAnswers = PWEvtAnswersToKNEvtAnswers(in_objs(i).RevisionItem.EventAnswers)
            out_KnNodeArr(i).legacyObject = Nothing
            ' Each linked legacy object costs one more query through GetLegacyObjectById. A
            ' lookup that finds nothing leaves legacyObject as Nothing.
            If 0 <> in_objs(i).RevisionItem.LegacyObjectID _
                    And NodeRevisionStatus.Inactive <> in_objs(i).RevisionItem.RevisionStatus Then
                ' if the revision is active and has a legacyObject
                Dim legObjId As String = PWIDToKNID(in_objs(i).RevisionItem.LegacyObjectID)
                Dim legacyObj As KNLegacyObject = GetLegacyObjectById(legObjId)
                If Not legacyObj Is Nothing Then
                    out_KnNodeArr(i).legacyObject = legacyObj.Stub
                End If
            End If

            ' Missing parameters or conditions give empty arrays, so callers can iterate
            ' without checks.
            If Not in_objs(i).RevisionItem.Parameters Is Nothing Then
                Dim pCount As Integer = 0
                ReDim out_KnNodeArr(i).parameters(in_objs(i).RevisionItem.Parameters.Length - 1)
                For Each param As NodeRevisionParamItem In in_objs(i).RevisionItem.Parameters
                    Dim lNode As New NorteVo.Parameter
                    lNode.ID = PWIDToKNID(param.ParamID)
                    lNode.defaultIdRef = PWIDToKNID(param.DefaultParamRefID)
                    lNode.name = param.Name
                    lNode.value = param.Value
                    lNode.unit = param.Unit
                    lNode.reference = param.Reference
                    lNode.direction = param.Direction
                    out_KnNodeArr(i).parameters(pCount) = lNode
                    pCount += 1
                Next
            Else
                out_KnNodeArr(i).parameters = New NorteVo.Parameter() {}
            End If

            If Not in_objs(i).RevisionItem.Conditions Is Nothing Then
                Dim cCount As Integer = 0
                ReDim out_KnNodeArr(i).conditions(in_objs(i).RevisionItem.Conditions.Length - 1)
                For Each cdsOuter As ConditionItem In in_objs(i).RevisionItem.Conditions
                    Dim lCds As New NorteVo.Condition
                    lCds.id = PWIDToKNID(cdsOuter.ID)
                    ' The condition type enum is stored as its integer value.
                    lCds.type = CInt(cdsOuter.TypeID)
                    lCds.name = cdsOuter.Name
                    lCds.condition = cdsOuter.Condition
                    lCds.rgb = cdsOuter.ColorRGB
                    lCds.paramId = PWIDToKNID(cdsOuter.ConditionParamId)
                    out_KnNodeArr(i).conditions(cCount) = lCds
                    cCount += 1
                Next
            Else
                out_KnNodeArr(i).conditions = New NorteVo.Condition() {}
            End If
        Next
        Return out_KnNodeArr
    End Function

    ''' <summary>
    ''' Obtains a list of all Design map nodes linked to the input legacy object
    ''' </summary>
    ''' <param name="in_legacyObjectID">The AdminId of the legacy object.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLinkedDesignMapNodes(ByRef in_legacyObjectID As String) As NorteVo.DesignMapNode()
        If Not dmDB Is Nothing Then
            Return MakeKnNodeStubArray(dmDB.SelectNodesForLegacyObj(KNIDToPWID(in_legacyObjectID)))
        End If
    End Function

    ''' <summary>
    ''' turns a DMDB linkHistoryItem array into a ObJ linkLog array
    ''' </summary>
    ''' <param name="in_objs">the DMDB linkHistoryItem array to convert</param>
    ''' <returns>the corresponding KnLinkLog array</returns>
    ''' <remarks></remarks>
    Private Function MakeLinkLogArray(ByVal in_objs() As LinkHistoryItem) As KNLinkLog()
        Try
            ' Nothing input or a conversion error falls through to the Catch and returns
            ' Nothing.
            Dim linkLogArr(UBound(in_objs)) As KNLinkLog
            For i As Integer = 0 To UBound(in_objs)
                linkLogArr(i) = New KNLinkLog
                linkLogArr(i).Stub = DMLinkHistoryItemToKnLinkLog(in_objs(i))
            Next
            Return linkLogArr
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Gets the Log for a node returns in an array.  
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeID"></param>
    ''' <returns>An array of LinkLogs</returns>
    ''' <remarks></remarks>
    Public Function GetLinkLogForNode(ByRef in_nodeID As String) As KNLinkLog()
        If Not dmDB Is Nothing Then
            Return MakeLinkLogArray( _
                    dmDB.SelectLinkHistoryForNode(KNIDToPWID(in_nodeID)))
        End If
    End Function

    ''' <summary>
    ''' Gets the logs of a link. 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_fromNodeID"></param>
    ''' <param name="in_toNodeID"></param>
    ''' <returns>An array of LinkLogs</returns>
    ''' <remarks></remarks>
    Public Function GetLinkLogs(ByRef in_fromNodeID As String, ByRef in_toNodeID As String) As KNLinkLog()
        If Not dmDB Is Nothing Then
            Return MakeLinkLogArray( _
                    dmDB.SelectLinkHistory(KNIDToPWID(in_fromNodeID), KNIDToPWID(in_toNodeID)))
        End If
    End Function

    ''' <summary>
    ''' Creates an array of KnLinkTypes from an Array of DMDBLinkTypes
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_objs">Array of DMDBLinkTypes</param>
    ''' <returns>Array of KnLinkTypes</returns>
    ''' <remarks></remarks>
    Private Function MakeLinkTypeArray(ByVal in_objs() As LinkTypeItem) As KNLinkType()
        Try
            ' Flags are read with nonzero meaning True. Custom statuses cost one extra query
            ' per link type, and an error anywhere gives Nothing.
            Dim createdLT(UBound(in_objs)) As KNLinkType
            For i As Integer = 0 To UBound(in_objs)
                createdLT(i) = New KNLinkType
                Dim tmpST As New NorteVo.DesignMapLinkType
                tmpST.ID = PWIDToKNID(in_objs(i).ID)
                tmpST.name = in_objs(i).Name
                tmpST.criticalPath = CBool(in_objs(i).IsCritical)
                tmpST.transferParameter = CBool(in_objs(i).TransferParams)
                tmpST.affectAsDirection = CBool(in_objs(i).Direction)
                createdLT(i).Stub = tmpST
                ' load in the custom statuses
                createdLT(i).CustomStatuses = New ArrayList
                Dim statusAttr() As KNLinkTypeAttribute = GetLinkTypeAttributes(createdLT(i).ID)
                If Not statusAttr Is Nothing Then
                    For Each status As KNLinkTypeAttribute In statusAttr
                        createdLT(i).CustomStatuses.Add(status.AttributeValue)
                    Next
                End If
            Next
            Return createdLT
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Gets all of the link types, puts them in a array of KnlinkTypes, and returns them to the caller
    ''' Interface Implementation
    ''' </summary>
    ''' <returns>Array of KnLinkTypes</returns>
    ''' <remarks></remarks>
    Public Function GetLinkTypes() As KNLinkType()
        If Not dmDB Is Nothing Then
            Dim lTypes() As LinkTypeItem = dmDB.SelectLinkTypes()
            ' A Nothing query result, or no database, gives Nothing.
            If Not lTypes Is Nothing Then
                Return MakeLinkTypeArray(lTypes)
            End If
        End If
    End Function

    Public Function GetNewerNodes(ByVal in_nodes As KNDesignMapNodes) As NorteVo.DesignMapNode()
        ' only return nodes where the latest revision is different
        ' from the revision in the given collection
        If Not dmDB Is Nothing Then
            ' create an array that holds nodes that have newer revisions
            Dim emptyNewerNodes(-1) As NorteVo.DesignMapNode
            ' Returns server stubs only for nodes whose latest server revision is above the
            ' local revision, or whose owning map has changed. Nothing input or a Nothing
            ' server answer gives an empty array; without a database the result is Nothing.
            If in_nodes Is Nothing Then
                Return emptyNewerNodes
            End If

            ' first create a sortedList so we can see if a node we
            ' get back is already in our local list. We also will
            ' create an array of the numeric Ids to pass 
            ' to the server       
            Dim nodeIds As New SortedList
            ' The array is sized to the whole collection but filled by nodeAdded, which only
            ' grows for new IDs. A repeated node is written into the same slot again, so one
            ' trailing 0 remains for each duplicate.
            Dim nodeNumericIds(in_nodes.Count - 1) As Integer
            Dim nodeAdded As Integer = 0
            For Each node As KNDesignMapNode In in_nodes
                nodeNumericIds(nodeAdded) = KNIDToPWID(node.KNNode.ID)
                ' The list is keyed by the KN ID string, so each server result is matched back
                ' by its ID text.
                If Not nodeIds.ContainsKey(node.KNNode.ID) Then
                    nodeIds.Add(node.KNNode.ID, node)
                    nodeAdded += 1
                End If
            Next

            ' Now check for latest revision
            Dim latestRows() As CompleteNodeRevisionItem = dmDB.SelectLatestNodesForSet(nodeNumericIds)
            If latestRows Is Nothing Then
                Return emptyNewerNodes
            End If
            Dim latestDMDB() As Object = MakeKnNodeStubArray(latestRows)
            If latestDMDB Is Nothing Then
                Return emptyNewerNodes
            End If

            ' Now compute the newer nodes and put them in an array
            Dim newer() As NorteVo.DesignMapNode
            Dim newerList As New ArrayList
            Dim node1 As NorteVo.DesignMapNode
            Dim node2 As KNDesignMapNode
            For Each node1 In latestDMDB
                node2 = CType(nodeIds(node1.ID), KNDesignMapNode)
                ' Server nodes that are not in the local list are ignored.
                If node2 IsNot Nothing Then
                    If node1.latestRevision > node2.Revision _
                            Or node1.ownerID <> node2.KNNode.OwnerID Then
                        ' server revision is newer or we moved node
                        ' object is owned by diff map when we created inst.
                        newerList.Add(node1)
                    End If
                End If
            Next

            ' ReDim to Count - 1 gives an empty array when nothing is newer, never Nothing.
            ReDim newer(newerList.Count - 1)
            For nodeAdded = 0 To newerList.Count - 1
                newer(nodeAdded) = CType(newerList(nodeAdded), NorteVo.DesignMapNode)
            Next

            Return newer

        End If
    End Function


    Public Function GetNodeInfo(ByRef in_nodeID As String) As NorteVo.DesignMapNode()
        If Not dmDB Is Nothing Then
            Return MakeKnNodeStubArray( _
                            dmDB.SelectNodeHistory(KNIDToPWID(in_nodeID)))
        End If
    End Function

    Public Function GetNodeRevision(in_nodeID As String, in_revision As Integer) As NorteVo.DesignMapNode()
        If Not dmDB Is Nothing Then
            Return MakeKnNodeStubArray( _
                            dmDB.SelectNodeRevision(KNIDToPWID(in_nodeID), in_revision))
        End If
    End Function

    ''' <summary>
    ''' Creates an array of KNStatus from and array of DMDbNodeStatuses
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns>Array of KnStatus</returns>
    ''' <remarks>NOTE - the ID is a string in KnStatus and an int in DM, not a problem here</remarks>
    Private Function MakeStatusArray(ByVal in_objs() As NodeStatusItem) As KNStatus()
        Try
            ' Any conversion error, including Nothing input, gives Nothing.
            Dim outKNStatusArray(UBound(in_objs)) As KNStatus
            For i As Integer = 0 To UBound(in_objs)
                outKNStatusArray(i) = New KNStatus
                Dim outStub As New NorteVo.NodeStatus
                outStub.name = in_objs(i).Name
                outStub.pictureName = in_objs(i).PictureName
                outKNStatusArray(i).Stub = outStub
                outKNStatusArray(i).ID = Convert.ToString(in_objs(i).ID)
            Next
            Return outKNStatusArray
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Gets all statuses and puts them in an array of KnStatuses, then returns them 
    ''' Interface Implementation
    ''' </summary>
    ''' <returns>CType(Array, KNStatus())</returns>
    ''' <remarks></remarks>
    Public Function GetNodeStatuses() As KNStatus()
        If Not dmDB Is Nothing Then
            Dim nKN() As NodeStatusItem = dmDB.SelectNodeStatuses()
            If Not nKN Is Nothing Then
                Return MakeStatusArray(nKN)
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates an array of KnNodeTypes from an Array of DMDBNodeTypes
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns>CType(Array, KNNodeType())</returns>
    ''' <remarks></remarks>
    Private Function MakeNodeTypeArray(ByVal in_objs() As NodeTypeItem) As KNNodeType()
        Try
            ' Any conversion error, including Nothing input, gives Nothing.
            Dim out_ntArray(UBound(in_objs)) As KNNodeType
            For i As Integer = 0 To UBound(in_objs)
                out_ntArray(i) = New KNNodeType
                Dim outStub As New NorteVo.NodeType
                outStub.name = in_objs(i).Name
                outStub.shape = in_objs(i).Shape
                outStub.feature = in_objs(i).Feature
                outStub.pictureName = in_objs(i).PictureName
                outStub.allowedStatus = in_objs(i).AllowedStatus
                out_ntArray(i).Stub = outStub
                out_ntArray(i).ID = PWIDToKNID(in_objs(i).ID)
            Next
            Return out_ntArray
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Gets all nodeTypes and returns in an array of KNNodeTypes
    ''' Interface Implementation
    ''' </summary>
    ''' <returns>An Array of KnNodeTypes</returns>
    ''' <remarks></remarks>
    Public Function GetNodeTypes() As KNNodeType()
        If Not dmDB Is Nothing Then
            Return MakeNodeTypeArray(dmDB.SelectNodeTypes())
        End If
    End Function

    ''' <summary>
    ''' Creates an array of KnNodeTypeAttributes from an Array of DMDBNodeParameters
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns>Array of KnNodeTypeAttributes</returns>
    ''' <remarks></remarks>
    Private Function MakeNodeTypeAttributeArray(ByVal in_objs() As NodeDefaultParamItem) As KNNodeTypeAttributes
        ' helper
        Try
            ' Nothing input gives an empty collection; an error shows a message and returns
            ' Nothing.
            Dim out_KNNTAArray As New KNNodeTypeAttributes
            If Not in_objs Is Nothing Then
                For i As Integer = 0 To UBound(in_objs)
                    Dim out_attribute As New KNNodeTypeAttribute
                    Dim outStub As New NorteVo.NodeTypeAttribute
                    outStub.attributeId = PWIDToKNID(in_objs(i).ID)
                    outStub.nodeTypeId = PWIDToKNID(in_objs(i).NodeTypeID)
                    outStub.attributeName = in_objs(i).Name
                    outStub.attributeValue = in_objs(i).Value
                    outStub.unit = in_objs(i).Unit
                    outStub.flags = in_objs(i).Flags
                    out_attribute.Stub = outStub
                    out_KNNTAArray.Add(out_attribute)
                Next
            End If
            Return out_KNNTAArray
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Creates an array of DMDB Node Parameters from an array KnNodeTypeAttributes
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns>Array of DMDBNodeParameters</returns>
    ''' <remarks></remarks>
    Private Function MakeKNNodeTypeAttributeArray(ByVal in_objs As KNNodeTypeAttributes) As NodeDefaultParamItem()
        ' helper
        Try
            ' An empty collection gives an empty array. Nothing input throws on Count, shows a
            ' message and returns Nothing.
            Dim out_dmArray(in_objs.Count - 1) As NodeDefaultParamItem
            For i As Integer = 0 To in_objs.Count - 1
                out_dmArray(i) = New NodeDefaultParamItem
                out_dmArray(i).ID = KNIDToPWID(in_objs(i).Stub.attributeId)
                out_dmArray(i).NodeTypeID = KNIDToPWID(in_objs(i).Stub.nodeTypeId)
                out_dmArray(i).Name = in_objs(i).Stub.attributeName
                out_dmArray(i).Value = in_objs(i).Stub.attributeValue
                out_dmArray(i).Unit = in_objs(i).Stub.unit
                out_dmArray(i).Flags = in_objs(i).Stub.flags
            Next
            Return out_dmArray
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Gets nodeattributes and returns them as KNNodeTypeAttributes 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_typeId"></param>
    ''' <returns>KNNodeTypeAttributes</returns>
    ''' <remarks>Node Parameters are DMDB versions of NodeTypeAttributes</remarks>
    Public Function GetNodeTypeAttributes(ByRef in_typeId As String) As KNNodeTypeAttributes
        If Not dmDB Is Nothing Then
            Return MakeNodeTypeAttributeArray(
                               dmDB.SelectNodeDefaultParams(KNIDToPWID(in_typeId)))
        End If
    End Function

    ''' <summary>
    ''' Updates the nodeTypeAttributes and returns updates version 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeTypeAttributes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateNodeTypeAttributes(ByRef in_nodeTypeAttributes As KNNodeTypeAttributes) As KNNodeTypeAttributes
        If Not dmDB Is Nothing Then
            Dim out_dmDBNPArr() As NodeDefaultParamItem = MakeKNNodeTypeAttributeArray(in_nodeTypeAttributes)
            ' The returned attributes are built from what was sent, not read back from the
            ' database.
            If Not out_dmDBNPArr Is Nothing Then
                dmDB.SetNodeDefaultParams(out_dmDBNPArr)
                Return MakeNodeTypeAttributeArray(out_dmDBNPArr)
            End If
        End If
    End Function

    Public Sub RemoveNodeTypeAttributes(ByRef in_nodeTypeAttributes As KNNodeTypeAttributes)
        If Not dmDB Is Nothing Then
            dmDB.DeleteNodeDefaultParams( _
                            MakeKNNodeTypeAttributeArray(in_nodeTypeAttributes))
        End If
    End Sub
#End Region

#Region "Cookies"
    ''' <summary>
    ''' Initilize server objects.
    ''' </summary>
    ''' <remarks>
    ''' Resets the existing objects and connects to the database
    ''' if the application linker is installed.
    ''' </remarks>
    Public Sub Initilize()
        ' Both handles are cleared first, so any early return or error leaves the client
        ' disconnected and IsConnected False.
        Try
            dmDB = Nothing
            client = Nothing
            ' No database connection is made unless ApplicationLinker.dll exists under the
            ' installation path.
            If Not File.Exists(KNSystem.GetEvsatorPath() & "\Linkers\ApplicationLinker.dll") Then
                Return
            End If

            dmDB = New DMDatabase()
            dmDB.Init()

            ' A connection whose schema check fails is dropped, so later calls behave as if
            ' not connected.
            If Not dmDB.IsSchemaValid Then
                dmDB = Nothing
                Return
            End If

            ' The DranoTo web service at the address of the setting ZenteBex.
            client = New NorteVo.ZenteBex()

        Catch ex As Exception
            dmDB = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' private function to convert a string to a byte array
    ''' </summary>
    ''' <param name="s">String to convert</param>
    ''' <returns>converted byte array</returns>
    ''' <remarks></remarks>
    Private Function ConvertStringToByteArray(ByVal s As String) As Byte()
        ' UTF-16 little-endian, two bytes per character, so "A" gives 65 and 0.
        Dim unicodeEncoding As UnicodeEncoding = New UnicodeEncoding
        Return unicodeEncoding.GetBytes(s)
    End Function

    ''' <summary>
    ''' private function to convert a byte array to 
    ''' a string of hex numbers.
    ''' </summary>
    ''' <param name="bytes">byte array to convert</param>
    ''' <returns>Hex values for bytes converted to a string</returns>
    ''' <remarks></remarks>
    Private Function ConvertByteArrayToString(ByVal bytes() As Byte) As String
        Dim myString As String
        For Each byteVal As Byte In bytes
            ' Hex adds no leading zero, so single digits are padded: 10 becomes "0A". For
            ' example, bytes 10 and 255 give "0AFF". An empty array returns Nothing, since
            ' myString is never assigned.
            Dim temp As String = Hex(byteVal) ' get the hex value of a byte

            ' make sure that any url xters are always 2 digits
            If temp.Length = 0 Then
                temp = "00"
            ElseIf temp.Length = 1 Then
                temp = "0" & temp
            End If

            'tack them all onto a string, and return it
            myString = myString & temp
        Next
        Return myString
    End Function

#End Region
    ''' <summary>
    ''' checks to see if we are connected to server
    ''' Interface Implementation
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return Not dmDB Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Logs a link to DMDB LinksHistory
    ''' </summary>
    ''' <param name="in_linkLog"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LogLink(ByRef in_linkLog As KNLinkLog) As Boolean
        ' There is no Try, so DB errors reach the caller. Without a database it returns False.
        If Not dmDB Is Nothing Then
            ' Log and return true
            dmDB.InsertLinkHistory(KNLinkLogToDMLinkHistoryItem(in_linkLog))
            Return True
        End If
    End Function

    ''' <summary>
    ''' Translates Objectiv Server Variables into DMDB Variables
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_linkLog"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function KNLinkLogToDMLinkHistoryItem(ByRef in_linkLog As KNLinkLog) As LinkHistoryItem
        If in_linkLog Is Nothing Then Return Nothing
        Dim lhi As New LinkHistoryItem
        lhi.ID = KNIDToPWID(in_linkLog.Stub.ID)
        ' isAdd True is stored as 1; the reverse mapping treats only 1 as an add.
        lhi.Action = KNBoolToPWInt(in_linkLog.Stub.isAdd)
        ' Seconds are turned into the database time text, and DMLinkHistoryItemToKnLinkLog
        ' turns it back.
        lhi.ActionTime = KNTime.GetTimeStrFormSecond(in_linkLog.Stub.actionTime)
        lhi.FromNodeID = KNIDToPWID(in_linkLog.Stub.fromNodeID)
        ' CInt throws if a revision does not fit in an Integer.
        lhi.FromNodeRevision = CInt(in_linkLog.Stub.fromNodeRevision)
        lhi.ToNodeID = KNIDToPWID(in_linkLog.Stub.toNodeID)
        lhi.ToNodeRevision = CInt(in_linkLog.Stub.toNodeRevision)
        lhi.UserID = KNIDToPWID(in_linkLog.Stub.userID)
        lhi.LinkTypeID = KNIDToPWID(in_linkLog.Stub.linkTypeID)
        lhi.EventAnswers = KNEvtAnswersToPWEvtAnswers(in_linkLog.Stub.eventAnswers)
        Return lhi
    End Function

    ''' <summary>
    ''' Translates Objectiv Server variables to DMDB variables
    ''' Interface helper 
    ''' </summary>
    ''' <param name="in_answers"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function KNEvtAnswersToPWEvtAnswers(ByVal in_answers() As NorteVo.EventAnswer) As ActionEventAnswers()
        ' A Nothing or empty list becomes Nothing. Each answer string is split on "|", so
        ' "a|b" becomes the Values "a" and "b". An empty answer leaves Values unset.
        If in_answers Is Nothing Then
            Return Nothing
        ElseIf 0 = in_answers.Length Then
            Return Nothing
        Else
            Dim out_Arr(in_answers.Length - 1) As ActionEventAnswers
            For i As Integer = 0 To in_answers.Length - 1
                out_Arr(i) = New ActionEventAnswers
                out_Arr(i).LegacyObjectTypeID = KNIDToPWID(in_answers(i).legacyObjectTypeID)
                If Not in_answers(i).answer Is Nothing AndAlso _
                        0 <> in_answers(i).answer.Length Then
                    ' if there is an answer, convert it
                    Dim splitAnswers() As String = in_answers(i).answer.Split(CChar("|"))
                    If 0 <> splitAnswers.Length Then
                        ReDim out_Arr(i).Values(splitAnswers.Length - 1)
                        For iVal = 0 To splitAnswers.Length - 1
                            out_Arr(i).Values(iVal) = splitAnswers(iVal)
                        Next
                    End If
                End If
            Next
            Return out_Arr
        End If
    End Function

    ''' <summary>
    ''' Translates DMDB variables to ObJ Server variables
    ''' </summary>
    ''' <param name="in_answers"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PWEvtAnswersToKNEvtAnswers(ByVal in_answers() As ActionEventAnswers) As NorteVo.EventAnswer()
        ' This reverses KNEvtAnswersToPWEvtAnswers, but returns an empty array, never Nothing.
        ' Values are joined with "|", so Values "a", "b" and "c" give "a|b|c". A value that
        ' itself contains "|" splits into extra values on the way back.
        Dim out_Arr() As NorteVo.EventAnswer = {}
        If in_answers Is Nothing Then
            Return out_Arr
        ElseIf 0 = in_answers.Length Then
            Return out_Arr
        Else
            ReDim out_Arr(in_answers.Length - 1)
            For i As Integer = 0 To in_answers.Length - 1
                out_Arr(i) = New NorteVo.EventAnswer
                out_Arr(i).legacyObjectTypeID = PWIDToKNID(in_answers(i).LegacyObjectTypeID)
                If Not in_answers(i).Values Is Nothing AndAlso _
                        0 <> in_answers(i).Values.Length Then
                    ' if there is an answer, convert it
                    Dim value As String = in_answers(i).Values(0)
                    For iVal = 1 To in_answers(i).Values.Length - 1
                        value &= "|" & in_answers(i).Values(iVal)
                    Next
                    out_Arr(i).answer = value
                End If
            Next
            Return out_Arr
        End If
    End Function

    ''' <summary>
    ''' Translates a DMDB linkHistoryItem variable into an ObJ KnLinkLog variable
    ''' </summary>
    ''' <param name="in_item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DMLinkHistoryItemToKnLinkLog(ByVal in_item As LinkHistoryItem _
                                            ) As NorteVo.LinkLog
        If in_item Is Nothing Then Return Nothing
        Dim linklog As New NorteVo.LinkLog
        linklog.ID = PWIDToKNID(in_item.ID)
        linklog.actionTime = KNTime.GetSecondsFromTime(in_item.ActionTime)
        ' Only an Action of exactly 1 counts as an add.
        linklog.isAdd = (1 = in_item.Action)
        linklog.fromNodeID = PWIDToKNID(in_item.FromNodeID)
        linklog.fromNodeRevision = in_item.FromNodeRevision
        linklog.toNodeID = PWIDToKNID(in_item.ToNodeID)
        linklog.toNodeRevision = in_item.ToNodeRevision
        linklog.userID = Convert.ToString(in_item.UserID)
        linklog.linkTypeID = PWIDToKNID(in_item.LinkTypeID)
        linklog.eventAnswers = PWEvtAnswersToKNEvtAnswers(in_item.EventAnswers)
        Return linklog
    End Function

#Region "defect 10348 prevents from commiting items that were deleted"
    ''' <summary>
    ''' Removes the container in the server DB.
    ''' </summary>
    ''' <param name="in_storeID">the dmdb id of the store</param>
    ''' <param name="in_name">the name of the container</param>
    ''' <returns>the result of the removal</returns>
    ''' <remarks></remarks>
    Public Function RemoveContainer(ByRef in_storeID As String, ByRef in_name As String) As Boolean
        If Not dmDB Is Nothing Then
            ' There is no Try, so DB errors reach the caller. Without a database it returns
            ' False.
            dmDB.DeleteContainer(in_storeID, in_name)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Removes a node from the server DB.
    ''' </summary>
    ''' <param name="in_node">the node to remove</param>
    ''' <returns>the result of the removal</returns>
    ''' <remarks></remarks>
    Public Function RemoveContainerTreeNode(ByRef in_node As KNContainerTreeNode) As Boolean
        If Not dmDB Is Nothing Then
            Try
                Dim nodeItem As New ContainerTreeNodeItem
                nodeItem.ID = KNIDToPWID(in_node.Stub.ID)
                nodeItem.ParentID = KNIDToPWID(in_node.Stub.parentID)
                nodeItem.ProjectGuid = Nothing
                nodeItem.Name = in_node.Stub.name
                nodeItem.NodeID = 0 ' any container deleted is a branch so just zero to avoid confustion
                dmDB.DeleteContainerNode(nodeItem)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Pretend to remove a document from server DB.
    ''' </summary>
    ''' <param name="in_doc">the document to remove</param>
    ''' <returns>the result of the removal</returns>
    ''' <remarks>The Document's are only known about as anything else through the LegacyObject
    ''' instances and can't be removed until those are removed.
    ''' Interface Implementation
    ''' </remarks>
    Public Function RemoveDocument(ByRef in_doc As KNDocument) As Boolean
        ' Always returns True; nothing is removed.
        Return True
    End Function

    ''' <summary>
    ''' Removes a keyword action from the DMDB database.
    ''' </summary>
    ''' <param name="in_keywordId">the keyword id to remove</param>
    ''' <param name="in_legacyObjectTypeId">the id of the legacy object type</param>
    ''' <param name="in_eventType">the event which triggers the action</param>
    ''' <returns>the result of the removal - true if succeed</returns>
    ''' <remarks></remarks>
    Public Function RemoveKeywordAction(ByRef in_keywordId As String, ByRef in_legacyObjectTypeID As String, ByRef in_eventType As String) As Boolean
        If Not dmDB Is Nothing Then
            Dim action As New KeywordActionItem
            action.KeywordId = KNIDToPWID(in_keywordId)
            action.TypeId = KeywordActionType.Keyword
            ' Same "OnSet" rule as AddKeywordAction, so the delete matches the stored TypeId.
            If "OnSet" = in_eventType Then
                action.TypeId = KeywordActionType.Status
            End If
            action.LegacyObjTypeId = KNIDToPWID(in_legacyObjectTypeID)
            action.EventType = in_eventType
            Try
                dmDB.DeleteKeywordAction(action)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Removes the link from the DMDB KeywordActions
    ''' </summary>
    ''' <param name="in_linkTypeID">the link type to remove</param>
    ''' <param name="in_legacyObjectTypeID">the id of the legacy object type</param>
    ''' <param name="in_eventType">the event which triggers the action</param>
    ''' <returns>bool</returns>
    ''' <remarks></remarks>

    Public Function RemoveLinkAction(ByRef in_linkTypeID As String, ByRef in_legacyObjectTypeID As String, _
                ByRef in_eventType As String) As Boolean
        If Not dmDB Is Nothing Then
            Dim action As New KeywordActionItem
            action.KeywordId = KNIDToPWID(in_linkTypeID)
            action.LegacyObjTypeId = KNIDToPWID(in_legacyObjectTypeID)
            action.EventType = in_eventType
            ' TypeId Link, matching AddLinkAction, so only the link action is removed.
            action.TypeId = KeywordActionType.Link
            Try
                dmDB.DeleteKeywordAction(action)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Removes a link from the DMDB database.
    ''' </summary>
    ''' <param name="in_link">the link to remove</param>
    ''' <returns>the result of the remove - true if succeed</returns>
    ''' <remarks></remarks>
    Public Function RemoveLinkFromDB(ByRef in_link As KNLink) As Boolean
        If Not dmDB Is Nothing Then
            Try
                Dim linkItem As New DesignMapLinkItem
                linkItem.DesignMapID = KNIDToPWID(in_link.DesignMapID)
                linkItem.FromNodeID = KNIDToPWID(in_link.FromNodeID)
                linkItem.ToNodeID = KNIDToPWID(in_link.ToNodeID)
                linkItem.TypeID = KNIDToPWID(in_link.LinkType.ID)
                linkItem.Status = Nothing ' Not Supported
                dmDB.DeleteDesignMapLink(linkItem)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Removes a link type from the server DB.
    ''' </summary>
    ''' <param name="in_linkType">the link type to remove</param>
    ''' <returns>the result of the remove - true if succeed</returns>
    ''' <remarks></remarks>
    Public Function RemoveLinkType(ByRef in_linkType As KNLinkType) As Boolean
        If Not dmDB Is Nothing Then
            Dim linkTypeItem As New LinkTypeItem
            ' There is no Try, so DB errors reach the caller. Without a database it returns
            ' False.
            linkTypeItem.ID = KNIDToPWID(in_linkType.Stub.ID)
            linkTypeItem.Name = in_linkType.Stub.name
            linkTypeItem.IsCritical = KNBoolToPWInt(in_linkType.Stub.criticalPath)
            linkTypeItem.TransferParams = KNBoolToPWInt(in_linkType.Stub.transferParameter)
            linkTypeItem.Direction = KNBoolToPWInt(in_linkType.Stub.affectAsDirection)
            dmDB.DeleteLinkType(linkTypeItem)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks to see if a link type is in use in the server DB.
    ''' </summary>
    ''' <param name="in_linkTypeId">the link type to verify</param>
    ''' <remarks>returns true if the link is in use
    ''' Method added to ensure a link in no longer used before removing it.</remarks>
    Public Function IsLinkTypeUsed(ByRef in_linkTypeId As String) As Boolean
        If Not dmDB Is Nothing Then
            Return dmDB.IsLinkTypeUsed(KNIDToPWID(in_linkTypeId))
        End If
    End Function

    ''' <summary>
    ''' Removes a node from a designMap.
    ''' </summary>
    ''' <param name="in_designMapID">the designMap to remove node from</param>
    ''' <param name="in_nodeID">the node to remove</param>
    ''' <returns>the result of the remove - true if succeed</returns>
    ''' <remarks></remarks>
    Public Function RemoveDesignMapNodeFromDB(ByRef in_designMapID As String, ByRef in_nodeID As String) As Boolean
        If Not dmDB Is Nothing Then
            Try
                Dim designMapNodeItem As New DesignMapNodeItem
                ' Only the map and node IDs are set; revision and status keep their defaults.
                designMapNodeItem.DesignMapID = KNIDToPWID(in_designMapID)
                designMapNodeItem.NodeID = KNIDToPWID(in_nodeID)
                dmDB.DeleteDesignMapNode(designMapNodeItem)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Removes a node from the server DB.
    ''' </summary>
    ''' <param name="in_nodeID">the node to remove</param>
    ''' <returns>the result of the remove - true if succeed</returns>
    ''' <remarks></remarks>
    Public Function RemoveNodeRevisionsFromDB(ByRef in_nodeID As String) As Boolean
        If Not dmDB Is Nothing Then
            Try
                Dim nodeItem As New DesignNodeItem
                ' Only the node ID is set on the item passed to DeleteDesignNode.
                nodeItem.ID = KNIDToPWID(in_nodeID)
                dmDB.DeleteDesignNode(nodeItem)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Removes a status from the server DB.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeStatusId">the status to remove</param>
    ''' <returns>the result of the remove - true if succeed</returns>
    ''' <remarks></remarks>
    Public Function RemoveNodeStatus(ByRef in_nodeStatusId As String) As Boolean
        If Not dmDB Is Nothing Then
            dmDB.DeleteNodeStatus(KNIDToPWID(in_nodeStatusId))
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks if a status is in use in the DMDB
    ''' </summary>
    ''' <param name="in_id">the KNID of the status to verify</param>
    ''' <returns>returns true if the status is in use</returns>
    ''' <remarks>This routine checks to see if its in use before
    ''' it is deleted.</remarks>
    Public Function IsNodeStatusUsed(ByRef in_id As String) As Boolean
        If Not dmDB Is Nothing Then
            Return dmDB.IsNodeStatusUsed(KNIDToPWID(in_id))
        End If
    End Function

    ''' <summary>
    ''' Removes a nodeType in the server DB.
    ''' </summary>
    ''' <param name="in_nodeTypeId">The KNID of the nodeType to delete</param>
    ''' <returns>returns true if succeed</returns>
    ''' <remarks></remarks>
    Public Function RemoveNodeType(ByRef in_nodeTypeId As String) As Boolean
        If Not dmDB Is Nothing Then
            dmDB.DeleteNodeType(KNIDToPWID(in_nodeTypeId))
            Return True
        End If

    End Function

    ''' <summary>
    ''' Checks if a NodeType is in use in the DB
    ''' </summary>
    ''' <param name="in_nodeTypeId">the KNID of the NodeType to verify</param>
    ''' <returns>returns true if the nodeType is in use</returns>
    ''' <remarks></remarks>
    Public Function IsNodeTypeUsed(ByRef in_nodeTypeId As String) As Boolean
        If Not dmDB Is Nothing Then
            Return dmDB.IsNodeTypeUsed(KNIDToPWID(in_nodeTypeId))
        End If
    End Function

    ''' <summary>
    ''' Checks if a NodeType has parameters
    ''' </summary>
    ''' <param name="in_nodeTypeId">KnId of NodeType</param>
    ''' <returns>true if has parameters</returns>
    ''' <remarks></remarks>
    Public Function NodeTypeHasParamaters(ByRef in_nodeTypeId As String) As Boolean
        If Not dmDB Is Nothing Then
            Return dmDB.NodeTypeHasParamaters(KNIDToPWID(in_nodeTypeId))
        End If
    End Function

    ''' <summary>
    ''' Updates a changed nodeType in the server DB.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeType">the KnNodeType to update</param>
    ''' <returns>returns true if succeed</returns>
    ''' <remarks></remarks>
    Public Function UpdateNodeType(ByVal in_nodeType As KNNodeType) As Boolean
        If Not dmDB Is Nothing Then
            Dim nodeType As New NodeTypeItem
            nodeType.Feature = CInt(in_nodeType.Stub.feature)
            nodeType.ID = KNIDToPWID(in_nodeType.ID)
            nodeType.Name = in_nodeType.Stub.name
            ' CInt throws if shape or feature is not numeric, and there is no Try here.
            nodeType.Shape = CInt(in_nodeType.Stub.shape)
            nodeType.Feature = CInt(in_nodeType.Stub.feature)
            nodeType.PictureName = in_nodeType.Stub.pictureName
            nodeType.AllowedStatus = in_nodeType.Stub.allowedStatus
            dmDB.UpdateNodeType(nodeType)
            Return True
        End If
    End Function
#End Region

    ''' <summary>
    ''' Translates from ObJ Server variables to DMDB variabls to unpack action data
    ''' </summary>
    ''' <param name="in_setupData"></param>
    ''' <param name="in_legacyObjectTypeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function UnpackActionData(ByVal in_setupData As String, ByVal in_legacyObjectTypeID As String) As LegacyObjectSetupItem()
        ' Each "|"-separated piece becomes one row, and RowNum keeps its position: "x|y" gives
        ' row 0 "x" and row 1 "y". Nothing or "" gives Nothing.
        If in_setupData Is Nothing Then
            Return Nothing
        ElseIf in_setupData.Length = 0 Then
            Return Nothing
        Else
            Dim splitData() As String = in_setupData.Split(CChar("|"))
            Dim out_LOSI(splitData.Length - 1) As LegacyObjectSetupItem
            For i As Integer = 0 To splitData.Length - 1
                Dim lNewItem As New LegacyObjectSetupItem()
                lNewItem.RowNum = i       ' places items in proper order
                lNewItem.LegacyObjectID = KNIDToPWID(in_legacyObjectTypeID)  ' Not supported - Key
                lNewItem.Type = "" '  Not Supported        
                lNewItem.Value = splitData(i)
                out_LOSI(i) = lNewItem
            Next
            Return out_LOSI
        End If
    End Function

    ''' <summary>
    ''' Creates a string of "value1" | delimited from an array of legacyObjectSetupItem structs
    ''' Interface Helper
    ''' </summary>
    ''' <param name="in_data"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PackActionData(ByVal in_data() As LegacyObjectSetupItem) As String
        ' Values are joined in array order, not by RowNum. Nothing or an empty array gives
        ' Nothing, so an empty setup string does not survive a round trip.
        If in_data Is Nothing Then
            Return Nothing
        ElseIf in_data.Length = 0 Then
            Return Nothing
        Else
            Dim outstr As String = in_data(0).Value
            If (1 = in_data.Length) Then
                Return outstr
            End If
            For i As Integer = 1 To in_data.Length - 1
                outstr &= "|" & in_data(i).Value
            Next
            Return outstr
        End If
    End Function

    ''' <summary>
    ''' Makes Array of DMDBLegacyObjectSetupItems
    ''' </summary>
    ''' <param name="in_objs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MakeLegacyObjectSetupItemArray(ByVal in_objs() As KNLegacyObjectSetupItem) As LegacyObjectSetupItem()
        Try
            ' Nothing input throws on Length, shows a message and returns Nothing.
            Dim out_LOSIArr(in_objs.Length - 1) As LegacyObjectSetupItem
            For i As Integer = 0 To in_objs.Length - 1
                out_LOSIArr(i) = in_objs(i).Stub
            Next
            Return out_LOSIArr
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
        End Try
    End Function

    Friend Function MakeLegacyObjectSetupItemArray(ByVal in_objs() As LegacyObjectSetupItem) As KNLegacyObjectSetupItem()
        Try
            Dim out_LOSIArr(in_objs.Length - 1) As KNLegacyObjectSetupItem
            For i As Integer = 0 To in_objs.Length - 1
                Dim item As New LegacyObjectSetupItem
                item = in_objs(i)
                out_LOSIArr(i) = New KNLegacyObjectSetupItem
                out_LOSIArr(i).Stub = item
            Next
            Return out_LOSIArr
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Gets a string of ObJ set up data for a given legacyObjectTypeID 
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_legacyObjectTypeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActionData(ByRef in_legacyObjectTypeID As String) As String
        If Not dmDB Is Nothing Then
            Dim legObjItem As LegacyObjectTypeItem =
                dmDB.SelectLegacyObjectType(KNIDToPWID(in_legacyObjectTypeID))
            ' A missing type or missing setup rows both give Nothing.
            If legObjItem Is Nothing Then
                Return Nothing
            ElseIf legObjItem.SetupData Is Nothing Then
                Return Nothing
            Else
                Return PackActionData(legObjItem.SetupData)
            End If
        End If
    End Function

    ''' <summary>
    ''' Gets the setup data array for a given legacyTypeID
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_legacyObjectTypeID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetActionDataList(ByRef in_legacyObjectTypeID As String) As KNLegacyObjectSetupItem()
        If Not dmDB Is Nothing Then
            Dim legObjItem As LegacyObjectTypeItem = dmDB.SelectLegacyObjectType(KNIDToPWID(in_legacyObjectTypeID))
            If legObjItem Is Nothing Then
                Return Nothing
            ElseIf legObjItem.SetupData Is Nothing Then
                Return Nothing
            Else
                Return MakeLegacyObjectSetupItemArray(legObjItem.SetupData)
            End If
        End If
    End Function

    ''' <summary>
    ''' Sets the setup Data
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_legacyObjectTypeID">the KNId of the legacy object type for which we are setting the data</param>
    ''' <param name="in_setupData">the string with the data to save</param>
    ''' <returns>true if succeded</returns>
    ''' <remarks>Setup Data is stored as Legacy Object Setup Items
    '''the id ties to the legacyObjectTypeID and the values correspond to each line of data
    ''' to be stored</remarks>
    Public Function SetActionData(ByRef in_legacyObjectTypeID As String, ByRef in_setupData As String) As Boolean
        If dmDB Is Nothing Then Return False
        Dim dataParam() As String = in_setupData.Split(CChar("|"))
        Dim setupItems() As LegacyObjectSetupItem = _
                    UnpackActionData(in_setupData, in_legacyObjectTypeID)
        dmDB.SetLegacyObjectSetup(KNIDToPWID(in_legacyObjectTypeID), setupItems)
        Return True
    End Function

    ''' <summary>
    ''' Sets Setup Data. 
    ''' </summary>
    ''' <param name="in_legacyObjectTypeID">the KNId of the legacy object type the data will be saved to</param>
    ''' <param name="in_setupData">array of setupdata items whit the data to save</param>
    ''' <returns>true if succeded</returns>
    ''' <remarks></remarks>
    Public Function SetActionDataList(ByRef in_legacyObjectTypeID As String, ByRef in_setupData As KNLegacyObjectSetupItem()) As Boolean
        If Not dmDB Is Nothing Then
            ' A failed conversion passes Nothing on to SetLegacyObjectSetup.
            dmDB.SetLegacyObjectSetup(KNIDToPWID(in_legacyObjectTypeID), MakeLegacyObjectSetupItemArray(in_setupData))
            Return True
        End If
    End Function

    Public Function SetAutomaticRoot(ByRef in_designMapID As String, ByRef in_nodeID As String) As Boolean
        If Not dmDB Is Nothing Then
            ' Both IDs go through KNIDToPWID, so an unassigned node ID is stored as 0.
            dmDB.UpdateDesignMapAutoRoot(KNIDToPWID(in_designMapID), KNIDToPWID(in_nodeID))
            Return True
        End If
    End Function

    Public Sub SetNamingScheme(ByRef in_documentID As String, ByRef in_scheme As String)
        If Not dmDB Is Nothing Then
            dmDB.SetNamingScheme(in_documentID, in_scheme)
        End If
    End Sub

    Public Function GetNamingScheme(in_documentID As String) As String
        If Not dmDB Is Nothing Then
            Return dmDB.GetNamingScheme(in_documentID)
        End If
    End Function

    ''' <summary>
    ''' Sets the current revision
    ''' </summary>
    ''' <param name="in_nodeID">the KNId of the node to apply the change to</param>
    ''' <param name="in_rev">the number of the revision to set as current</param>
    ''' <returns>the true if succeeded</returns>
    ''' <remarks></remarks>
    Public Function SetNodeRevision(ByRef in_nodeID As String, ByRef in_rev As Integer) As Boolean
        If Not dmDB Is Nothing Then
            ' in_rev is the revision to make current; no check against the node's revisions is
            ' made here.
            dmDB.UpdateDesignNodeRevision(KNIDToPWID(in_nodeID), in_rev)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sets the type of a node
    ''' </summary>
    ''' <param name="in_ownerID">Not used, the guid of the dm that owns the dm</param>
    ''' <param name="in_nodeID">the KNId of the node to update</param>
    ''' <param name="in_type">the KNId of the new type</param>
    ''' <returns>the result of the set. true if succeeded</returns>
    ''' <remarks></remarks>
    Function SetNodeType(ByRef in_ownerID As String, ByRef in_nodeID As String, ByRef in_type As String) As Boolean
        If Not dmDB Is Nothing Then
            Try
                ' in_ownerID is not used.
                dmDB.UpdateDesignNodeType(KNIDToPWID(in_nodeID), KNIDToPWID(in_type))
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Changes the master map of the node.
    ''' </summary>
    ''' <param name="in_nodeID">the id of the node to be changed</param>
    ''' <param name="in_ownerID">not useed, the id of the current owner designmap</param>
    ''' <param name="in_newOwnerID">the id of the new owner</param>
    ''' <returns>the result of the update - true if succeeded</returns>
    ''' <remarks>designMapID is not in our KnNode, if the designMapIDs are ever stored directly
    '''please have the current value passed by the caller as e argument to be used here.</remarks>
    Function TransferOwner(ByRef in_nodeID As String, ByRef in_ownerID As String, ByRef in_newOwnerID As String) As Boolean
        If Not dmDB Is Nothing Then
            Try
                ' in_ownerID is not used; only the new owner is written.
                dmDB.UpdateDesignNodeMaster(KNIDToPWID(in_nodeID), KNIDToPWID(in_newOwnerID))
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Updates a container folder. Notice container folders can also be nodes
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_node"></param>
    ''' <returns>A CType(Containertreenode, knContainerTreeNode)</returns>
    ''' <remarks></remarks>
    Function UpdateContainerTreeNode(ByRef in_node As KNContainerTreeNode) As KNContainerTreeNode
        If Not dmDB Is Nothing Then
            Try
                Dim nodeItem As New ContainerTreeNodeItem
                nodeItem.ID = KNIDToPWID(in_node.Stub.ID)
                nodeItem.ParentID = KNIDToPWID(in_node.Stub.parentID)
                nodeItem.ProjectGuid = Nothing
                nodeItem.Name = in_node.Stub.name
                ' NodeID is sent as 0, so the update carries no design node link.
                nodeItem.NodeID = 0

                dmDB.UpdateContainerNode(nodeItem)

                Dim newNodeStub As New NorteVo.ContainerTreeNode
                newNodeStub.ID = PWIDToKNID(nodeItem.ID)
                newNodeStub.parentID = PWIDToKNID(nodeItem.ParentID)
                newNodeStub.name = nodeItem.Name
                newNodeStub.designNodeID = ""
                If nodeItem.NodeID <> 0 Then newNodeStub.designNodeID = PWIDToKNID(nodeItem.NodeID)

                Dim newKNContainerTreeNode As New KNContainerTreeNode()
                newKNContainerTreeNode.Stub = newNodeStub
                Return newKNContainerTreeNode
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Updates a link type in the DMDB server database.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_linkType"></param>
    ''' <returns>the updated linkType stub</returns>
    ''' <remarks></remarks>
    Public Function UpdateLinkType(ByRef in_linkType As KNLinkType) As KNLinkType
        If Not dmDB Is Nothing Then
            Dim linkTypeItem As New LinkTypeItem
            linkTypeItem.ID = KNIDToPWID(in_linkType.Stub.ID)
            linkTypeItem.Name = in_linkType.Stub.name
            linkTypeItem.IsCritical = KNBoolToPWInt(in_linkType.Stub.criticalPath)
            linkTypeItem.TransferParams = KNBoolToPWInt(in_linkType.Stub.transferParameter)
            linkTypeItem.Direction = KNBoolToPWInt(in_linkType.Stub.affectAsDirection)
            dmDB.UpdateLinkType(linkTypeItem)

            Dim outStub As New NorteVo.DesignMapLinkType
            outStub.ID = PWIDToKNID(linkTypeItem.ID)
            outStub.name = linkTypeItem.Name
            outStub.criticalPath = (Not linkTypeItem.IsCritical = 0)
            outStub.transferParameter = (Not linkTypeItem.TransferParams = 0)
            outStub.affectAsDirection = (Not linkTypeItem.Direction = 0)
            Dim outKNLinkType As New KNLinkType
            outKNLinkType.Stub = outStub

            Return outKNLinkType
        End If
    End Function

    ''' <summary>
    ''' Updates a parameter in the DMDB server database.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_parameter"></param>
    ''' <returns>the updated parameter</returns>
    ''' <remarks></remarks>
    Public Function UpdateParameter(ByRef in_parameter As KNParameter) As KNParameter
        If Not dmDB Is Nothing Then
            Try
                Dim nodeParameterItem As New NodeParameterItem
                nodeParameterItem.ID = KNIDToPWID(in_parameter.ID)
                nodeParameterItem.Name = in_parameter.Name
                dmDB.UpdateNodeParameter(nodeParameterItem)

                Dim outstub As New NorteVo.Parameter
                outstub.ID = PWIDToKNID(nodeParameterItem.ID)
                outstub.name = nodeParameterItem.Name
                ' Value and unit are copied from the input, because the database item holds
                ' only ID and name.
                outstub.value = in_parameter.Value
                outstub.unit = in_parameter.Unit
                Dim outParameter As New KNParameter
                outParameter.Stub = outstub

                Return outParameter
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Updates RTF in server database.
    ''' Interface Implementation
    ''' </summary>
    ''' <param name="in_nodeID"></param>
    ''' <param name="in_version"></param>
    ''' <param name="in_rtf"></param>
    ''' <returns>true if succeeded</returns>
    ''' <remarks></remarks>
    Public Function UpdateRtf(ByVal in_nodeID As String, ByVal in_version As Long, ByVal in_rtf As String) As Boolean
        If Not dmDB Is Nothing Then
            Try
                ' in_version must fit in an Integer; CInt throws otherwise, and the Catch
                ' returns False.
                dmDB.UpdateReviosionRTF(KNIDToPWID(in_nodeID), CInt(in_version), in_rtf)
                Return True
            Catch ex As Exception
                KNMsgBox("ServerError", Err.Description)
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Interface Material
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function getDocumentAttributeTypes() As ArrayList
        ' Always an empty list.
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Interface Material
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function SearchDocumentAttribute(ByVal in_Criteria As KNDocumentSearchCriteria) As ArrayList
        ' Always an empty list, whatever the criteria.
        Return New ArrayList
    End Function

    Public Sub New()
        MyBase.New()
    End Sub


    Private Function MakeLinkTypeAttributeArray(ByVal in_objs() As KNLinkTypeAttribute) As ObbeRix.LinkTypeAttributeItem()
        ' helper
        Try
            ' Nothing input throws on Length, shows a message and returns Nothing.
            Dim out_KNNTAArray(in_objs.Length - 1) As ObbeRix.LinkTypeAttributeItem
            For i As Integer = 0 To in_objs.Length - 1
                out_KNNTAArray(i) = New ObbeRix.LinkTypeAttributeItem
                out_KNNTAArray(i).ID = KNIDToPWID(in_objs(i).Stub.attributeId)
                out_KNNTAArray(i).LinkTypeID = KNIDToPWID(in_objs(i).Stub.linkTypeId)
                out_KNNTAArray(i).Value = in_objs(i).Stub.attributeValue
            Next
            Return out_KNNTAArray
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
        End Try
    End Function

    Private Function MakeLinkTypeAttributeArray(ByVal in_objs() As ObbeRix.LinkTypeAttributeItem) As KNLinkTypeAttribute()
        ' helper
        Try
            Dim out_KNNTAArray(in_objs.Length - 1) As KNLinkTypeAttribute
            For i As Integer = 0 To in_objs.Length - 1
                Dim attrStub As New NorteVo.LinkTypeAttribute
                attrStub.attributeId = PWIDToKNID(in_objs(i).ID)
                attrStub.linkTypeId = PWIDToKNID(in_objs(i).LinkTypeID)
                attrStub.attributeValue = in_objs(i).Value
                out_KNNTAArray(i) = New KNLinkTypeAttribute()
                out_KNNTAArray(i).Stub = attrStub
            Next
            Return out_KNNTAArray
        Catch ex As Exception
            KNMsgBox("ServerError", Err.Description)
        End Try
    End Function

    Public Function UpdateLinkTypeAttributes(ByRef in_linkTypeAttributes() As KNLinkTypeAttribute) As KNLinkTypeAttribute()
        If Not dmDB Is Nothing Then
            Dim out_dmDBNPArr() As ObbeRix.LinkTypeAttributeItem = MakeLinkTypeAttributeArray(in_linkTypeAttributes)
            ' SetLinkTypeAttributes receives Nothing if the conversion failed. The returned
            ' attributes are rebuilt from what was sent.
            dmDB.SetLinkTypeAttributes(out_dmDBNPArr)
            Return MakeLinkTypeAttributeArray(out_dmDBNPArr)
        End If
    End Function

    Public Sub RemoveLinkTypeAttributes(ByRef in_linkTypeAttributes() As KNLinkTypeAttribute)
        If Not dmDB Is Nothing Then
            Dim out_LinkTypeAttrArr() As ObbeRix.LinkTypeAttributeItem = MakeLinkTypeAttributeArray(in_linkTypeAttributes)
            dmDB.DeleteLinkTypeAttributes(out_LinkTypeAttrArr)
        End If
    End Sub

    Public Function GetLinkTypeAttributes(linkTypeId As String) As KNLinkTypeAttribute()
        If Not dmDB Is Nothing Then
            Dim dmLTA() As ObbeRix.LinkTypeAttributeItem = dmDB.SelectLinkTypeAttributes(KNIDToPWID(linkTypeId))
            ' A Nothing query result or no database gives Nothing, which MakeLinkTypeArray
            ' treats as no custom statuses.
            If Not dmLTA Is Nothing Then
                Return MakeLinkTypeAttributeArray(dmLTA)
            End If
        End If
    End Function

    Public Sub AddDefaultLinkTypes(ByRef in_defaultLinkTypes() As KNDefaultLinkType)
        If Not dmDB Is Nothing Then
            ' One insert per entry; in_defaultLinkTypes must not be Nothing.
            For i As Integer = 0 To in_defaultLinkTypes.Length - 1
                dmDB.InsertDefaultLinkType(
                    KNIDToPWID(in_defaultLinkTypes(i).fromNodeTypeId),
                    KNIDToPWID(in_defaultLinkTypes(i).toNodeTypeId),
                    KNIDToPWID(in_defaultLinkTypes(i).linkTypeId))
            Next
        End If
    End Sub

    Public Sub RemoveDefaultLinkTypes(ByRef in_defaultLinkTypes() As KNDefaultLinkType)
        If Not dmDB Is Nothing Then
            For i As Integer = 0 To in_defaultLinkTypes.Length - 1
                ' Removal matches only the from and to node types; the link type ID is not
                ' sent.
                dmDB.DeleteDefaultLinkType(
                    KNIDToPWID(in_defaultLinkTypes(i).fromNodeTypeId),
                    KNIDToPWID(in_defaultLinkTypes(i).toNodeTypeId))
            Next
        End If
    End Sub

    Public Function GetDefaultLinkTypes() As KNDefaultLinkType()
        If Not dmDB Is Nothing Then
            Dim dmDLT() As ObbeRix.DefaulLinkTypeItem = dmDB.SelectDefaultLinkTypes()
            If Not dmDLT Is Nothing Then
                ' Converted in query order. A Nothing query result gives Nothing.
                Dim knDLT(dmDLT.Length - 1) As KNDefaultLinkType
                For i As Integer = 0 To dmDLT.Length - 1
                    knDLT(i) = New KNDefaultLinkType(
                        PWIDToKNID(dmDLT(i).FromNodeType),
                        PWIDToKNID(dmDLT(i).ToNodeType),
                        PWIDToKNID(dmDLT(i).LinkTypeID))
                Next
                Return knDLT
            End If
        End If
    End Function

#Region "Access Control Functions"

    'Function <CODE> SelectAccessByID </CODE> selects access list for an object.
    Public Function SelectAccessByID(ByVal objType As ObbeRix.DMAccessObjectType, ByVal objGuid As System.Guid, ByVal allowInherited As Boolean) As ObbeRix.DMAccessItem()
        Dim ret As ObbeRix.DMAccessItem() = Nothing

        If Not dmDB Is Nothing Then
            ' The Guid is passed boxed as a ValueType.
            ret = dmDB.SelectAccessByID(objType, CType(objGuid, ValueType), allowInherited)
        End If

        Return ret
    End Function

    '  <CODE>SelectAccessMaskByUser</CODE> will check wether a user has access to an object. If because of group membership
    ' the user has access rights then the method will combines the flags.
    Public Function SelectAccessMaskByUser(ByVal userID As Integer, ByVal objType As ObbeRix.DMAccessObjectType, ByVal objGuid As System.Guid) As ObbeRix.DMAccessRightFlags
        ' 0 means no rights, and it is also what a disconnected client returns.
        Dim ret As ObbeRix.DMAccessRightFlags = 0

        If Not dmDB Is Nothing Then
            ret = dmDB.SelectAccessMaskByUser(userID, objType, CType(objGuid, ValueType))
        End If

        Return ret
    End Function

    'Function <CODE>SetAccessMask</CODE> sets or updates the access rights fon a projetct, document or .
    Public Sub SetAccessMask(ByVal accessList As ObbeRix.DMAccessItem(), ByVal applyRecursivly As Boolean)
        ' Without a database the call does nothing and reports no error.
        If Not dmDB Is Nothing Then dmDB.SetAccessMask(accessList, applyRecursivly)
    End Sub

    'Function <CODE>DeleteAccessMaskByObject</CODE> deletes the access rights for an object. If the <CODE>applyRecursivly</CODE>
    'is slag is set then the access list is deleted recursively.
    Public Sub DeleteAccessMaskByObject(ByVal objType As ObbeRix.DMAccessObjectType, ByVal objGuid As System.Guid, ByVal applyRecursivly As Boolean)
        If Not dmDB Is Nothing Then dmDB.DeleteAccessMaskByObject(objType, CType(objGuid, ValueType), applyRecursivly)
    End Sub

#End Region

End Class
