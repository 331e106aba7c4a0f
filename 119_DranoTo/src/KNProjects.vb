''' <summary>
''' Keeps a list of knowledge-store projects read from the connected client and answers lookups for
''' projects, documents and design maps, mostly by delegating to the global client and repository
''' objects. Refresh rebuilds the list; the constructor calls it once, and callers may call it again
''' later. FindLocalDocument maps a path ending in "\test" onto its sibling "\doc" folder, looks the
''' document up there, then recreates it as a test document. OnResetKNSAS takes a KNUploadSummary,
''' filled from server sync data through its Stub setter, cleans the root project's local copy and
''' deletes the folders named by the summary's project ID pairs, but only inside the local root.
''' </summary>
Public Class KNProjects
    Private m_projects As ArrayList 'of KNProject

    Sub New()
        Me.Refresh()
    End Sub
    Public Sub Refresh()
        ' The list is replaced before the connection check, so while disconnected GetProjects
        ' returns an empty list rather than a stale one.
        m_projects = New ArrayList
        If Not g_client().IsConnected Then Return

        Dim stores As KNProject() = g_client().GetKnowledgeStores()

        If Not stores Is Nothing Then
            Dim i As Integer
            For i = LBound(stores) To UBound(stores)
                ' A store is skipped only when its reference starts with "KN_CPM_"; "X_KN_CPM_1"
                ' gives index 2 and is kept.
                If stores(i).RepositoryReference.IndexOf("KN_CPM_") <> 0 Then
                    m_projects.Add(stores(i))
                End If
            Next
        End If
    End Sub

    'public 
    Public Event ProjectRemoved(ByVal proj As KNProject)
    ''' <summary>
    ''' Returns the internal list itself, so changes made by the caller change this object's state.
    ''' </summary>
    Public Function GetProjects() As ArrayList
        Return m_projects
    End Function

    Public Shared ReadOnly Property RootID() As String
        Get
            Return "INI0"
        End Get
    End Property
    Public Function FindLocalDocument(ByVal in_path As String, ByVal in_name As String, ByVal in_writeAccessRequired As Boolean) As KNDocument
        Dim path As String = in_path
        Dim name As String = in_name
        Dim ut As Boolean = False
        Dim result As KNDocument
        ' IndexOf finds the first "\test", so "C:\p\test" (length 9, index 4) qualifies, but
        ' "C:\test\x\test" does not because its first match is not at the tail.
        If (in_path.IndexOf("\test") = in_path.Length - 5) And in_path.Length > 5 Then
            ' "C:\p\test" becomes "C:\p\doc".
            path = in_path.Substring(0, in_path.Length - 5) & "\doc"
            Dim test_key As String = Me.TestKey(in_name)
            ' The two extra characters are the leading "$" and the dot after the key: "$1.2.foo"
            ' has key "1.2" (length 3), and Substring(5) gives "foo".
            If test_key <> "" AndAlso test_key.Length + 2 <= in_name.Length Then
                name = in_name.Substring(test_key.Length + 2)
            End If
            ut = True
        End If
        ' The lookup uses the rewritten folder and stripped name, while the original name goes to
        ' RecreateTestDocument.
        Dim docRes As KNDocument = g_repository.FindLocalDocument2(path, name, in_writeAccessRequired)
        If Not ut Then
            result = docRes
        Else
            If Not docRes Is Nothing Then
                ' The test document is rebuilt under the found document's project with the
                ' unstripped name.
                result = docRes.RecreateTestDocument(in_name, docRes.Project.ID)
            Else
                result = Nothing
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Returns "ver.dver" only when the name starts with "$" and has at least three dot-separated
    ''' parts after it, the first two numeric; "$1.2" gives "" because there is no third part.
    ''' </summary>
    Private Function TestKey(ByVal in_name As String) As String
        Dim res As String = ""
        Dim ver_part As String = ""
        Dim dver_part As String = ""
        If in_name.Chars(0) = "$" Then
            Dim ar() As String = in_name.Substring(1).Split(".")
            If ar.Length > 2 Then
                If IsNumeric(ar(0)) Then
                    ver_part = ar(0)
                End If
                If IsNumeric(ar(1)) Then
                    dver_part = ar(1)
                End If
            End If
        End If
        If dver_part <> "" And ver_part <> "" Then
            res = ver_part & "." & dver_part
        Else
            res = ""
        End If
        Return res
    End Function

    'this call has nothing to do with local projects
    Public Function AddLogicalDocument(ByVal in_name As String, Optional ByVal in_displayName As String = "") As KNDocument
        ' The document is created under the root store ID with "Logical" as both path and original
        ' path, and the client's AddDocument result is returned.
        Dim doc As New KNDocument
        doc.KnowledgeStoreID = KNProjects.RootID
        doc.Name = in_name
        doc.OriginalPath = "Logical"
        If in_displayName <> "" Then
            doc.DisplayName = in_displayName
        Else
            doc.DisplayName = doc.Name
        End If
        doc.OwnerID = g_currentUser.ID
        doc.Path = "Logical"
        Return g_client().AddDocument(doc)
    End Function
    Private Sub RemoveFromList(ByVal in_id As String)
        Dim proj As KNProject
        ' Removing from an ArrayList while enumerating it invalidates the enumerator, so the loop
        ' exits right after the first removal, and only the first matching ID is removed.
        For Each proj In m_projects
            If proj.ID = in_id Then
                m_projects.Remove(proj)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns Nothing when disconnected or when no design map has that ID; otherwise it returns
    ''' the repository document at the map's URI.
    ''' </summary>
    Public Function GetDesignMapDocument(ByVal in_designMapID As String) As KNDocument
        Dim doc As KNDocument = Nothing
        If g_client.IsConnected Then
            Dim mi As KNDesignMap = g_client.GetDesignMapByID(in_designMapID)
            If Not mi Is Nothing Then
                doc = g_repository.GetDocument(mi.URI)
            Else
                doc = Nothing
            End If
        End If
        Return doc
    End Function
    Public Shared Function GetDesignMapInfo(ByVal in_designMapID As String) As KNDesignMap
        Dim res As KNDesignMap
        ' Stays Nothing when the client is disconnected.
        If g_client.IsConnected Then
            res = g_client.GetDesignMapByID(in_designMapID)
        End If
        Return res
    End Function

    Public Function GetProject(ByVal in_storeID As String) As KNProject
        ' The store ID is upper-cased before the repository is queried.
        Dim newP As KNProject = g_repository.GetProjectByID(in_storeID.ToUpper)
        If newP Is Nothing Then
            Return Nothing
        End If
        Return newP
    End Function
    ''' <summary>
    ''' Appends "_1", "_2", … to the original name until no project with the same parent has that
    ''' display name: with "Plan" and "Plan_1" present under the parent, the result is "Plan_2".
    ''' </summary>
    Private Function GetUniqueName(ByVal in_parentID As String, ByVal in_name As String) As String
        Dim uname As String = in_name
        Try
            Dim check_more As Boolean = True
            Dim n As Integer = 0
            Do While (check_more)
                check_more = False
                Dim proj As KNProject
                For Each proj In m_projects
                    If proj.DisplayName = uname And proj.ParentID = in_parentID Then
                        check_more = True
                        Exit For
                    End If
                Next
                If check_more Then
                    n = n + 1
                    uname = in_name & "_" & CStr(n)
                End If
            Loop
        Catch ex As System.Exception

        End Try
        Return uname
    End Function
    Friend Function OnResetKNSAS(ByVal in_upload As KNUploadSummary) As Boolean
        ' The project is found by the summary's root ID; the method returns True in every case
        ' that completes.
        Dim proj As KNProject = Me.GetProject(in_upload.Root)
        'delete all local files on the local machine
        proj.CleanLocalCopy(False)
        proj.Update(True)
        'and delete the folders that got unloaded
        Dim nc As KNNameValue
        ' The folder name is Value when it is not empty, otherwise Name: pair ("A","B") gives
        ' LocalRoot\B. When both are empty, the path stays the root itself, and the root is
        ' skipped below.
        For Each nc In in_upload.NewProjectIDPair
            Dim pf As String = g_system.LocalRoot
            If nc.Name <> "" Then
                pf = g_system.LocalRoot & "\" & nc.Name
            End If
            If nc.Value <> "" Then
                pf = g_system.LocalRoot & "\" & nc.Value
            End If
            If pf <> g_system.LocalRoot Then
                ' Deletion errors are swallowed so the remaining folders are still handled.
                Try
                    If IsBelowLocalRoot(pf) Then
                        System.IO.Directory.Delete(pf, True)
                    End If
                Catch ex As System.Exception
                End Try
            End If
        Next
        Return True
    End Function
    Private Function IsBelowLocalRoot(ByVal in_path As String) As Boolean
        ' Both paths are normalised and trimmed, and the root gets exactly one "\", so "C:\rootX"
        ' does not match root "C:\root", and the root itself is too short to match. The comparison
        ' ignores case.
        Dim root As String = System.IO.Path.GetFullPath(g_system.LocalRoot).TrimEnd("\"c, "/"c) & "\"
        Dim full As String = System.IO.Path.GetFullPath(in_path).TrimEnd("\"c, "/"c)
        Return full.Length >= root.Length AndAlso full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
Public Class KNUploadSummary
    ''' <summary>
    ''' The four lists stay Nothing until Stub is set, and For Each over Nothing throws, so Stub
    ''' must be set before any ID query.
    ''' </summary>
    Private m_newProjectIDs As ArrayList 'of pairs KNNameValue
    Private m_newDocumentIDs As ArrayList  ' of KNNameValue
    Private m_newNodeIDs As ArrayList
    Private m_newMapIDs As ArrayList
    Private m_rootID As String
    Private m_message As String
    Private m_status As Integer
    Public Sub New()
    End Sub
    Public ReadOnly Property Root() As String
        Get
            Return m_rootID
        End Get
    End Property
    Public ReadOnly Property NewProjectIDPair() As ArrayList
        Get
            Return m_newProjectIDs
        End Get
    End Property
    ''' <summary>
    ''' Each old/new ID array becomes a list of KNNameValue with Name holding the old ID and Value
    ''' the new one.
    ''' </summary>
    Public WriteOnly Property Stub() As DranoTo.NorteVo.SASSyncData
        Set(ByVal Value As DranoTo.NorteVo.SASSyncData)
            With Value
                m_newDocumentIDs = GetDocumentIDs(.documentIDs)
                ' The store ID pairs become the project list that OnResetKNSAS reads.
                m_newProjectIDs = GetDocumentIDs(.ksIDs)
                m_newNodeIDs = GetDocumentIDs(.nodeIDs)
                m_newMapIDs = GetDocumentIDs(.mapIDs)
                m_rootID = .topLevelKSID
                m_message = .message
                m_status = .status
            End With
        End Set
    End Property
    ''' <summary>
    ''' The IsNew queries match an ID on either side of a pair, old or new.
    ''' </summary>
    Public Function IsNewNode(ByVal in_ID As String) As Boolean
        Return IsNewID(in_ID, m_newNodeIDs)
    End Function
    Public Function GetNewNodeID(ByVal in_ID As String) As String
        Return GetNewID(in_ID, m_newNodeIDs)
    End Function
    Public Function IsNewDesignMap(ByVal in_ID As String) As Boolean
        Return IsNewID(in_ID, m_newMapIDs)
    End Function
    Public Function GetNewMapID(ByVal in_ID As String) As String
        Return GetNewID(in_ID, m_newMapIDs)
    End Function
    Public Function IsNewDocument(ByVal in_ID As String) As Boolean
        Return IsNewID(in_ID, m_newDocumentIDs)
    End Function
    Public Function IsNewProject(ByVal in_ID As String) As Boolean
        Return IsNewID(in_ID, m_newProjectIDs)
    End Function
    Public Function GetProjectPairedID(ByVal in_ID As String) As String
        Return Me.GetPairedID(in_ID, m_newProjectIDs)
    End Function
    Public ReadOnly Property Status() As Integer
        Get
            Return m_status
        End Get
    End Property
    Public ReadOnly Property Message() As String
        Get
            Return m_message
        End Get
    End Property
    Public Function IsProjectUploaded(ByVal in_project As KNProject) As Boolean
        ' Compares the project's root ID in the repository with the uploaded root; a project with
        ' no root ID gives False.
        Dim proj_root As String = g_repository.GetProjectRootID(in_project)
        If proj_root Is Nothing Then
            Return False
        End If
        Return proj_root = m_rootID
    End Function
    ''' <summary>
    ''' Gives the new ID whether the old or the new ID is passed, and "" when neither matches.
    ''' </summary>
    Private Function GetNewID(ByVal in_ID As String, ByVal in_arr As ArrayList) As String
        Dim nv As KNNameValue
        For Each nv In in_arr
            If nv.Name = in_ID Or nv.Value = in_ID Then
                Return nv.Value
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Gives the other side of the pair: for pair (A,B), A gives B and B gives A.
    ''' </summary>
    Private Function GetPairedID(ByVal in_ID As String, ByVal in_arr As ArrayList) As String
        Dim nv As KNNameValue
        For Each nv In in_arr
            If nv.Name = in_ID Then
                Return nv.Value
            End If
            If nv.Value = in_ID Then
                Return nv.Name
            End If
        Next
        Return ""
    End Function
    Private Function IsNewID(ByVal in_ID As String, ByVal in_arr As ArrayList) As Boolean
        Dim nv As KNNameValue
        For Each nv In in_arr
            If nv.Value = in_ID Or nv.Name = in_ID Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Used for all four ID arrays, not only documents.
    ''' </summary>
    Private Function GetDocumentIDs(ByVal documentIDs() As NorteVo.OldIDNewID) As ArrayList
        Dim res As New ArrayList
        Dim v As NorteVo.OldIDNewID
        For Each v In documentIDs
            Dim nv As New KNNameValue
            nv.Name = v.oldID
            nv.Value = v.newID
            res.Add(nv)
        Next
        Return res
    End Function
End Class
