' Wraps a repository document on the client side. It holds the document's metadata, tracks who has
' it checked out and on which machine, and caches its local and server revisions. Check-in,
' check-out, version retrieval and commit go through the default repository from g_repositories,
' and failures are reported with ShowRepositoryErrorIfExist. The Stub property converts to and
' from the NorteVo.Document server form, including attributes. The editor, local path, project and
' revisions are fetched on first use and reused until Stub, UpdateFromServer,
' RefreshCheckoutStatus or the Set methods reset them. The companion classes model attributes,
' attribute types and history entries.
Imports System.IO
''' <summary>
''' KNDocument contains all the informations for a document
''' </summary>
<CLSCompliant(True)> Public Class KNDocument

    Public CreateTime As Long
    Public ID As String
    Private m_name As String
    Public DisplayName As String
    Public OriginalPath As String
    Public Path As String
    Public DocumentType As String
    Public KnowledgeStoreID As String
    Public NamingScheme As String
    Public OwnerID As String
    Private m_editor As String
    Private m_editorEmail As String
    Private m_status As String
    Private m_localVersion As String
    Private m_serverVersion As String
    ''' <summary>
    ''' Only set on a successful check-out, check-in or undo, and cleared again on check-in or undo;
    ''' CanCheckIn and CanModify compare it with g_system.MachineName.
    ''' </summary>
    Private m_checkOutMachine As String
    ''' <summary>
    ''' Reset at the start of every CreateTestDocument call and set only when that call succeeds.
    ''' </summary>
    Private m_testDocument As KNDocument

    Public ReadOnly Property GuidID() As System.Guid
        Get
            ' If ID is not in Guid format, for example the constructor's "KNDB0", the exception is
            ' swallowed and Nothing becomes the default value of the Guid structure.
            Try
                Return New System.Guid(Me.ID)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property


    Private m_repositoryReference As String
    Public Property RepositoryReference() As String
        Get
            Return m_repositoryReference
        End Get
        Set(ByVal Value As String)
            m_repositoryReference = Value
        End Set
    End Property

    Public Shared Function GetDocument(ByVal in_docID As String) As KNDocument
        Return g_repository.GetDocument(in_docID)
    End Function


    Private m_DocumentAttributes As New ArrayList()
    Public Property DocumentAttributes() As ArrayList
        Get
            Return m_DocumentAttributes
        End Get
        Set(ByVal Value As ArrayList)
            m_DocumentAttributes = Value
        End Set
    End Property

    ''' <summary>
    ''' Compares revisions written as "major.minor" and returns 1, -1 or 0. Example: "1.10" against
    ''' "1.9" has equal majors, then 10 &gt; 9, so the result is 1. A string with no dot after its
    ''' first character, such as "2", counts as 0.0. A Nothing string throws inside the Try and also
    ''' counts as 0.0.
    ''' </summary>
    Public Shared Function CompareRevision(ByVal in_rev As String, ByVal in_rev2 As String) As Integer
        Dim vals As String()
        Dim major1 As Integer = 0
        Dim minor1 As Integer = 0, major2 As Integer = 0, minor2 As Integer = 0
        Try
            ' Parse failures are swallowed after partial assignment, so "3.x" keeps major 3 and
            ' minor 0. Only the first two parts count, so "1.2.7" compares as 1.2.
            If in_rev.IndexOf(".") > 0 Then
                vals = in_rev.Split(CChar("."))
                major1 = Integer.Parse(vals(0))
                minor1 = Integer.Parse(vals(1))
            End If
        Catch ex As Exception

        End Try
        Try
            If in_rev2.IndexOf(".") > 0 Then
                vals = in_rev2.Split(CChar("."))
                major2 = Integer.Parse(vals(0))
                minor2 = Integer.Parse(vals(1))
            End If
        Catch ex As Exception

        End Try
        If major1 > major2 Then
            Return 1
        ElseIf major1 < major2 Then
            Return -1
        Else
            If minor1 > minor2 Then
                Return 1
            ElseIf minor1 < minor2 Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function


    Public Property Attribute() As FileAttributes
        Get
            ' Any failure, such as a missing local file, is swallowed and the getter reports 0,
            ' meaning no attribute flags. Setting a value on a missing file is silently ignored.
            Try
                Return File.GetAttributes(Me.GetLocalPath)
            Catch ex As System.Exception

            End Try
            Return 0
        End Get
        Set(ByVal Value As FileAttributes)
            Try
                File.SetAttributes(Me.GetLocalPath, Value)
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
            ' VB treats Nothing as equal to "", so the first name assigned also becomes the
            ' DisplayName until a DisplayName is set explicitly.
            If (DisplayName = "") Then
                DisplayName = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' The getter builds the server form of this document. Reading it can reach the repository,
    ''' because the Editor getter loads the edit owner when m_editor is still Nothing.
    ''' </summary>
    Friend Property Stub() As NorteVo.Document
        Get
            Dim doc As NorteVo.Document
            Dim serverDoc As New NorteVo.Document
            doc = serverDoc
            doc.createTime = CreateTime
            doc.documentType = DocumentType
            doc.ID = ID
            doc.knowledgeStoreID = KnowledgeStoreID
            ' Name, naming scheme and display name are passed through StripControlChar before
            ' sending; the other strings are copied as they are.
            doc.name = StripControlChar(Name)
            doc.namingScheme = StripControlChar(NamingScheme)
            doc.displayName = StripControlChar(DisplayName)
            doc.originalPath = Me.OriginalPath
            doc.ownerID = Me.OwnerID
            doc.path = Me.Path
            doc.editHost = CheckOutMachine
            doc.serverVersion = Me.m_serverVersion
            ' userID is set only when the editor name resolves to a known user, so an empty editor
            ' leaves it unset.
            If g_users().GetUser(Me.Editor) IsNot Nothing Then
                doc.userID = g_users().GetUser(Me.Editor).ID
            End If
            Dim docAttrs As ArrayList
            Dim attr As KNDocumentAttribute
            ' The attributes array is only assigned when the list has entries; Nothing entries are
            ' skipped.
            If m_DocumentAttributes.Count > 0 Then
                docAttrs = New ArrayList
                For Each attr In m_DocumentAttributes
                    If attr IsNot Nothing Then
                        Dim serverAttr As New NorteVo.DocumentAttribute
                        serverAttr.typeID = attr.TypeID
                        serverAttr.value = attr.Value
                        docAttrs.Add(serverAttr)
                    End If
                Next
                serverDoc.attributes = CType(docAttrs.ToArray(GetType(NorteVo.DocumentAttribute)), NorteVo.DocumentAttribute())
            End If
            Return serverDoc
        End Get
        Set(ByVal svrDoc As NorteVo.Document)
            ' A Nothing argument leaves the document unchanged. Name is assigned before
            ' DisplayName, so the server's display name replaces whatever the Name setter filled
            ' in.
            If svrDoc IsNot Nothing Then
                Dim svrdocref As NorteVo.Document
                svrdocref = svrDoc
                Me.CreateTime = svrdocref.createTime
                Me.DocumentType = svrdocref.documentType
                Me.ID = svrdocref.ID
                Me.KnowledgeStoreID = svrdocref.knowledgeStoreID
                Me.Name = svrdocref.name
                Me.NamingScheme = svrdocref.namingScheme
                Me.OriginalPath = svrdocref.originalPath
                Me.OwnerID = svrdocref.ownerID
                Me.Path = svrdocref.path
                Me.DisplayName = svrdocref.displayName
                Me.CheckOutMachine = svrdocref.editHost
                Me.SetServerVersion(svrdocref.serverVersion)
                ' Clearing the local version makes GetLocalRevision and HasNewerVersion ask the
                ' repository again.
                Me.m_localVersion = Nothing
                Dim user As KNUser = g_users().GetUserByID(svrdocref.userID)
                ' An unknown or missing userID gives an empty editor, which CanCheckOut and
                ' IsCommitted read as not checked out.
                If user IsNot Nothing Then
                    Me.m_editor = user.Name
                    Me.m_editorEmail = user.Email
                Else
                    Me.m_editor = ""
                    Me.m_editorEmail = ""
                End If
                ' The list is rebuilt rather than merged. Each TypeID assignment also resolves the
                ' attribute's Name from the system attribute types.
                m_DocumentAttributes = New ArrayList()
                If svrDoc.attributes IsNot Nothing Then
                    Dim svrAttr As NorteVo.DocumentAttribute
                    Dim attr As KNDocumentAttribute
                    For Each svrAttr In svrDoc.attributes
                        If svrAttr IsNot Nothing Then
                            attr = New KNDocumentAttribute
                            attr.TypeID = svrAttr.typeID
                            attr.Value = svrAttr.value
                            m_DocumentAttributes.Add(attr)
                        End If
                    Next
                End If
                svrdocref = Nothing
            End If
        End Set
    End Property


    Public Property EditorEmail() As String
        Get
            Return m_editorEmail
        End Get
        Set(ByVal Value As String)
            m_editorEmail = Value
        End Set
    End Property

    Public ReadOnly Property LocalVersion() As String
        Get
            Return m_localVersion
        End Get
    End Property

    Public ReadOnly Property ServerVersion() As String
        Get
            Return m_serverVersion
        End Get
    End Property

    Private m_setProject As KNProject
    ''' <summary>
    ''' The getter asks the default repository once and then returns the cached project. The setter
    ''' discards its value.
    ''' </summary>
    Public Property Project() As KNProject
        Get
            If m_setProject IsNot Nothing Then
                Return m_setProject
            Else
                Dim repos As Repository
                repos = g_repositories.GetDefaultRepository
                Me.m_setProject = repos.GetDocumentProject(Me)
                Return m_setProject
            End If
        End Get
        Set(ByVal Value As KNProject)

        End Set
    End Property

    ''' <summary>
    ''' These checks read m_editor directly rather than through Editor, so an editor that was never
    ''' loaded (Nothing) compares equal to "". Both And and Or evaluate both sides.
    ''' </summary>
    Public Function CanRemove() As Boolean
        Return (m_editor = g_currentUser.Name) Or (m_editor = "")
    End Function

    Public Function CanCheckIn() As Boolean
        Return (m_editor = g_currentUser.Name) And (m_checkOutMachine = g_system.MachineName)
    End Function

    Public Function CanCheckOut() As Boolean
        Return (m_editor = "")
    End Function

    Public Function CanModify() As Boolean
        ' Test documents can always be modified, whatever the editor or machine.
        Return ((m_editor = g_currentUser.Name) And (m_checkOutMachine = g_system.MachineName)) Or IsTestDocument
    End Function

    ''' <summary>
    ''' Does nothing for logical documents or when the current user is not the editor. Those paths,
    ''' and the open-file path, end without a Return, so VB returns the Integer default of 0.
    ''' </summary>
    Public Function CheckIn(ByVal in_comment As String, ByVal in_rev As String, ByVal out_affectedDocs As ArrayList) As Integer
        If Not IsLogical() Then
            If Me.Editor = g_currentUser.Name Then
                ' Design maps first list their checked-out documents into out_affectedDocs and
                ' commit if not already committed; only then is the document itself checked in.
                If Me.IsDesignMap Then
                    ' If is DesignMap, commit first
                    Dim designMap As New KNDesignMap
                    designMap.Load(Me)
                    designMap.GetDocumentsCheckedOut(out_affectedDocs)
                    If designMap.Status <> KNDesignMap.LocalStatus.Committed Then
                        designMap.Commit()
                    End If
                End If
                If Not Me.IsOpen Then

                    Dim localRepos As Repository = g_repositories.GetDefaultRepository
                    Dim ret As Integer = localRepos.CheckIn(Me, in_comment, in_rev)
                    ' Only a zero result clears the local check-out state; the repository error,
                    ' if any, is still shown for every result.
                    If ret = 0 Then
                        Me.m_editor = ""
                        Me.m_checkOutMachine = ""
                    End If
                    ShowRepositoryErrorIfExist(localRepos, ret)
                    Return ret
                Else
                    KNMsgBox("SaveBeforeCheckIn", MsgBoxStyle.OkOnly, Me.Name)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Linear scan that matches documents by ID.
    ''' </summary>
    Private Function IsDocumentInArray(ByVal in_id As String, ByVal in_docs As ArrayList) As Boolean
        Dim doc As KNDocument
        For Each doc In in_docs
            If (doc.ID = in_id) Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Function CheckIn(ByVal out_affectedDocs As ArrayList) As Integer
        ' A single space is passed as the default comment.
        Return Me.CheckIn(" ", "", out_affectedDocs)
    End Function
    Public Function CheckIn() As Integer
        Return CheckIn(" ", "", New ArrayList)
    End Function

    Public Function CheckIn(ByVal in_askForComment As Boolean) As Integer
        If Not Me.IsLogical Then
            If in_askForComment Then
                Dim checkinForm As New frmCheckinDocument
                Dim affectedDocs As New ArrayList

                ' Derives the highest major revision the dialog offers. For example "" gives "1",
                ' "3.2" gives "3", and "4" stays "4".
                Dim latestServerRev As String = Me.GetServerRevision
                If latestServerRev = "" Then
                    checkinForm.MaxMajorRevison = "1"
                ElseIf latestServerRev.IndexOf(".") > 0 Then
                    checkinForm.MaxMajorRevison = latestServerRev.Substring(0, latestServerRev.IndexOf("."))
                Else
                    checkinForm.MaxMajorRevison = latestServerRev
                End If

                checkinForm.ShowDialog()
                ' A cancelled dialog falls through to the Integer default of 0.
                If Not checkinForm.Canceled Then
                    Return Me.CheckIn(checkinForm.Comment, checkinForm.Revision, New ArrayList)
                End If
            Else
                Return CheckIn()
            End If
        End If

    End Function


    Public Function CheckOut() As Integer
        If Not Me.IsLogical Then
            Dim localRepos As Repository = g_repositories.GetDefaultRepository
            ' The edit owner is asked of the repository each time rather than read from the cached
            ' m_editor, so a check-out made elsewhere is seen.
            Dim editOwner As String = localRepos.GetEditOwner(Me)
            If (editOwner = "") Then
                If Not Me.IsOpen Then
                    Dim ret As Integer = localRepos.CheckOut(Me)
                    If (ret = 0) Then
                        ' If the repository reports success but the file is not on disk, the local
                        ' editor state is left unchanged.
                        If Me.ExistsLocally Then
                            ' Only set if successful AND document ready locally
                            Me.m_editor = g_currentUser.Name
                            Me.m_checkOutMachine = g_system.MachineName
                            Me.m_localVersion = Nothing
                        End If
                    End If
                    ShowRepositoryErrorIfExist(localRepos, ret)
                    Return ret
                Else
                    KNMsgBox("DocumentIsOpen", MsgBoxStyle.OkOnly, Me.Name)
                End If

            Else
                ' When the current user already holds the document, nothing is shown and the
                ' function returns 0.
                If Not editOwner = g_currentUser.Name Then
                    KNMsgBox("AlreadyCheckedOut", Me.Name)
                End If
            End If
        End If

    End Function

    Public Function UndoCheckOut() As Integer
        ' Reading Editor loads m_editor from the repository when it is still Nothing, so
        ' CanCheckIn below compares a real value.
        Dim currentEditor As String = Me.Editor
        ' Don't allow the non-checkout user to do a check in even if he is an administrator with the correct access groups
        If Me.CanCheckIn Then
            Dim localRepos As Repository = g_repositories.GetDefaultRepository
            Dim ret As Integer = localRepos.UndoCheckOut(Me)
            If (ret = 0) Then
                Me.m_editor = ""
                Me.m_checkOutMachine = ""
                Me.m_localVersion = Nothing
            End If
            ShowRepositoryErrorIfExist(localRepos, ret)
            Return ret
        End If
    End Function

    Public Sub New()
        ' A Nothing local path makes the first GetLocalPath call ask the repository.
        Me.m_localDirectory = Nothing
        ID = "KNDB0"
        NamingScheme = "[MKT][.][A^Z]"
    End Sub

    Public Function CommitChange(Optional ByVal in_comment As String = "") As Integer
        Dim ret As Integer
        Dim repos As Repository = g_repositories.GetDefaultRepository
        ret = repos.CommitChange(Me, in_comment)
        ShowRepositoryErrorIfExist(repos, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Test documents always report the current user. Otherwise the owner is fetched once and
    ''' cached; a cached "" is not fetched again, only Nothing is.
    ''' </summary>
    Public Property Editor() As String
        Get
            If Me.IsTestDocument Then
                Return g_currentUser.Name
            Else
                If m_editor Is Nothing Then
                    Dim repos As Repository = g_repositories.GetDefaultRepository
                    m_editor = repos.GetEditOwner(Me)
                End If
                Return m_editor
            End If

        End Get
        Set(ByVal Value As String)
            m_editor = Value
        End Set
    End Property

    ''' <summary>
    ''' Forces a fresh edit-owner lookup even when an editor is already cached.
    ''' </summary>
    Public Sub RefreshCheckoutStatus()
        Dim repos As Repository = g_repositories.GetDefaultRepository
        m_editor = repos.GetEditOwner(Me)
    End Sub


    ''' <summary>
    ''' Returns the raw cached value with no repository lookup, so it may be Nothing.
    ''' </summary>
    Public Function GetEditor() As String
        Return m_editor
    End Function

    Public Property CheckOutMachine() As String
        Get
            Return m_checkOutMachine
        End Get
        Set(ByVal Value As String)
            m_checkOutMachine = Value
        End Set
    End Property

    Public Function ExistsLocally() As Boolean
        Return File.Exists(GetLocalPath)
    End Function


    Public Function GetHistory() As ArrayList
        Dim ret As Integer
        Dim hist As New ArrayList
        Dim repos As Repository = g_repositories.GetDefaultRepository
        ' The list is returned even when the repository reports an error, after the error is
        ' shown.
        ret = repos.GetHistory(Me, hist)
        ShowRepositoryErrorIfExist(repos, ret)
        Return hist
    End Function

    Public Function GetLatestVersion(ByVal in_readOnly As Boolean) As Integer
        If Not Me.IsOpen Then
            Dim repos As Repository = g_repositories.GetDefaultRepository
            Dim ret As Integer = repos.GetLatestVersion(Me, in_readOnly)
            If (ret = 0) Then
                ' On success the local revision is taken to equal the cached server revision,
                ' which may itself be Nothing if it was never loaded.
                Me.m_localVersion = Me.m_serverVersion
            End If
            ShowRepositoryErrorIfExist(repos, ret)
            Return ret
        Else
            KNMsgBox("DocumentIsOpen", MsgBoxStyle.OkOnly, Me.Name)
        End If
    End Function

    Public Function GetVersion(ByVal in_version As String) As Integer
        If Not Me.IsOpen Then
            ' If the current user holds the document, they are asked to check in first. When they
            ' decline or the check-in fails, m_editor still names them and the retrieval below is
            ' skipped.
            If (m_editor = g_currentUser.Name) Then
                If (KNMsgBox("CheckinBeforGetOlderVersion", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok) Then
                    Me.CheckIn(New ArrayList)
                End If
            End If
            If (m_editor <> g_currentUser.Name) Then
                Dim repos As Repository = g_repositories.GetDefaultRepository
                Dim ret As Integer = repos.GetVersion(Me, in_version)
                If (ret = 0) Then
                    Me.m_localVersion = in_version
                End If
                ShowRepositoryErrorIfExist(repos, ret)
                Return ret
            End If
        Else
            KNMsgBox("DocumentIsOpen", MsgBoxStyle.OkOnly, Me.Name)
        End If

    End Function

    Public Function GetLegacyObjectByReference(ByVal in_ref As String) As KNLegacyObject
        GetLegacyObjectByReference = g_client.GetLegacyObjectByName(ID, in_ref)
    End Function
    Public Function GetLegacyObjects() As KNLegacyObject()
        GetLegacyObjects = g_client.GetLegacyObjectForDocument(Me.ID)
    End Function


    ''' <summary>
    ''' Holds the full local file path returned by GetLocalPath, not just a folder. It is public so
    ''' CreateTestDocument can point a test copy at its own file; UpdateFromServer clears it.
    ''' </summary>
    Public m_localDirectory As String = Nothing

    Public Function GetLocalPath() As String
        If (m_localDirectory Is Nothing) Then
            Dim repos As Repository = g_repositories.GetDefaultRepository
            m_localDirectory = repos.GetDocumentLocalPath(Me)
        End If
        Return m_localDirectory

    End Function
    ''' <summary>
    ''' Cuts at the last backslash, so "work\specs\a.doc" gives "work\specs". An empty path or one
    ''' with no backslash returns Nothing.
    ''' </summary>
    Public Function GetLocalPathWithoutName() As String
        Dim localPath As String
        localPath = Me.GetLocalPath()
        If (localPath <> "" AndAlso localPath.LastIndexOf("\") >= 0) Then
            GetLocalPathWithoutName = localPath.Substring(0, localPath.LastIndexOf("\"))
        End If
    End Function


    ''' <summary>
    ''' When no local revision is cached, the repository is called with this document and
    ''' m_localVersion is read again afterwards; ln and ls are not used. A value that is still
    ''' missing gives "".
    ''' </summary>
    Public Function GetLocalRevision() As String
        Dim ln, ls As String
        If (m_localVersion Is Nothing) Then
            g_repository.HasNewerVersion(Me, ln, ls)
        End If
        If (m_localVersion IsNot Nothing) Then
            Return m_localVersion.Trim
        Else
            Return ""
        End If
    End Function


    Public Function GetServerRevision() As String
        Dim ln, ls As String
        ' Same pattern as GetLocalRevision, for the server revision.
        If (m_serverVersion Is Nothing) Then
            g_repository.HasNewerVersion(Me, ln, ls)
        End If
        If (Not m_serverVersion Is Nothing) Then
            Return m_serverVersion.Trim
        Else
            Return ""
        End If
    End Function


    Public Function GetStatus() As String
        'Assume will make an access to the repository
        GetStatus = CStr(IIf(HasNewerVersion() = True, "OutOfDate", "UpToDate"))
    End Function

    ''' <summary>
    ''' Len treats Nothing and "" alike, so either missing revision triggers one repository query
    ''' that refreshes both values. Example: local "1.2" and server "1.3" compare to -1, so the
    ''' result is True.
    ''' </summary>
    Public Function HasNewerVersion() As Boolean
        Dim ln As String = ""
        Dim ls As String = ""

        Try
            If (Len(m_localVersion) = 0 Or Len(m_serverVersion) = 0) Then
                HasNewerVersion = g_repositories.GetDefaultRepository.HasNewerVersion(Me, ln, ls)
                m_localVersion = ln.Trim
                ' If the repository leaves ln or ls as Nothing, Trim throws and the Catch below
                ' applies.
                m_serverVersion = ls.Trim
            End If
            Return (CompareRevision(m_localVersion, m_serverVersion) < 0)
        Catch ex As Exception
            ' On any error both revisions are blanked, which forces a new query next time, and the
            ' function returns the default False.
            m_localVersion = ""
            m_serverVersion = ""
        End Try

    End Function

    Public Function IsCommitted() As Boolean
        ' Read through Editor so a not-yet-loaded owner is fetched before the comparison.
        Dim currentEditor As String = Me.Editor
        Return (currentEditor = "")
    End Function

    ''' <summary>
    ''' Documents in the root knowledge store are logical; CheckIn and CheckOut do nothing for them.
    ''' </summary>
    Public Function IsLogical() As Boolean
        Return (KnowledgeStoreID = KNProjects.RootID)
    End Function


    Public Function IsDesignMap() As Boolean
        Return (DocumentType = "DesignMap" Or DocumentType = "DesignView" Or DocumentType = "DesignComponent")
    End Function

    Public Function IsComponent() As Boolean
        Return (DocumentType = "DesignComponent")
    End Function


    ''' <summary>
    ''' Any exception while checking counts as not open.
    ''' </summary>
    Public Function IsOpen() As Boolean
        Dim ret As Boolean = False
        Try
            ret = IsFileOpen(GetLocalPath)
        Catch ex As Exception

        End Try
        Return ret
    End Function
    ''' <summary>
    ''' A utility function to checks a file stream to ensure that the file is not opened in another process. 
    ''' </summary>
    ''' <param name="in_str">The path to the file is to be checked</param>
    ''' <returns>True if file is locked by other process.</returns>
    ''' <remarks>This function opens a FileStream on the file to check for lock.</remarks>
    Private Function IsFileOpen(ByVal in_str As String) As Boolean
        ' Opening with FileShare.None succeeds only when no other handle is open. Success means
        ' not open; failure means open, unless the file is read-only. A missing file is reported
        ' as not open.
        Dim f As FileStream
        Dim fileExists As Boolean = True
        Try
            If Not (System.IO.File.Exists(in_str)) Then
                Return False
            End If
            f = New System.IO.FileStream(in_str, FileMode.Open, FileAccess.Read, FileShare.None)
            fileExists = False
        Catch ex As Exception
            ' If GetAttributes itself throws here, the exception leaves this function and IsOpen
            ' turns it into False.
            If (File.GetAttributes(in_str) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                fileExists = False
            End If
        Finally
            If Not f Is Nothing Then
                f.Close()
            End If
        End Try
        Return (fileExists)
    End Function

    Public Sub SetNamingScheme(ByVal in_scheme As String)
        Me.NamingScheme = in_scheme
        ' The local value is changed before the server call, so a failing call still leaves the
        ' new scheme locally.
        g_client.SetNamingScheme(Me.ID, in_scheme)
    End Sub


    Public Sub SetLocalVersion(ByVal in_local As String)
        ' Nothing makes GetLocalRevision query again; HasNewerVersion also re-queries on "".
        m_localVersion = in_local
    End Sub


    Public Sub SetServerVersion(ByVal in_server As String)
        m_serverVersion = in_server
    End Sub


    Public Function InRepository() As Boolean
        'Assume will make an access to the repository
        Return g_repositories.GetDefaultRepository.IsDocumentInServer(Me)
    End Function

    Public Function GetDocumentAttribute(ByVal in_Typename As String) As KNDocumentAttribute
        ' The type name is resolved to an ID through the first type with that name. An unknown
        ' name, or a document with no attribute of that type, gives Nothing.
        For Each attrType As KNDocumentAttributeType In g_documentAttrTypes
            If attrType.Name = in_Typename Then
                For Each attr As KNDocumentAttribute In Me.m_DocumentAttributes
                    If attr.TypeID = attrType.ID Then
                        Return attr
                    End If
                Next
                Return Nothing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a DesignTest copy with the same ID and a key-prefixed name, so key "T1" and name
    ''' "spec.doc" give "T1.spec.doc". The copy shares this document's attribute ArrayList, so
    ''' changes to one list show in both.
    ''' </summary>
    Friend Function CreateTestDocument(ByVal in_testKey As String) As KNDocument
        Dim knd As KNDocument
        knd = New KNDocument
        Me.m_testDocument = Nothing
        knd.ID = Me.ID
        knd.Name = in_testKey & "." & Me.Name ' Making sure its unique locally.
        knd.OwnerID = Me.OwnerID
        knd.CreateTime = Me.CreateTime
        knd.Path = "\test"
        knd.DocumentType = "DesignTest"
        knd.OriginalPath = ""
        knd.KnowledgeStoreID = Me.KnowledgeStoreID
        knd.NamingScheme = Me.NamingScheme
        knd.DocumentAttributes = Me.DocumentAttributes
        Try
            ' The test folder is "test" plus the key, placed beside the copy's own
            ' repository-resolved path.
            Dim testDirPath As String = knd.GetLocalPathWithoutName
            testDirPath = testDirPath & "\test" & in_testKey
            If Not Directory.Exists(testDirPath) Then
                Directory.CreateDirectory(testDirPath)
            End If
            Dim out_path = testDirPath & "\" & knd.Name
            ' An existing file is reused; only a missing one is fetched from the repository.
            If (Not File.Exists(out_path)) Then
                ' Place a copy of the document in the test directory.
                out_path = g_repository.GiveOutDocument(knd, testDirPath, knd.Name)
            End If
            If (out_path Is Nothing) Then
                Return Nothing
            End If
            ' Setting the cached path points the copy's GetLocalPath, IsOpen and ExistsLocally at
            ' the test file without another repository lookup.
            knd.m_localDirectory = out_path
        Catch ex As Exception
            ' Any failure returns Nothing and leaves m_testDocument cleared.
            Return Nothing
        End Try

        Me.m_testDocument = knd
        Return knd
    End Function
    ''' <summary>
    ''' Rebuilds the test document's metadata only: no file is placed, attributes are not copied,
    ''' and the local path is left to the repository lookup.
    ''' </summary>
    Friend Function RecreateTestDocument(ByVal in_name As String, ByVal in_storeID As String) As KNDocument
        Dim knd As New KNDocument
        knd.ID = Me.ID
        knd.Name = in_name ' Making sure its unique locally.
        knd.OwnerID = Me.OwnerID
        knd.CreateTime = Me.CreateTime
        knd.Path = "\test"
        knd.DocumentType = "DesignTest"
        knd.OriginalPath = ""
        knd.KnowledgeStoreID = Me.KnowledgeStoreID
        knd.NamingScheme = Me.NamingScheme
        Return knd
    End Function

    Public ReadOnly Property IsTestDocument() As Boolean
        Get
            ' Both test-document factories set this type, which CanModify and Editor treat
            ' specially.
            Return (Me.DocumentType = "DesignTest")
        End Get
    End Property


    Public ReadOnly Property Owner() As String
        Get
            Dim ownerName As String
            ' Returns Nothing when the owner ID does not match a known user.
            Dim u As KNUser = g_users.GetUserByID(Me.OwnerID)
            If (Not u Is Nothing) Then
                ownerName = u.Name
            End If
            Return ownerName
        End Get
    End Property

    Public Sub UpdateFromServer()
        ' Fetches a fresh copy and round-trips it through Stub, so fields, editor, attributes and
        ' server version are replaced and the local revision is cleared.
        Dim doc As KNDocument = KNDocument.GetDocument(Me.ID)
        If doc IsNot Nothing Then
            Me.Stub = doc.Stub
            ' The server path may have changed, so the cached local path is dropped and resolved
            ' again on next use.
            m_localDirectory = Nothing
        End If
    End Sub
    Public Function SetCreateTime(ByVal createTimeString As String) As Boolean
        Dim created As Date
        ' On an unparsable string CreateTime is left unchanged and False is returned.
        If Date.TryParse(createTimeString, created) Then
            Me.CreateTime = KNTime.GetSecondsFromTime(created)
            Return True
        Else
            Return False
        End If
    End Function
End Class

Public Class KNDocumentAttribute

    Public Sub New()
    End Sub
    Private m_ID As String
    Public Property ID() As String
        Get
            Return m_ID
        End Get
        Set(ByVal Value As String)
            m_ID = Value
        End Set
    End Property

    Private m_Name As String
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal Value As String)
            m_Name = Value
        End Set
    End Property

    Private m_TypeID As String
    Public Property TypeID() As String
        Get
            Return m_TypeID
        End Get
        Set(ByVal Value As String)
            ' Also fills Name from the first system attribute type with this ID; an unknown ID
            ' keeps the previous Name.
            m_TypeID = Value
            Dim docAttrTypes As ArrayList = KNSystem.GetDocumentAttributeTypes
            Dim attrType As KNDocumentAttributeType
            For Each attrType In docAttrTypes
                If attrType.ID = m_TypeID Then
                    m_Name = attrType.Name
                    Exit Property
                End If
            Next
        End Set
    End Property

    Private m_Value As String
    Public Property Value() As String
        Get
            Return m_Value
        End Get
        Set(ByVal Value As String)
            m_Value = Value
        End Set
    End Property
    ''' <summary>
    ''' Server form carrying only value and type ID; ID and Name are not sent.
    ''' </summary>
    Public Function Stub() As NorteVo.DocumentAttribute
        Dim attrType As New NorteVo.DocumentAttribute
        attrType.value = Me.Value
        attrType.typeID = Me.TypeID
        Return attrType
    End Function
    Public Function Clone() As KNDocumentAttribute
        Dim attr As New KNDocumentAttribute
        attr.Value = Me.Value
        ' TypeID is set before Name so the copied Name replaces the one looked up by the TypeID
        ' setter.
        attr.TypeID = Me.TypeID
        attr.ID = Me.ID
        attr.Name = Me.Name
        Clone = attr
    End Function
End Class

Public Class KNDocumentAttributeType
    Public Name As String
    Public ID As String
    Public Description As String

    ''' <summary>
    ''' Converts to and from the server attribute-type form, copying name, ID and description.
    ''' </summary>
    Public Property stub() As NorteVo.DocumentAttributeType
        Get
            Dim attrType As New NorteVo.DocumentAttributeType
            attrType.description = Description
            attrType.ID = ID
            attrType.name = Name
            Return attrType
        End Get
        Set(ByVal attrType As NorteVo.DocumentAttributeType)
            Dim at As NorteVo.DocumentAttributeType
            at = attrType
            Me.Description = at.description
            Me.ID = at.ID
            Me.Name = at.name
            at = Nothing
        End Set
    End Property
    ''' <summary>
    ''' Returns Name, so the type shows its name wherever it is converted to text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function
End Class

''' <summary>
''' Plain record of one revision entry: revision label, date, author and comment.
''' </summary>
Public Class KNDocumentHistory
    Public Revision As String
    Public RevDate As Date
    Public Author As String
    Public Comment As String
End Class
