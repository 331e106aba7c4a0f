' Declares two contracts for a document repository backend. Repository covers login, projects and
' folders, adding, checking in and out and versioning documents, local copies, users, search,
' opening by moniker, and export and import. RepositoryDoc is one item's view: its ID, folder,
' names and paths, referenced items, relations XML, and menu and icons. Most Repository operations
' return an Integer status, and several pass results back in caller-supplied ArrayList or
' SortedList arguments. Text for a failure comes from GetLastError or, for export and import, from
' GetLastImpExpError.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

''' <summary>
''' Integer results are status codes whose meaning is left to each implementer; GetLastError
''' supplies the message.
''' </summary>
Public Interface Repository
    Function AddDocument(ByVal in_doc As KNDocument) As Integer
    Function CheckIn(ByVal in_doc As KNDocument, ByVal in_comment As String, ByVal in_rev As String) As Integer
    ''' <summary>
    ''' The history entries are added to the caller's list, and the Integer is a status.
    ''' </summary>
    Function GetHistory(ByVal in_doc As KNDocument, ByVal out_history As ArrayList) As Integer
    Function CheckOut(ByVal in_doc As KNDocument) As Integer
    Function UndoCheckOut(ByVal in_doc As KNDocument) As Integer
    Function CommitChange(ByVal in_doc As KNDocument, ByVal in_comment As String) As Integer
    Function CreateProject(ByVal in_project As KNProject) As Integer
    Function ExistLocally(ByVal in_document As KNDocument) As Boolean
    Function FindLocalDocument(ByVal in_path As String, ByVal in_name As String) As KNDocument
    ''' <summary>
    ''' Like FindLocalDocument but also takes whether write access is required.
    ''' </summary>
    Function FindLocalDocument2(ByVal in_path As String, ByVal in_name As String, ByVal writeAccessRequired As Boolean) As KNDocument
    ''' <summary>
    ''' Out-of-date documents for the project are added to out_docs.
    ''' </summary>
    Function GetAllOutOfDateDocument(ByVal in_project As KNProject, ByVal out_docs As ArrayList) As Integer
    Function GetDocumentLocalPath(ByVal in_doc As KNDocument) As String
    Function GetEditOwner(ByVal in_doc As KNDocument) As String
    Function GetLastError() As String
    Function GetLatestVersion(ByVal in_doc As KNDocument, ByVal in_readOnly As Boolean) As Integer
    Function GetVersion(ByVal in_doc As KNDocument, ByVal in_version As String) As Integer
    Function GetProject(ByVal in_project As KNProject) As Integer
    Function GetProjectLocalPath(ByVal in_project As KNProject) As String
    ''' <summary>
    ''' Returns whether the server holds a newer version and hands back both version strings through
    ''' ByRef.
    ''' </summary>
    Function HasNewerVersion(ByVal in_doc As KNDocument, ByRef out_localVersion As String, ByRef out_serverVersion As String) As Boolean
    ''' <summary>
    ''' Configuration arrives as a list of name-value pairs before other calls are made.
    ''' </summary>
    Sub Initialize(ByVal in_nameValuePairs As ArrayList)
    Function IsDocumentInServer(ByVal in_doc As KNDocument) As Boolean
    Function Login(ByVal in_user As KNUser, ByVal in_password As String) As Integer
    Function Logout() As Integer
    Function RemoveDocument(ByVal in_doc As KNDocument) As Integer
    Function RemoveProject(ByVal in_project As KNProject) As Integer
    Function RenameDocument(ByVal in_doc As KNDocument, ByVal in_newName As String) As Integer
    Function GetProjectDisplayName(ByVal in_project As KNProject) As String
    Function RepositoryDocFromKNDocument(ByVal in_doc As KNDocument) As RepositoryDoc
    Function ShowSelectProjectDialog(ByVal in_allowCreate As Boolean, ByVal in_project As KNProject) As KNProject
    Function GetDocumentProject(ByVal in_document As KNDocument) As KNProject
    ''' <summary>
    ''' Returns the drag-and-drop item count and reports through ByRef whether a KDM is among the
    ''' items.
    ''' </summary>
    Function GetDragNDropItemCount(ByRef out_containsKDM As Boolean) As Integer
    Function GetDocument(ByVal in_docID As String) As KNDocument
    Function GetDocumentForLegacyObj(ByVal in_docID As String) As KNDocument
    Function FindProjectDocumentByName(ByVal in_project As KNProject, ByVal in_name As String) As KNDocument
    Function FindProjectSubFolderByName(ByVal in_project As KNProject, ByVal in_name As String) As KNProject
    ''' <summary>
    ''' Takes a start and last project ID and returns the projects as an array.
    ''' </summary>
    Function FindProjectChain(ByVal startProjectId As Integer, ByVal lastProjectId As Integer) As KNProject()
    Sub SetProjectKDMs(ByVal in_project As KNProject, ByVal in_incloodeSubProjets As Boolean)
    Function GetProjectRootID(ByVal in_project As KNProject) As String
    Function OpenObject(ByVal in_doc As KNDocument, ByVal in_readOnly As Boolean) As Boolean
    Function GiveOutDocument(ByVal in_doc As KNDocument, ByVal in_dir As String, ByVal in_fileName As String) As String
    ''' <summary>
    ''' Matches are placed in the caller's SortedList, and the Boolean reports the outcome.
    ''' </summary>
    Function SearchDocumentsInDesignMap(ByVal in_designMap As KNDesignMap, ByVal out_blockList As SortedList) As Boolean
    Sub DisplayDocumentsInSerachResults(ByVal in_selection As ArrayList, ByVal in_newWindow As Boolean)
    Function GetCurrentUser() As KNUser
    Function GetUserById(ByVal in_userId As String) As KNUser
    Function GetUserByName(ByVal in_userName As String) As KNUser
    Function GetProjectByID(ByVal in_projectID As String) As KNProject
    Function GetProjectSubProjetIDs(ByVal in_project As KNProject) As ArrayList
    Function IsDocCheckedOutToMe(ByVal in_doc As KNDocument) As Boolean
    Function GetODMAId(ByVal in_doc As KNDocument) As String
    Function GetProjectURL(ByVal in_project As KNProject) As String
    Sub OpenDesignMapByMoniker(ByVal in_designMapId As String, ByVal in_selNodeId As String)
    Function ImportDocumentFromFile(ByVal in_pwProjId As Integer, ByVal in_fileName As String) As Integer
    Sub RegisterRepositorySpecTypes()
    Function GetFolder(guid As String) As KNProject
    ''' <summary>
    ''' Writes the given documents and extra folders, under the root project ID, to the export file.
    ''' </summary>
    Function DoExport(in_repositoryDocs As IEnumerable, in_aditionalFolders As IEnumerable, in_rootProjectId As Integer, in_strExportFile As String) As Boolean
    Function DoImport(importFile As String, projectId As Integer, storageId As Integer, importDocuments As Boolean) As Boolean
    ''' <summary>
    ''' Error text for DoExport and DoImport, kept apart from GetLastError.
    ''' </summary>
    Function GetLastImpExpError() As String
End Interface

''' <summary>
''' ID is a string, while FolderID is an Integer.
''' </summary>
Public Interface RepositoryDoc
    ReadOnly Property ID As String
    ReadOnly Property FolderID As Integer
    ReadOnly Property Name As String
    ReadOnly Property NamePath As String
    ReadOnly Property FolderPath As String
    ReadOnly Property ReferencedRepositoryDocs As ArrayList
    ReadOnly Property RelationsXml As String
    ''' <summary>
    ''' Replaces the relations using new XML and a sorted string-to-string ID map.
    ''' </summary>
    Sub UpdateRelations(ByVal relationsXml As String, ByVal idMap As SortedDictionary(Of String, String))
    Sub ExtendMenu(ByVal in_menu As ContextMenuStrip)
    Function GetObjStateIcon(ByVal in_iconType As String) As Drawing.Image
    Function GetObjIcon(ByVal in_iconType As String) As Drawing.Image
End Interface
