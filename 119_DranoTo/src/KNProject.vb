' Models one project on the client side and keeps three caches: its documents, its containers and
' its system design map. Each cache is filled on first use through the shared g_client,
' g_repository and g_repositories objects. Most creation methods first check that g_client is
' connected and write any local file under the project's local path. They then register the item
' with the repository and g_client and add the result to the cached lists. The document and
' container lists are rebuilt on request through GetDocuments(True) and RefreshContainer.
' Sub-projects are found by scanning all projects for a matching ParentID, and Update, CanRemove
' and CleanLocalCopy recurse through that tree.
Imports DranoTo.KNClient


<System.CLSCompliant(True)> _
Public Class KNProject
    ''' <summary>
    ''' The constructor sets this to "KNDB0" until the Stub setter assigns the stored ID. It is the
    ''' key passed to g_client and g_repository for every project-scoped call.
    ''' </summary>
    Public ID As String
    Public CreateUserID As String
    Private m_name As String
    ''' <summary>
    ''' Nothing means not yet fetched. DisplayName fills it on demand, and setting
    ''' RepositoryReference resets it to Nothing.
    ''' </summary>
    Private m_displayName As String = Nothing
    ''' <summary>
    ''' The URL getter fetches this once and keeps it; nothing in this class resets it.
    ''' </summary>
    Private m_url As String = Nothing
    Private m_repositoryReference As String
    Private m_storageID As Integer
    Private m_folderId As Integer
    Public ParentID As String
    Public CreateTime As Long
    Private m_views As ArrayList
    ''' <summary>
    ''' Stays Nothing until GetContainers runs. AddContainer and GetContainer call GetContainers
    ''' first, so the list exists before they add to it or search it.
    ''' </summary>
    Private m_containers As ArrayList
    ''' <summary>
    ''' The constructor creates this list empty. When GetDocuments reloads, it replaces the list
    ''' with a new one, so a list returned earlier keeps the old content.
    ''' </summary>
    Private m_documents As ArrayList
    Private m_isCPM As Boolean = False
    ''' <summary>
    ''' Set by GetSystemMap and reused by GetSystemMapID, AddNode, AddLink, RemoveLink and
    ''' RemoveNode.
    ''' </summary>
    Private m_systemMap As KNDesignMap

    Public Property Name() As String
        Get
            Name = m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property
    Property Documents() As ArrayList
        Get
            Documents = m_documents
        End Get
        Set(ByVal Value As ArrayList)
            m_documents = Value
        End Set
    End Property

    Public Property RepositoryReference() As String
        Get
            RepositoryReference = m_repositoryReference
        End Get
        Set(ByVal Value As String)
            m_repositoryReference = Value
            ' Clearing the cached display name makes the next DisplayName read fetch it again for
            ' the new reference.
            m_displayName = Nothing
        End Set
    End Property
    Public Property StorageId() As Integer
        Get
            StorageId = m_storageID
        End Get
        Set(ByVal Value As Integer)
            m_storageID = Value
        End Set
    End Property
    Public Property FolderId() As Integer
        Get
            FolderId = m_folderId
        End Get
        Set(ByVal Value As Integer)
            m_folderId = Value
        End Set
    End Property
    Public ReadOnly Property DisplayName() As String
        Get
            If m_displayName Is Nothing Then
                m_displayName = g_repository.GetProjectDisplayName(Me)
            End If

            Return m_displayName
        End Get
    End Property

    Public ReadOnly Property URL() As String
        Get
            If m_url Is Nothing Then
                m_url = g_repository.GetProjectURL(Me)
            End If

            Return m_url
        End Get
    End Property

    Friend ReadOnly Property TestPath() As String
        Get
            ' Built as LocalRoot\localpath\test. For example, LocalRoot "C:\work" and local path
            ' "A\B" give "C:\work\A\B\test".
            Return g_system.LocalRoot & "\" & g_repository.GetProjectLocalPath(Me) & "\test"
        End Get
    End Property

    ''' <summary>
    ''' Converts between this project and the NorteVo.KnowledgeStore object. The mapping is not
    ''' symmetric. The getter sends RepositoryReference as displayName and a Name with control
    ''' characters stripped. The setter also copies CreateUserID and CreateTime, and assigns
    ''' RepositoryReference through the property so the cached display name is cleared.
    ''' </summary>
    Public Property Stub() As NorteVo.KnowledgeStore
        Get
            Dim l_ksr As New NorteVo.KnowledgeStore
            l_ksr.ID = ID
            l_ksr.name = StripControlChar(Me.Name)
            l_ksr.parentID = ParentID
            l_ksr.displayName = RepositoryReference
            Return l_ksr
        End Get
        Set(ByVal Value As NorteVo.KnowledgeStore)
            With Value
                ID = .ID
                Name = .name
                ParentID = .parentID
                RepositoryReference = .displayName
                CreateUserID = .createUserID
                CreateTime = .createTime
            End With
        End Set
    End Property

    ''' <summary>
    ''' Makes one upper-case GUID and uses it twice: as the component id, and with "COMP" in front
    ''' as its URL. Returns Nothing when disconnected or when g_client throws.
    ''' </summary>
    Public Function AddComponent() As KNDesignMap


        Dim l_newDoc As New KNDocument
        Dim lNewComponent As KNDesignMap = Nothing

        If g_client().IsConnected Then
            Try
                Dim gID As Guid = Guid.NewGuid()
                Dim l_uid As String = gID.ToString.ToUpper
                Dim l_dpUrl As String = "COMP" & l_uid

                lNewComponent = g_client.AddComponentMap(ID, l_dpUrl, l_uid)
            Catch eAdd As Exception
            End Try
        End If
        Return lNewComponent
    End Function


    ''' <summary>
    ''' The container is created on the server first and is only mirrored locally if a tree node
    ''' comes back. The existing list is loaded before the Add, so the new entry joins the full list
    ''' and a later GetContainers does not reload.
    ''' </summary>
    Public Function AddContainer(ByVal in_name As String) As KNContainer
        Dim l_container As KNContainer = Nothing
        If g_client.IsConnected Then
            Dim l_containerNode As KNContainerTreeNode = g_client.AddContainer(ID, in_name)
            If l_containerNode IsNot Nothing Then
                If m_containers Is Nothing Then GetContainers()

                l_container = New KNBuiltInContainer
                l_container.Name = in_name
                l_container.RootID = l_containerNode.ID
                l_container.SetProject(Me)
                m_containers.Add(l_container)
            End If
        End If
        Return l_container
    End Function

    Private Sub AddContainerToColleaction(ByVal in_Container As KNContainer)
        ' Any error from the Add is ignored, so the loops in GetContainers and RefreshContainer go
        ' on to the next entry.
        On Error Resume Next
        m_containers.Add(in_Container)
    End Sub

    ''' <summary>
    ''' Adds one plug-in container for each legacy object type whose Name contains "Container_",
    ''' built from that type's ClassName. The whole loop is inside one Try. The first failure, such
    ''' as SetupContainer returning Nothing so SetProject throws, stops the remaining types from
    ''' being added.
    ''' </summary>
    Private Sub AddCustomizedContainers()
        Dim l_containerTypes() As KNLegacyObjectType
        Dim l_container As KNContainer
        Dim I As Integer

        l_containerTypes = g_client.GetLegacyObjectTypes

        Try
            For I = 0 To UBound(l_containerTypes)
                If l_containerTypes(I).Name.IndexOf("Container_") >= 0 Then
                    l_container = SetupContainer(l_containerTypes(I).ClassName)
                    l_container.SetProject(Me)
                    m_containers.Add(l_container)
                    l_container = Nothing
                End If
            Next
        Catch eSetupContainers As Exception
            Err.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a document description, creates an empty local file and registers the document
    ''' through AddDocument. It then creates the design map on g_client, linked to the ID that
    ''' AddDocument returned, so that call must come after AddDocument.
    ''' </summary>
    Friend Function AddDesignMap(ByVal in_name As String, ByVal in_uri As String) As KNDesignMap
        Dim l_newDoc As New KNDocument
        Dim lNewMap As KNDesignMap = Nothing

        If Not g_client.IsConnected Then Return Nothing

        l_newDoc.Name = in_name
        l_newDoc.CreateTime = 0
        l_newDoc.Path = "designmap"
        l_newDoc.DocumentType = "DesignMap"
        l_newDoc.OriginalPath = g_system.LocalRoot & "\" & g_repository.GetProjectLocalPath(Me) & "\designmap"
        l_newDoc.KnowledgeStoreID = ID
        l_newDoc.OwnerID = 0
        l_newDoc.NamingScheme = "[DMP][.][0^99]"
        ' CreateText followed by Close leaves an empty file at the local path, overwriting any
        ' file already there.
        IO.File.CreateText(l_newDoc.GetLocalPath).Close()

        Dim l_newDesignMap As KNDocument = AddDocument(l_newDoc)
        If l_newDesignMap Is Nothing Then Return Nothing
        lNewMap = g_client.AddDesignMap(ID, in_name, l_newDesignMap.ID)
        ' The file is filled and committed only when the server map exists. Otherwise the
        ' registered document keeps its empty file.
        If lNewMap IsNot Nothing Then
            lNewMap.Save(l_newDoc.GetLocalPath)
            l_newDoc.CommitChange()
            lNewMap.Status = KNDesignMap.LocalStatus.Committed
        End If
        Return lNewMap
    End Function

    ''' <summary>
    ''' Follows the same steps as AddDesignMap, with four differences: the file name is made unique,
    ''' the current user owns the document, in_path can replace both the local path and the
    ''' repository reference, and exceptions are swallowed. In that last case the value lNewMap had
    ''' reached is returned.
    ''' </summary>
    Public Function AddDesignView(ByVal in_name As String, ByVal in_uri As String, Optional ByVal in_path As String = "") As KNDesignMap
        Dim l_newDoc As New KNDocument
        Dim lNewMap As KNDesignMap = Nothing

        If g_client.IsConnected Then
            Try
                ' The stored name is unique but the display name stays as given. For example,
                ' "plan.dmv" may be stored as "plan_1.dmv". The server map itself is created with
                ' in_name.
                l_newDoc.Name = GetUniqueName(in_name)
                l_newDoc.DisplayName = in_name
                l_newDoc.CreateTime = 0
                l_newDoc.Path = "designview"
                l_newDoc.DocumentType = "DesignView"
                If in_path = "" Then
                    l_newDoc.OriginalPath = g_system.LocalRoot & "\" & g_repository.GetProjectLocalPath(Me) & "\designview"
                Else
                    l_newDoc.OriginalPath = in_path
                    l_newDoc.RepositoryReference = in_path
                End If
                l_newDoc.KnowledgeStoreID = ID
                l_newDoc.OwnerID = g_currentUser.ID
                l_newDoc.NamingScheme = "[DMV][.][0^99]"
                IO.File.CreateText(l_newDoc.GetLocalPath).Close()

                Dim l_newDesignMap As KNDocument = AddDocument(l_newDoc)
                If l_newDesignMap Is Nothing Then Return Nothing

                lNewMap = g_client.AddDesignMap(ID, in_name, l_newDesignMap.ID)
                If lNewMap IsNot Nothing Then
                    lNewMap.Save(l_newDoc.GetLocalPath)
                    l_newDoc.CommitChange()
                    lNewMap.Status = KNDesignMap.LocalStatus.Committed
                End If
            Catch eAddDesignView As Exception

            End Try

        End If
        Return lNewMap
    End Function

    ''' <summary>
    ''' Loads each file in the Containers folder under GetEvsatorPath as an assembly and returns the
    ''' first instance of in_className that one of them can create. Files that fail to load are
    ''' skipped. An object of another type makes DirectCast throw, which is caught, and the search
    ''' goes on. Returns Nothing when no file matches.
    ''' </summary>
    Private Function SetupContainer(ByVal in_className As String) As KNContainer
        Dim lFileName As String
        Dim lAssembly As Reflection.Assembly

        For Each lFileName In IO.Directory.GetFiles(KNSystem.GetEvsatorPath() & "\Containers")
            Dim lOb As Object
            Try
                lAssembly = Reflection.Assembly.LoadFrom(lFileName)
                lOb = lAssembly.CreateInstance(in_className)

                If lOb IsNot Nothing Then
                    Return DirectCast(lOb, KNContainer)
                End If

            Catch eLoadAssembies As Exception
            End Try

        Next

        Return Nothing


    End Function

    ''' <summary>
    ''' Rejects names longer than 255 characters with a message; exactly 255 passes. Then it stamps
    ''' the document with this project's ID and repository reference. If in_addToRepository is True,
    ''' it stores the document in the default repository, where a non-zero return shows that
    ''' repository's error and gives Nothing. Finally it registers the document with g_client and
    ''' appends the object g_client returns to m_documents.
    ''' </summary>
    Public Function AddDocument(ByVal in_document As KNDocument, Optional ByVal in_addToRepository As Boolean = True) As KNDocument
        Dim lRepository As Repository = g_repositories.GetDefaultRepository
        Dim lKNDocument As KNDocument = Nothing
        If Not g_client.IsConnected Then Return Nothing
        If in_document.Name.Length > 255 Then
            KNMsgBox("NameTooLong")
            Return Nothing
        End If

        in_document.KnowledgeStoreID = ID
        in_document.RepositoryReference = RepositoryReference

        If in_addToRepository Then
            If lRepository.AddDocument(in_document) <> 0 Then
                Dim lRet As Integer = -1
                ShowRepositoryErrorIfExist(lRepository, lRet)
                Return Nothing
            End If
        End If
        lKNDocument = g_client.AddDocument(in_document)
        m_documents.Add(lKNDocument)
        Return lKNDocument
    End Function

    ''' <summary>
    ''' Both endpoints are looked up in g_nodeCache with both flags False. If either is missing,
    ''' nothing is sent. Otherwise the link is assigned to the system map before g_client stores it.
    ''' </summary>
    Public Function AddLink(ByVal in_link As KNLink) As KNLink
        Dim l_fromNode As KNNode
        Dim l_toNode As KNNode
        l_fromNode = g_nodeCache.GetNode(in_link.FromNodeID, False, False)
        l_toNode = g_nodeCache.GetNode(in_link.ToNodeID, False, False)

        If l_fromNode Is Nothing Or l_toNode Is Nothing Then Return Nothing

        in_link.DesignMapID = GetSystemMapID()
        Dim l_newKNLink As Boolean
        l_newKNLink = g_client.AddLinkToDB(in_link)

        Return Nothing
    End Function

    Public Function AddLocalDocument(ByVal in_path As String, ByVal in_name As String, ByVal in_user As KNUser) As KNDocument
        Dim lKNDocument As KNDocument = Nothing
        ' The local file in_path\in_name becomes a document of this project, owned by in_user.
        Dim l_newDoc As New KNDocument
        l_newDoc.Name = in_name
        ' Path and OriginalPath both hold the full combined path. For example, "C:\docs" and
        ' "a.txt" give "C:\docs\a.txt". No DocumentType or naming scheme is set here.
        l_newDoc.Path = System.IO.Path.Combine(in_path, in_name)
        l_newDoc.OriginalPath = l_newDoc.Path
        l_newDoc.OwnerID = in_user.ID
        lKNDocument = AddDocument(l_newDoc)
        Return (lKNDocument)
    End Function

    ''' <summary>
    ''' Keeps the source's ID, Name, DocumentType and OriginalPath, but places the copy in this
    ''' project under the "doc" path, owned by the current user. AddDocument then sets
    ''' KnowledgeStoreID again and adds this project's repository reference.
    ''' </summary>
    Public Function AddDocumentCopy(ByVal in_src As KNDocument) As KNDocument
        Dim l_newDoc As New KNDocument

        l_newDoc.ID = in_src.ID
        l_newDoc.CreateTime = 0
        l_newDoc.Name = in_src.Name
        l_newDoc.Path = "doc"
        l_newDoc.DocumentType = in_src.DocumentType
        l_newDoc.OriginalPath = in_src.OriginalPath
        l_newDoc.KnowledgeStoreID = ID
        l_newDoc.OwnerID = g_currentUser.ID
        l_newDoc.NamingScheme = "[MKT][.][0^99]"

        Return AddDocument(l_newDoc)
    End Function

    ''' <summary>
    ''' A node whose ID equals "KNDB0", the same initial ID the constructor gives a project, is
    ''' created anew. A node of its type is added to the system map, in_node is cloned onto that
    ''' stub and the clone's revision is stored. Any other node reuses its own Stub. Either way, the
    ''' node is attached to the system map if not already there, and the cached node is returned, so
    ''' callers should use the return value.
    ''' </summary>
    Public Function AddNode(ByVal in_node As KNNode) As KNNode
        Dim l_newNodeStub As NorteVo.DesignMapNode
        If in_node.ID = "KNDB0" Then
            l_newNodeStub = g_client.AddNode(GetSystemMapID, in_node.NodeType.ID)
            Dim newNode As KNNode = in_node.CloneWithStub(l_newNodeStub)
            l_newNodeStub = g_client.AddNodeRevision(newNode)
        Else
            l_newNodeStub = in_node.Stub
        End If

        g_client.AddNodeToDBIfNotExists(GetSystemMapID, l_newNodeStub.ID)


        Return g_nodeCache.GetNode(l_newNodeStub.ID, False, True)
    End Function

    Public Sub New()
        ID = "KNDB0"
        m_documents = New ArrayList
    End Sub

    Public Function ExistsLocally() As Boolean
        ' True only if the folder LocalRoot\localpath exists, the same base folder TestPath and
        ' AddDesignMap use.
        Return (IO.Directory.Exists(g_system.LocalRoot & "\" & g_repository.GetProjectLocalPath(Me)))
    End Function

    ''' <summary>
    ''' Returns the first container whose Name equals in_containerName, loading the list first if
    ''' needed; otherwise Nothing.
    ''' </summary>
    Public Function GetContainer(ByVal in_containerName As String) As KNContainer
        Dim lContainer As KNContainer = Nothing

        If m_containers Is Nothing Then GetContainers()

        For Each lContainer In m_containers
            If lContainer.Name = in_containerName Then Return lContainer
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The list is built only once. Entries in the root folder "/" become built-in containers, then
    ''' plug-in containers are appended. If reading the folder throws, the built-in part stays empty
    ''' but plug-in containers are still added. Later calls return the same list until
    ''' RefreshContainer.
    ''' </summary>
    Public Function GetContainers() As ArrayList
        Dim l_containerTreeNodes() As KNContainerTreeNode
        Dim l_container As KNContainer
        Dim I As Integer

        If (m_containers Is Nothing) Then
            m_containers = New ArrayList

            Try
                l_containerTreeNodes = g_client.GetFolderContent(ID, "/")
                For I = LBound(l_containerTreeNodes) To UBound(l_containerTreeNodes)
                    l_container = New KNBuiltInContainer
                    l_container.SetProject(Me)
                    l_container.Name = l_containerTreeNodes(I).Name
                    l_container.RootID = l_containerTreeNodes(I).ID
                    AddContainerToColleaction(l_container)
                Next
            Catch eGetContainers As Exception
            End Try
            AddCustomizedContainers()
        End If
        Return m_containers
    End Function

    ''' <summary>
    ''' Expects GetContainers to have run, because m_containers is not created here. The list is
    ''' rebuilt in place, so holders of the GetContainers list see the new content. GetFolderContent
    ''' runs before Clear, so if it throws, the old list is kept.
    ''' </summary>
    Public Sub RefreshContainer()

        Dim l_containerTreeNodes() As KNContainerTreeNode
        Dim l_container As KNContainer
        Dim I As Integer

        l_containerTreeNodes = g_client.GetFolderContent(ID, "/")

        m_containers.Clear()
        Try
            For I = LBound(l_containerTreeNodes) To UBound(l_containerTreeNodes)
                l_container = New KNBuiltInContainer
                l_container.SetProject(Me)
                l_container.Name = l_containerTreeNodes(I).Name
                l_container.RootID = l_containerTreeNodes(I).ID
                AddContainerToColleaction(l_container)
            Next
        Catch eGetContainers As Exception
        End Try
        AddCustomizedContainers()
    End Sub

    Public Function GetDesignMap(ByVal in_document As KNDocument) As KNDesignMap
        ' A new map is returned only when Load accepts in_document.
        Dim lDesignMap As New KNDesignMap

        If Not lDesignMap.Load(in_document) Then
            Return Nothing
        Else
            Return (lDesignMap)
        End If

    End Function

    Public Function GetDesignMapDocument(ByVal in_dm As KNDesignMap) As KNDocument
        Dim l_doc As KNDocument = Nothing
        Try
            ' The lookup uses the map's URI. A failed lookup and a document that is not a design
            ' map both give Nothing.
            l_doc = g_repository.GetDocument(in_dm.URI)
        Catch eGetDesignMapDocument As Exception
        End Try

        If l_doc IsNot Nothing AndAlso l_doc.IsDesignMap Then
            Return l_doc
        Else
            Return Nothing
        End If
    End Function


    Public Function GetDocumentByAttribute(ByVal in_attrName As String, ByVal in_attrValue As String) As KNDocument
        Dim lDocument As KNDocument = Nothing
        Try
            lDocument = GetDocByDocAttribute(in_attrName, in_attrValue)
        Catch eGetDocumentByAttribute As Exception
        End Try
        Return lDocument

    End Function

    Public Function GetAllDesignMaps() As KNDesignMap()
        ' Gathers the IDs of the sub-projects plus this project's own ID and fetches all their
        ' design maps in one g_client call.
        Dim ids As ArrayList = g_repository.GetProjectSubProjetIDs(Me)
        ids.Add(Me.ID)
        Return g_client.GetDesignMapsForProjectArray(ids)
    End Function

    Public Function GetDocByName(ByVal in_name As String) As KNDocument
        ' Name lookup goes through the display-name search in the default repository, and any
        ' exception becomes Nothing.
        Return (GetDocByDisplayName(in_name))
    End Function

    Public Function GetDocByDisplayName(ByVal in_name As String) As KNDocument
        Try
            Return (g_repositories().GetDefaultRepository.FindProjectDocumentByName(Me, in_name))

        Catch eGetDocByDisplayName As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The first pass searches the cached list. Only if that finds nothing or throws does the
    ''' second pass reload the list from the repository and search again, so documents added since
    ''' the last load are still found.
    ''' </summary>
    Private Function GetDocByDocAttribute(ByVal in_attributeName As String, ByVal in_attributrValue As String) As KNDocument

        Try
            Dim l_KDMs As ArrayList = GetDocuments(False)
            Dim l_KDM As KNDocument
            For Each l_KDM In l_KDMs
                If GetPWDocID(in_attributeName, l_KDM) = in_attributrValue Then
                    Return l_KDM
                End If
            Next
        Catch eGetDocByDocAttribute As Exception
        End Try

        Try
            Dim l_KnLitPkgs As ArrayList = GetDocuments(True)
            Dim l_KnLitPkg As KNDocument
            For Each l_KnLitPkg In l_KnLitPkgs

                If GetPWDocID(in_attributeName, l_KnLitPkg) = in_attributrValue Then
                    Return l_KnLitPkg
                End If
            Next
        Catch

        End Try
        Return (Nothing)
    End Function

    Private Function GetPWDocID(ByVal in_attrName As String, ByVal in_doc As KNDocument) As String
        ' Returns the named attribute's value, or an empty string when the document has no such
        ' attribute.
        Dim attr As KNDocumentAttribute = in_doc.GetDocumentAttribute(in_attrName)

        If attr Is Nothing Then
            Return ("")
        Else
            Return attr.Value
        End If
    End Function

    Function GetDocuments(Optional ByVal in_update As Boolean = False, Optional ByVal in_incloodeSubProjets As Boolean = False) As ArrayList
        ' Passing Nothing as the folder makes GetDocumentsForFolder load this project's own list.
        Return GetDocumentsForFolder(Nothing, in_update, in_incloodeSubProjets)
    End Function

    Public Function GetDocumentsForFolder(parentGuid As String, Optional ByVal in_update As Boolean = False, Optional ByVal in_incloodeSubProjets As Boolean = False) As ArrayList
        Dim l_project As KNProject
        ' With parentGuid set, a temporary KNProject holding only that ID is filled and its list
        ' returned, and nothing is cached here. That temporary project starts with an empty list
        ' from New, so it is filled only when in_update is True; GetUniqueName passes True.
        If parentGuid IsNot Nothing Then
            l_project = New KNProject()
            l_project.ID = parentGuid
        Else
            l_project = Me
        End If
        If l_project.Documents Is Nothing Or in_update Then
            ' The list is reset before loading, so a failure in SetProjectKDMs leaves an empty
            ' list rather than the old one.
            l_project.Documents = New ArrayList
            Try
                g_repository.SetProjectKDMs(l_project, in_incloodeSubProjets)
            Catch eGetDocuments As Exception
            End Try
        End If

        Return l_project.Documents
    End Function


    Public Function GetDesignMapsFromDB() As ArrayList
        Return Nothing
    End Function

    Friend Function GetLocalRootName() As String
        Return (g_repository.GetProjectLocalPath(Me))
    End Function

    Public Function GetSubProjects() As ArrayList
        ' Covers direct children only: each project known to g_projects whose ParentID equals this
        ' ID. Deeper levels are reached through recursion by the callers.
        GetSubProjects = New ArrayList
        Dim l_project As KNProject
        For Each l_project In g_projects().GetProjects()
            If l_project.ParentID = ID Then
                GetSubProjects.Add(l_project)
            End If
        Next
    End Function

    Public Function GetSubProject(ByVal in_name As String) As KNProject
        Dim l_knProject As KNProject = Nothing
        For Each l_project As KNProject In g_projects().GetProjects()
            ' Returns the first child with that Name, or Nothing.
            If l_project.ParentID = ID And l_project.Name = in_name Then
                l_knProject = l_project
                Exit For
            End If
        Next
        Return l_knProject
    End Function

    'Knowledgebase check should be performed outside of this function
    Public Function GetSystemMap() As KNDesignMap
        ' A Nothing result is not cached, so the next call asks g_client again.
        If (m_systemMap Is Nothing) Then
            m_systemMap = g_client.GetProjectSysMap(Me.ID)
        End If
        Return m_systemMap
    End Function

    Public Function GetSystemMapID() As String
        Dim l_map As KNDesignMap = GetSystemMap()
        ' Nothing when there is no system map, which RemoveNode compares against the node's
        ' OwnerID.
        If l_map Is Nothing Then
            Return Nothing
        Else
            Return l_map.ID
        End If
    End Function

    Private Function GetUniqueName(ByVal in_name As String) As String
        Return GetUniqueName(Nothing, in_name)
    End Function

    ''' <summary>
    ''' Splits off the text after the last dot as the extension, then tries _1, _2 and so on after
    ''' the root until no document in a freshly loaded list has that name. For example, with
    ''' "plan.dmv" and "plan_1.dmv" taken, the passes give "plan_1.dmv" and then "plan_2.dmv". A
    ''' name with no dot, such as "archive", becomes "archive_1". If an exception occurs, the last
    ''' candidate is returned.
    ''' </summary>
    Private Function GetUniqueName(ByVal parentGuid As String, ByVal in_name As String) As String
        Dim lDocList As ArrayList
        Dim l_ext As String
        Dim l_rootName As String
        Dim l_stringArr() As String = Split(in_name, ".")
        ' For "a.b.c", the extension is "c" and the root is "a.b". A trailing dot gives an empty
        ' extension, so "x." becomes "x_1".
        If UBound(l_stringArr) >= 1 Then
            l_ext = l_stringArr(UBound(l_stringArr))
            l_rootName = in_name.Substring(0, in_name.Length - l_ext.Length - 1)
        Else
            l_ext = ""
            l_rootName = in_name
        End If

        GetUniqueName = in_name 'initially set it to existing name
        Dim lLoopAgain As Boolean
        Dim l_start As Integer = 0
        lDocList = GetDocumentsForFolder(parentGuid, True, False) 'documents are updated in this method
        Try
            lLoopAgain = True 'loop again to check duplicate naming in the project when we find duplicate
            ' The counter only grows, so the loop ends at the first free suffix. Each pass rescans
            ' the whole list, because an earlier document may hold the new candidate.
            While lLoopAgain
                lLoopAgain = False
                For Each lDoc As KNDocument In lDocList
                    If lDoc.Name = GetUniqueName Then 'got duplicate, loop again by setting variable

                        lLoopAgain = True
                        Exit For
                    End If
                Next
                If lLoopAgain = True Then
                    l_start = l_start + 1
                    If l_ext = "" Then
                        GetUniqueName = l_rootName & "_" & CStr(l_start)
                    Else
                        GetUniqueName = l_rootName & "_" & CStr(l_start) & "." & l_ext
                    End If
                End If
            End While

        Catch eName As Exception
        End Try

    End Function

    Public Function IsCPM() As Boolean
        ' Decided by whether RepositoryReference contains "KN_CPM_". Throws if RepositoryReference
        ' is Nothing.
        Return (Me.RepositoryReference.IndexOf("KN_CPM_") >= 0)

    End Function

    Public ReadOnly Property Parent() As KNProject
        Get
            ' For ParentID "INI0", Nothing is returned without asking g_projects.
            If ParentID <> "INI0" Then
                Return g_projects().GetProject(ParentID)
            End If
            Return Nothing
        End Get
    End Property

    Private Sub RemoveDocumentFromList(ByVal in_id As String)
        Dim l_doc As KNDocument

        ' Only the first document with that ID is removed. Exit For must follow Remove at once,
        ' because changing an ArrayList while enumerating it makes the enumerator throw.
        For Each l_doc In m_documents
            If l_doc.ID = in_id Then
                m_documents.Remove(l_doc)
                Exit For
            End If
        Next


    End Sub


    Public Function RemoveLink(ByVal in_link As KNLink) As Boolean

        ' The link is pointed at the system map so that g_client removes it from that map.
        in_link.DesignMapID = GetSystemMapID()
        Return g_client.RemoveLinkFromDB(in_link)

    End Function


    Public Function RemoveNode(ByVal in_node As KNNode) As Boolean
        ' A node owned by the system map is deleted outright: its legacy link is broken first,
        ' then all its revisions are removed. A node owned elsewhere is only detached from the
        ' system map.
        If GetSystemMapID() = in_node.OwnerID Then
            If in_node.LegacyObject IsNot Nothing Then
                in_node.LegacyObject.BreakLink(in_node)
            End If

            Return g_client.RemoveNodeRevisionsFromDB(in_node.ID)
        Else
            Return g_client.RemoveDesignMapNodeFromDB(GetSystemMapID(), in_node.ID)
        End If
    End Function

    Public Function Update() As Integer
        Return Update(False)
    End Function
    ''' <summary>
    ''' Sub-projects are updated first, depth-first, and only this project's code is returned. A 0
    ''' from the default repository means success: the documents are reloaded and each Editor is
    ''' cleared. Any other code triggers a CloseDocuments message listing the open documents joined
    ''' by commas, for example "a.dmp,b.dmv".
    ''' </summary>
    Public Function Update(ByVal in_refreshSubProject As Boolean) As Integer
        If in_refreshSubProject Then
            Dim l_subProjects As ArrayList = GetSubProjects()
            For Each l_subProject As KNProject In l_subProjects
                l_subProject.Update(True)
            Next
        End If
        Dim l_doc As KNDocument

        Update = g_repositories().GetDefaultRepository.GetProject(Me)
        If Update = 0 Then
            GetDocuments(True)
            For Each l_doc In m_documents
                l_doc.Editor = Nothing
            Next
        Else
            Dim l_notice As String = ""

            For Each l_doc In m_documents
                If l_doc.IsOpen Then
                    If l_notice <> "" Then l_notice = l_notice & "," & l_doc.Name Else l_notice = l_doc.Name
                End If
            Next

            If l_notice <> "" Then
                KNMsgBox("CloseDocuments", l_notice)

            End If
        End If

    End Function

    Public Function Search(ByVal searchSetting As KNSearchSetting) As SearchResult
        Return Nothing
    End Function

    ''' <summary>
    ''' Stops at the first document, or sub-project checked recursively, that cannot be removed. A
    ''' project with neither returns True.
    ''' </summary>
    Public Function CanRemove() As Boolean
        For Each Doc As KNDocument In GetDocuments()
            If Not Doc.CanRemove Then Return False
        Next
        For Each lProj As KNProject In GetSubProjects()
            If Not lProj.CanRemove Then Return False
        Next
        Return True
    End Function

    Private Function GetMaxMajorRevision() As String
        Dim lDoc As KNDocument
        Dim lMax As String = "1.1"
        For Each lDoc In m_documents
            ' Val reads the leading number, so "2.3" compares as 2.3.
            If Val(lDoc.GetServerRevision) > Val(lMax) Then lMax = lDoc.GetServerRevision
        Next
        ' Returns the part before the first dot. For example, revisions "1.4" and "2.1" give "2",
        ' and with no documents the default "1.1" gives "1".
        Return lMax.Substring(0, lMax.IndexOf("."))
    End Function

    ''' <summary>
    ''' One dialog collects the comment and revision for every document, starting from the highest
    ''' current major revision; cancelling returns True with nothing checked in. Each document is
    ''' checked in on its own, and an exception counts as -1. Each failure is appended to
    ''' out_failedDocs, which must not be Nothing, and the loop goes on. The result is False if any
    ''' document failed.
    ''' </summary>
    Public Function CheckinAllDocuments(ByRef out_failedDocs As ArrayList) As Boolean
        Dim lResult As Boolean = True
        Dim lDocs As ArrayList = GetDocuments()
        Dim l_result As Integer
        Dim l_doc As KNDocument
        Dim frmCheckin As frmCheckinDocument

        frmCheckin = New frmCheckinDocument
        frmCheckin.MaxMajorRevison = GetMaxMajorRevision()
        frmCheckin.ShowDialog()
        If (frmCheckin.Canceled) Then
            frmCheckin.Dispose()
            Return (True)
        End If

        Try
            For Each l_doc In lDocs
                Try
                    l_result = l_doc.CheckIn(frmCheckin.Comment, frmCheckin.Revision, New ArrayList)
                Catch eCheckIn As Exception
                    l_result = -1
                End Try
                If l_result <> 0 Then
                    out_failedDocs.Add(l_doc)
                    lResult = False
                Else
                    l_doc.Editor = Nothing
                    If l_doc.Editor <> "" Then
                        out_failedDocs.Add(l_doc)
                        lResult = False
                    End If
                End If

                g_status.Status = GetLocalizedString("strCheckingInDoc")
            Next
        Catch e As Exception
            lResult = False
        End Try
        ' The dialog is disposed and the status text cleared after the loop, on success and on
        ' failure alike.
        frmCheckin.Dispose()
        g_status.Status = ""

        Return (lResult)
    End Function

    Public Sub CleanLocalCopy(Optional ByVal in_recursive As Boolean = False)
        ' With in_recursive True, sub-projects are cleaned first, depth-first, before this
        ' project's own directory.
        If in_recursive Then
            For Each l_project As KNProject In GetSubProjects()
                l_project.CleanLocalCopy(True)
            Next
        End If

        CleanLocalDirectory(Me)

    End Sub

    Private Function Commit() As Boolean
        Dim l_doc As KNDocument
        Dim l_docs As ArrayList
        l_docs = GetDocuments()

        Try
            ' Commits each document's local changes with the localized backup label. The first
            ' exception stops the loop, so the remaining documents are skipped.
            For Each l_doc In l_docs
                l_doc.CommitChange(GetLocalizedString("strBackupBeforeDownload"))
            Next
        Catch eCommit As Exception

        End Try


    End Function

End Class
