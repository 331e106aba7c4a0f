' Binds one active document to its record in the knowledge store for an add-in, then creates,
' refreshes and commits the nodes linked to it through an application linker that is looked up by
' name. The document is set by a constructor or a SetActiveDocument overload. Most public methods
' then call HasLogIn, which sets up the repository user and client connection when needed and
' reloads the shared node cache. RefreshKNNodes rebuilds m_nodes from the document's legacy
' objects. CommitChange and EIMViewer read that list, and CreateBlock appends to it. Setting a
' document by path resets the cached project, container, folder, node type and invalid-link list.
Imports DranoTo
Imports System.Resources
Imports System.Runtime.InteropServices

<ComClass()>
Public Class KNAddinDocument
    Implements IDisposable

    Private m_currentPath As String
    Private m_currentName As String
    Private m_currentUser As DranoTo.KNUser
    Private m_currentEditor As String
    Private m_currentKNDoc As DranoTo.KNDocument
    ''' <summary>
    ''' Holds at most one node per legacy object reference, taken from the shared node cache.
    ''' RefreshKNNodes clears and refills it, and CreateBlock appends the node it creates.
    ''' </summary>
    Private m_nodes As ArrayList 'arraylist of KNNodes
    Private m_currentProject As DranoTo.KNProject
    Private m_currentFolderTreeNode As DranoTo.KNContainerTreeNode
    Private m_currentContainer As DranoTo.KNContainer
    ''' <summary>
    ''' Folder path text returned by the container dialogue; CurrentContainerPath appends it to the
    ''' container name only when the folder is not directly under the container root.
    ''' </summary>
    Private m_containerFolderPath As String
    ''' <summary>
    ''' Projects root built once in Class_Initialize_Renamed; it stays empty when the stored setting
    ''' is absent.
    ''' </summary>
    Private m_EvsaTorProjectsPath As String
    Private m_dia As DranoTo.KNDialogue
    ''' <summary>
    ''' Node type chosen by SetBlockType; CreateBlock refuses to run while it is Nothing, and
    ''' SetActiveDocument by path clears it.
    ''' </summary>
    Private m_containerNodeType As DranoTo.KNNodeType
    ''' <summary>
    ''' Display names of the node types the linker offers. Once InitNodeTypes has run, this is an
    ''' array (possibly empty) rather than Nothing.
    ''' </summary>
    Private m_canUseNodeTypes As String()
    Private m_linkerName As String
    Private m_linker As DranoTo.ApplicationLinker
    ''' <summary>
    ''' Created with the instance and never replaced; it carries the repository, current user and
    ''' client that the login and commit paths use.
    ''' </summary>
    Private m_systemSetting As New DranoTo.KNSystem
    ''' <summary>
    ''' Cache for InvalidLegacyObjs. Nothing means no search has stored a result yet, and every
    ''' SetActiveDocument call resets it to Nothing.
    ''' </summary>
    Private m_invalidLegacyObj As DranoTo.KNLegacyObject()
    ''' <summary>
    ''' Single modeless design view that EIMViewer reuses when called with in_model True.
    ''' </summary>
    Private m_navigatorForm As frmDesignView = Nothing

    Public ReadOnly Property InvalidLegacyObjs() As DranoTo.KNLegacyObject()
        Get
            ' With no current document the search leaves the field Nothing, so each read searches
            ' again and returns Nothing.
            If m_invalidLegacyObj Is Nothing Then
                SearchInvalidLegacyObjs()
            End If
            Return m_invalidLegacyObj
        End Get
    End Property

    Public ReadOnly Property CurrentKNDocumentID() As String
        Get
            If m_currentKNDoc Is Nothing Then
                Return Nothing
            Else
                Return m_currentKNDoc.ID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the KNSystem held in m_systemSetting, the instance that the other members of
    ''' this class use.
    ''' </summary>
    Private ReadOnly Property SystemSetting As DranoTo.KNSystem
        Get
            Return m_systemSetting
        End Get
    End Property

    ''' <summary>
    ''' Created on first use and kept for the life of the instance, so all dialogues share one
    ''' object.
    ''' </summary>
    Private ReadOnly Property Dialogue As DranoTo.KNDialogue
        Get
            If m_dia Is Nothing Then
                m_dia = New DranoTo.KNDialogue()
            End If
            Return m_dia
        End Get
    End Property

    Public ReadOnly Property FullPath() As String
        Get
            If m_currentPath = "" Then
                Return m_currentName
            Else
                ' A separator is added only when the path lacks one. "C:\A" and "b.doc" give
                ' "C:\A\b.doc", and so does "C:\A\" (the system's separator, as in the application's
                ' full name of the document). An empty path returns the name alone.
                If m_currentPath.Substring(m_currentPath.Length - 1, 1) = IO.Path.DirectorySeparatorChar Then
                    Return m_currentPath + m_currentName
                Else
                    Return m_currentPath + IO.Path.DirectorySeparatorChar + m_currentName
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property Path() As String
        Get
            Return m_currentPath
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_currentName
        End Get
    End Property

    ''' <summary>
    ''' True when the document's folder lies under the projects root, except for a folder whose last
    ''' segment is TEST; a blank name or an unset root gives False.
    ''' </summary>
    Public ReadOnly Property InEvsaTorPath() As Boolean
        Get
            If Len(m_currentName) = 0 Then
                Return False
            End If
            If Len(m_EvsaTorProjectsPath) = 0 Then
                Return False
            End If

            Dim strTemp As String = m_currentPath.ToUpper
            ' Compares only the first root-length characters, ignoring case. Root "C:\E\Projects"
            ' and path "c:\e\projects\alpha" give 0, so the path counts as inside.
            If String.Compare(m_currentPath, 0, m_EvsaTorProjectsPath, 0, m_EvsaTorProjectsPath.Length, True) = 0 Then
                ' The uppercase copy exists only for this suffix test, so "...\Alpha\test" is
                ' excluded as well.
                If strTemp.Length > 5 Then
                    If strTemp.Substring(strTemp.Length - 5) = "\TEST" Then
                        Return False
                    End If
                End If
                Return True
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property CurrentUser() As String
        Get
            ' A user whose ID is still the unassigned value counts as nobody.
            If m_currentUser Is Nothing OrElse m_currentUser.ID = DranoTo.KNSystem.UnassignedDBID Then
                Return ""
            Else
                Return m_currentUser.Name
            End If
        End Get
    End Property

    Public ReadOnly Property Editor() As String
        Get
            Return m_currentEditor
        End Get
    End Property

    ''' <summary>
    ''' m_currentUser is filled only by HasLogIn, so before any call that logs in this is False even
    ''' for a modifiable document.
    ''' </summary>
    Public ReadOnly Property HasCheckedOut() As Boolean
        Get
            If m_currentUser Is Nothing Then Return False
            If m_currentKNDoc Is Nothing Then Return False
            Return m_currentKNDoc.CanModify()
        End Get
    End Property

    Public ReadOnly Property CurrentContainerPath As String
        Get
            ' Three cases: the root folder itself gives just the container name, a folder directly
            ' under the root gives "Specs/Intro" for container "Specs" and folder "Intro", and
            ' deeper folders use the path text from the dialogue.
            If m_currentFolderTreeNode Is Nothing Or m_currentContainer Is Nothing Then
                Return ""
            End If

            If m_currentFolderTreeNode.ParentID = m_currentContainer.RootID Then
                If m_currentFolderTreeNode.ID = m_currentFolderTreeNode.ParentID Then
                    Return m_currentContainer.Name
                Else
                    Return m_currentContainer.Name & "/" & m_currentFolderTreeNode.Name
                End If
            Else
                Return m_currentContainer.Name & m_containerFolderPath
            End If
        End Get
    End Property

    Public Property Project() As DranoTo.KNProject
        Get
            Return m_currentProject
        End Get
        Set(ByVal value As DranoTo.KNProject)
            m_currentProject = value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the name. A linker that GetLinker has already cached stays in use, because
    ''' m_linker is not cleared here.
    ''' </summary>
    Public Function SetApplicationLinker(ByVal in_linkerName As String) As Boolean
        m_linkerName = in_linkerName
        Return True
    End Function

    ''' <summary>
    ''' Caches the linker only when the lookup finds one, so an unknown name is looked up again on
    ''' every call.
    ''' </summary>
    Private Function GetLinker() As DranoTo.ApplicationLinker
        If m_linker Is Nothing Then
            Dim linkerManager As New DranoTo.ApplicationLinkers()
            m_linker = linkerManager.GetApplicationLinkerByName(m_linkerName)
        End If
        Return m_linker
    End Function

    ''' <summary>
    ''' Clears all per-document state before the lookup, so a failed call leaves no current
    ''' document. A blank or whitespace name skips the lookup and returns False.
    ''' </summary>
    Public Function SetActiveDocument(ByVal in_path As String, ByVal in_name As String) As Boolean
        Dim ret As Boolean = False

        m_currentKNDoc = Nothing
        m_currentContainer = Nothing
        m_currentFolderTreeNode = Nothing
        m_containerNodeType = Nothing
        m_currentEditor = ""
        m_currentProject = Nothing
        m_invalidLegacyObj = Nothing

        m_currentPath = in_path
        m_currentName = in_name

        If in_name.Trim() <> "" Then
            ' The login failure message is prefixed with the full path of the document being
            ' opened.
            If HasLogIn() = False Then
                KNMsgBox2(FullPath & " " & PublicVars.GetLocalizedString("str10002"))
            Else
                Dim projects As DranoTo.KNProjects = SystemSetting.GetProjects()

                ' Write access is requested by default and relaxed only when a linker exists and
                ' says it is not required.
                Dim writeAccess As Boolean = True
                Dim lnk As DranoTo.ApplicationLinker = GetLinker()
                If lnk IsNot Nothing Then
                    writeAccess = lnk.WriteAccessRequired()
                End If

                ' Searches the cached project list first. If the document is not found, the list
                ' is refreshed and the search is tried once more, which catches documents added
                ' since the list was loaded.
                m_currentKNDoc = projects.FindLocalDocument(m_currentPath, m_currentName, writeAccess)
                If m_currentKNDoc Is Nothing Then
                    projects.Refresh()
                    m_currentKNDoc = projects.FindLocalDocument(m_currentPath, m_currentName, writeAccess)
                End If

                If (Not m_currentKNDoc Is Nothing) Then

                    ' Checkout status is refreshed before Editor is read, so m_currentEditor
                    ' reflects the store rather than stale data.
                    m_currentKNDoc.RefreshCheckoutStatus()

                    m_currentProject = m_currentKNDoc.Project
                    m_currentEditor = m_currentKNDoc.Editor

                    ret = True
                End If

                ' Runs whether or not the document was found, so a design view opened for the
                ' previous document is closed.
                CloseEIMViewer(False)           'KNIN502257
            End If
        End If


        Return ret
    End Function

    ''' <summary>
    ''' added to provide document to plug-in by any other means.
    ''' </summary>
    ''' <param name="in_document"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetActiveDocument(ByVal in_document As DranoTo.KNDocument) As Boolean

        ' Unlike the path overload, this clears only the invalid-link cache. Container, folder,
        ' node type, path and name are kept, so FullPath in the login message still names the
        ' previous document.
        Dim ret As Boolean = False
        m_invalidLegacyObj = Nothing

        If HasLogIn() = False Then

            KNMsgBox2(FullPath & " " & PublicVars.GetLocalizedString("str10002"))
        Else

            If in_document IsNot Nothing Then
                m_currentKNDoc = in_document
                ' A document without a project makes the call return False, although
                ' m_currentKNDoc has already been set to it.
                If m_currentKNDoc.Project IsNot Nothing Then
                    m_currentProject = m_currentKNDoc.Project
                    m_currentEditor = m_currentKNDoc.Editor
                    CloseEIMViewer(False)
                    ret = True
                End If
            End If

        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns the cached names when present; otherwise, or if the check raises an error, control
    ''' jumps to the label and the list is rebuilt.
    ''' </summary>
    Public Function GetNodeTypes() As String()
        On Error GoTo LoadTypes
        If m_canUseNodeTypes IsNot Nothing Then
            GetNodeTypes = m_canUseNodeTypes
            Exit Function
        End If
LoadTypes:
        InitNodeTypes()
        GetNodeTypes = m_canUseNodeTypes
    End Function

    Private Sub InitNodeTypes()
        ' Starts as a zero-length array, so callers get an empty list rather than Nothing when
        ' there is no linker, legacy type or type list.
        ReDim m_canUseNodeTypes(-1)

        If m_linker Is Nothing Then
            GetLinker()
        End If
        If m_linker IsNot Nothing Then
            Dim legacyType As DranoTo.KNLegacyObjectType = m_linker.GetLegacyObjectType
            If legacyType IsNot Nothing Then
                Dim types As ArrayList = legacyType.GetAvailableNodeTypes()
                If types IsNot Nothing Then
                    ' Sized to the type count, with names in the order GetAvailableNodeTypes
                    ' returns them.
                    ReDim m_canUseNodeTypes(types.Count - 1)
                    For index As Integer = 0 To types.Count - 1
                        Dim nType As DranoTo.KNNodeType = CType(types(index), DranoTo.KNNodeType)
                        m_canUseNodeTypes(index) = nType.DisplayName
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the file only when no document is currently resolved. The user picks a project in a
    ''' dialogue, and the document is then resolved again through the path overload of
    ''' SetActiveDocument.
    ''' </summary>
    Public Function AddDocument(ByVal in_path As String, ByVal in_name As String) As Boolean
        Dim ret As Boolean = False
        If HasLogIn() Then
            If m_currentKNDoc Is Nothing Then
                m_currentProject = Dialogue.GetProject(True)
                If m_currentProject Is Nothing Then
                    KNMsgBox("str10009")
                Else
                    m_currentKNDoc = m_currentProject.AddLocalDocument(in_path, in_name, m_currentUser)
                    If m_currentKNDoc IsNot Nothing Then
                        ' Splits the stored local path into folder and name. For "C:\W\a.doc" (10
                        ' characters) and name "a.doc" (5), it keeps 10-5-1 = 4 characters, giving
                        ' "C:\W". SetActiveDocument then clears and re-finds the document.
                        If SetActiveDocument(m_currentKNDoc.GetLocalPath.Substring(0, m_currentKNDoc.GetLocalPath.Length - m_currentKNDoc.Name.Length - 1), m_currentKNDoc.Name) Then
                            ret = True
                        End If
                    End If

                End If
            End If
        End If
        Return ret
    End Function

    Public Function CommitChange() As Boolean
        Dim ret As Boolean = False

        If HasLogIn() AndAlso m_currentKNDoc IsNot Nothing Then

            ' Rebuilds m_nodes from the document first, so only links present now are checked and
            ' committed.
            RefreshKNNodes()

            ' Maps each owner ID to whether it is a design-map container, so the client is asked
            ' once per owner rather than once per node.
            Dim ht As New SortedList


            ' Without a linker nothing is checked or committed and the result is False.
            If GetLinker() IsNot Nothing Then
                Dim missingFlagList As New ArrayList()

                Dim node As DranoTo.KNNode
                For Each node In m_nodes

                    ' Only nodes whose legacy object class matches the linker's class are handled;
                    ' other linked nodes are skipped.
                    If node.LegacyObject IsNot Nothing AndAlso node.LegacyObject.LegacyObjectType IsNot Nothing AndAlso
                       node.LegacyObject.LegacyObjectType.ClassName = m_linker.GetClassName() Then

                        ' The linker is shared across the loop, so its text, RTF and parameters
                        ' must be loaded from this node before IsObjectChanged; otherwise it would
                        ' still hold the previous node's values.
                        m_linker.SetDisplayText(node.DisplayText, node.Rtf)
                        m_linker.SetParameters(node.Parameters())

                        Dim missingFlag As Boolean = False
                        ' missingFlag is filled by the linker; a changed object whose link is
                        ' reported missing is listed, not versioned.
                        If m_linker.IsObjectChanged(node.LegacyObject, missingFlag) Then
                            If missingFlag Then
                                'We're just recording the node name for which links have broken.  We will not upload the node.
                                missingFlagList.Add(node.ShortText())
                            Else
                                m_linker.UpdateLatestObjectData(node.LegacyObject)
                                ' The new version is built on a clone. Display text and parameters
                                ' come from the linker, and the RTF is replaced only when the
                                ' linker returns non-blank RTF.
                                Dim newNode As DranoTo.KNNode = node.Clone()
                                Dim setRtfTo As String

                                newNode.DisplayText = m_linker.GetDisplayText(setRtfTo)
                                If setRtfTo.Trim() <> "" Then
                                    newNode.Rtf = setRtfTo
                                End If
                                newNode.Parameters = m_linker.GetParameters
                                node.CreateNewVersion(newNode, Nothing, New ArrayList())
                            End If
                        End If

                        Dim onDesignMap As Boolean = False

                        If ht.Contains(node.OwnerID) = False Then
                            onDesignMap = m_systemSetting.GetClient().IsDesignMapContainer(node.OwnerID)
                            ht.Add(node.OwnerID, onDesignMap)
                        Else
                            onDesignMap = CBool(ht(node.OwnerID))
                        End If

                        ' Only nodes owned by a design-map container are committed through the
                        ' shared node cache.
                        If onDesignMap Then
                            PublicVars.gNodeCache.CommitNode(node.ID)
                        End If

                    End If
                Next

                ' The document itself is committed once, after every node has been processed, with
                ' a fixed commit comment.
                m_currentKNDoc.CommitChange("Addin commit document")

                ' Broken links are reported after the commit. Nodes "R1" and "R2" give the
                ' localized header, then "R1" and "R2" on lines of their own.
                If 0 < missingFlagList.Count() Then
                    Dim missingsMsg As String = PublicVars.GetLocalizedString("strMissingBookmark")

                    missingsMsg &= ControlChars.NewLine

                    For Each itm As String In missingFlagList
                        missingsMsg &= itm & ControlChars.NewLine
                    Next
                    KNMsgBox2(missingsMsg)
                End If

                ret = True
            End If

        End If
        Return ret
    End Function

    ''' <summary>
    ''' Needs no login check. It succeeds only when CheckIn returns 0 and the document no longer
    ''' names an editor afterwards.
    ''' </summary>
    Public Function CheckIn() As Boolean
        Dim ret As Boolean = False
        If m_currentKNDoc IsNot Nothing Then
            If m_currentKNDoc.CanCheckIn() Then
                If m_currentKNDoc.CheckIn(True) = 0 Then
                    ret = (m_currentKNDoc.Editor = "")
                End If
            End If
        End If
        Return ret
    End Function

    Public Function CheckOut() As Boolean
        Dim ret As Boolean = False
        If HasLogIn() Then
            If m_currentKNDoc IsNot Nothing Then
                ' The refusal message names the editor read when the document was set, plus the
                ' machine holding the checkout.
                If m_currentKNDoc.CanCheckOut() = False Then
                    KNMsgBox2(PublicVars.GetLocalizedString("str10024") + m_currentEditor + " From " + m_currentKNDoc.CheckOutMachine)
                Else
                    m_currentKNDoc.CheckOut()
                    ' The result reports whether the document can now be modified, not the return
                    ' of CheckOut.
                    ret = HasCheckedOut
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Creates a Block - either a Map, Heading, or Requirement
    ''' </summary>
    ''' <returns>Success/Failure</returns>
    ''' <remarks></remarks>
    Public Function CreateBlock() As Boolean

        ' Every Exit Function in the Try returns the function's default False, and any exception
        ' is caught and also ends in False.
        Dim ret As Boolean = False
        Try

            If HasLogIn() = False Then Exit Function

            ' A node type must be chosen first, through SetBlockType or the overload that takes a
            ' type name.
            If m_containerNodeType Is Nothing Then
                'KNIN601603
                KNMsgBox("str20007")
                ret = False
                Exit Function
            End If
            If m_currentKNDoc Is Nothing Then
                ret = False
                'ins201609
                Exit Function
            End If
            ' Prompts once for a container and folder when either is missing; if still missing,
            ' the user is told and nothing is created.
            If m_currentContainer Is Nothing Or m_currentFolderTreeNode Is Nothing Then
                SelectContainer()
                If m_currentContainer Is Nothing Or m_currentFolderTreeNode Is Nothing Then
                    KNMsgBox("str10018")
                    ret = False
                    Exit Function
                End If
            End If
            ' The document must be modifiable (checked out) before a node can be linked into it.
            If m_currentKNDoc.CanModify = False Then
                KNMsgBox("str10001")
                ret = False
                Exit Function
            End If
            If GetLinker() Is Nothing Then Exit Function
            ' The linker starts each block with empty parameters and the document's project, so
            ' values left from an earlier call do not carry over.
            m_linker.SetParameters(New DranoTo.KNParameters())
            m_linker.SetProject(m_currentKNDoc.Project)

            Dim block As ArrayList = New ArrayList()

            Dim legacyObj As DranoTo.KNLegacyObject = m_linker.GetSelectedObject(m_containerNodeType.ParseText, block)
            Dim vsRtf As String

            Dim node As DranoTo.KNNode = New DranoTo.KNNode()
            Dim users As DranoTo.KNUsers = New DranoTo.KNUsers()
            If legacyObj IsNot Nothing Then
                node.LegacyObject = legacyObj
                node.ShortText = m_linker.GetShortText()
                node.DisplayText = m_linker.GetDisplayText(vsRtf)
                node.Rtf = vsRtf
                node.CreateUserID = DranoTo.KNUsers.GetCurrentUser.ID
                ' Records the local revision of the linker's document, so the node notes which
                ' document revision it was taken from.
                node.LegacyObjectDocRevision = m_linker.GetDocument().GetLocalRevision()
                ' Falls back to the project whose store ID matches the linker's document when none
                ' was resolved earlier.
                If m_currentProject Is Nothing Then
                    m_currentProject = SystemSetting.GetProjects.GetProject(m_linker.GetDocument().KnowledgeStoreID)
                End If
                node.NodeType = m_containerNodeType
                node.Parameters = m_linker.GetParameters
                ' Primitive node types get default parameters added to those taken from the
                ' linker.
                If m_containerNodeType.IsPrimitive Then
                    node.InsertDefaultParameters()
                End If

                ' AddNode returns the stored node; Nothing ends the call with a message and False.
                Dim linkedNode As DranoTo.KNNode = m_currentProject.AddNode(node)

                If linkedNode Is Nothing Then
                    KNMsgBox("str10019")
                    Exit Function
                End If


                ' The folder entry sits under the selected folder, is named by the node's short
                ' text and points to the new node's ID.
                Dim folderTreeNode As DranoTo.KNContainerTreeNode = New DranoTo.KNContainerTreeNode()
                folderTreeNode.DesignNodeID = linkedNode.ID
                folderTreeNode.ParentID = m_currentFolderTreeNode.ID
                folderTreeNode.Name = linkedNode.ShortText
                If (m_currentContainer.AddTreeNode(folderTreeNode) Is Nothing) Then
                    KNMsgBox("str10020")
                    Exit Function
                End If
                If Not linkedNode Is Nothing Then
                    ' Appended so the in-memory list includes the new block without a full
                    ' refresh.
                    m_nodes.Add(linkedNode)
                End If

                ret = True
            Else
                KNMsgBox("str10021")
            End If
        Catch ex As Exception
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' The chosen type stays set after this call, so later calls to the parameterless CreateBlock
    ''' reuse it.
    ''' </summary>
    Public Function CreateBlock(ByVal in_blockType As String) As Boolean
        If SetBlockType(in_blockType) Then
            Return CreateBlock()
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Closes the EIMViewer
    ''' </summary>
    ''' <param name="releaseOnly">If true, just sets the form to nothing, it doesn't call close or dispose, use if the form was already closed/disposed.</param>
    ''' <remarks>This is really designed to be used to reset the form variable in the event the user closes the form directly, via the "X" in the top, so that this code can cope if it thinks the form is still up.  Calling dispose to perform that task leads to a race condition since the event firing is asynchronous and this code works in a synchronous or serialized manner</remarks>
    Public Sub CloseEIMViewer(Optional ByVal releaseOnly As Boolean = True)
        If m_navigatorForm IsNot Nothing Then
            If Not releaseOnly Then
                m_navigatorForm.Close()
            End If
            m_navigatorForm = Nothing
        End If
    End Sub

    ''' <summary>
    ''' With in_model True, one modeless form is reused and shown with wndHandle as owner; otherwise
    ''' a new modal form blocks until closed. When there is no login the function ends without
    ''' Return and yields False.
    ''' </summary>
    Public Function EIMViewer(Optional ByVal in_ref As String = "", Optional ByVal in_model As Boolean = False, Optional ByVal wndHandle As System.Windows.Forms.IWin32Window = Nothing) As Boolean

        If HasLogIn() Then

            RefreshKNNodes()

            Dim designForm As frmDesignView = Nothing
            Dim existingForm As Boolean = False

            If in_model Then
                ' A new form is made when none is held or its Handle reads as zero; otherwise the
                ' held form is shown again.
                If m_navigatorForm Is Nothing OrElse CType(0, IntPtr) = m_navigatorForm.Handle Then
                    m_navigatorForm = New frmDesignView(Me)
                Else
                    existingForm = True
                End If
                designForm = m_navigatorForm
            Else
                designForm = New frmDesignView(Me)
            End If

            designForm.RequirementNodes = m_nodes
            designForm.Project = m_currentProject
            ' The first node whose legacy reference equals in_ref becomes the form's current
            ' requirement, by short text.
            If in_ref <> "" Then
                Dim node As DranoTo.KNNode
                For Each node In m_nodes
                    If node.LegacyObject IsNot Nothing Then
                        If node.LegacyObject.Reference = in_ref Then
                            designForm.CurrentRequirement = node.ShortText
                            Exit For
                        End If
                    End If
                Next
            End If
            If in_model Then
                If existingForm Then
                    designForm.Visible = True
                    designForm.Activate()
                Else
                    designForm.Show(wndHandle)
                End If
            Else
                designForm.ShowDialog()
            End If
            Return True

        End If

    End Function
    ''' <summary>
    ''' Shows the naming dialogue seeded with the document's scheme and writes the scheme back only
    ''' when it changed; the result is True even when nothing changed.
    ''' </summary>
    Public Function Naming() As Boolean

        Dim ret As Boolean = False

        If HasLogIn() = False Then
            ret = False
        ElseIf m_currentKNDoc Is Nothing Then
            ret = False
        Else
            Dim scheme As String = m_currentKNDoc.NamingScheme

            scheme = Dialogue.GetRequirementNaming(scheme)
            If m_currentKNDoc.NamingScheme <> scheme Then
                m_currentKNDoc.SetNamingScheme(scheme)
            End If
            ret = True
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Looks up the type by name. If the system has no node type list, the previously chosen type
    ''' is kept and its presence decides the result.
    ''' </summary>
    Public Function SetBlockType(ByVal in_type As String) As Boolean
        If SystemSetting.GetNodeTypes() IsNot Nothing Then
            m_containerNodeType = SystemSetting.GetNodeTypes().GetNodeTypeByName(in_type)
        End If
        If m_containerNodeType Is Nothing Then
            KNMsgBox("str10017")
        End If
        Return (Not m_containerNodeType Is Nothing)
    End Function

    ''' <summary>
    ''' True when the array has at least one element; only element 0 is used by the caller.
    ''' </summary>
    Private Function LinkedNodeExists(ByRef in_nodes() As DranoTo.KNNode) As Boolean

        Dim ret As Boolean = False

        If in_nodes.Length > 0 Then
            ret = True
        End If
        Return ret

    End Function


    ''' <summary>
    ''' Returns the first listed node with the given reference. A listed node without a legacy
    ''' object raises an error inside the loop, which is caught and yields Nothing.
    ''' </summary>
    Private Function GetNodeByReference(ByRef in_reference As String) As DranoTo.KNNode
        Try
            Dim node As DranoTo.KNNode
            For Each node In m_nodes
                If node IsNot Nothing AndAlso node.LegacyObject.Reference = in_reference Then
                    Return node
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each legacy object adds at most one node: references already in the list are skipped, and
    ''' only the first linked node is loaded. Errors are shown in a message box and may leave the
    ''' list partly filled.
    ''' </summary>
    Private Sub RefreshKNNodes()

        Try
            Dim legacies() As DranoTo.KNLegacyObject = m_currentKNDoc.GetLegacyObjects()
            Dim linkedNode() As DranoTo.KNNode
            Dim node As DranoTo.KNNode
            Dim i As Short
            Dim refer As String
            m_nodes.Clear()
            For i = 0 To legacies.Length - 1
                refer = legacies(i).Reference
                If GetNodeByReference(refer) Is Nothing Then
                    linkedNode = legacies(i).GetLinkedNodes
                    If LinkedNodeExists(linkedNode) Then
                        If Not linkedNode(0) Is Nothing Then
                            ' The node cache's second argument is False when the document can be
                            ' modified and True otherwise; the third is always True.
                            If m_currentKNDoc.CanModify = True Then
                                node = PublicVars.gNodeCache.GetNode(linkedNode(0).ID, False, True)
                            Else
                                node = PublicVars.gNodeCache.GetNode(linkedNode(0).ID, True, True)
                            End If
                            m_nodes.Add(node)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            KNMsgBox2(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The dialogue fills container, folder and path through its ByRef arguments. A returned
    ''' Nothing keeps the earlier container or folder, while the folder path is always overwritten.
    ''' </summary>
    Public Function SelectContainer() As Boolean
        Dim ret As Boolean = False
        If HasLogIn() Then

            If m_currentKNDoc Is Nothing Then
                m_currentProject = Nothing
                ret = False
            Else
                Dim container As DranoTo.KNContainer
                Dim folderTree As DranoTo.KNContainerTreeNode
                Dim containerPath As String

                If Dialogue Is Nothing Then
                    System.Windows.Forms.MessageBox.Show("Not initilized")
                End If
                Dialogue.SelectContainerFolder(m_currentProject, container, folderTree, containerPath)
                If Not container Is Nothing Then
                    m_currentContainer = container
                End If
                If Not folderTree Is Nothing Then
                    m_currentFolderTreeNode = folderTree
                End If
                m_containerFolderPath = containerPath
                ' True when both a container and a folder are held, including ones kept from an
                ' earlier selection.
                If m_currentContainer Is Nothing Or m_currentFolderTreeNode Is Nothing Then
                    ret = False
                Else
                    ret = True
                End If
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Order matters: a repository is made for the system, then the current user is read, then the
    ''' client is started. No user, or a client that fails to connect, returns False, and the user
    ''' is cleared in the second case.
    ''' </summary>
    Public Function InitializeUser() As Boolean
        m_systemSetting.Repository = New PWUtil.PWRepository(m_systemSetting)
        m_systemSetting.CurrentUser = m_systemSetting.Repository.GetCurrentUser()

        If m_systemSetting.CurrentUser Is Nothing Then
            Return False
        End If

        m_systemSetting.InitializeClient()
        If m_systemSetting.GetClient.IsConnected = False Then
            m_systemSetting.CurrentUser = Nothing
            Return False
        End If

        ' Node types are loaded only after a connected login, since they come from the linker.
        InitNodeTypes()

        Return True

    End Function

    ''' <summary>
    ''' Replaces PublicVars.Users on every call, signs in again when the user is missing or
    ''' unassigned, and reloads node types and the shared node cache whenever a user is present.
    ''' </summary>
    Private Function HasLogIn() As Boolean

        PublicVars.Users = New DranoTo.KNUsers()

        m_currentUser = m_systemSetting.CurrentUser
        If m_currentUser Is Nothing OrElse m_currentUser.ID = DranoTo.KNSystem.UnassignedDBID Then
            If InitializeUser() = False Then
                Return False
            Else
                m_currentUser = m_systemSetting.CurrentUser
            End If
        End If

        If Not m_currentUser Is Nothing Then
            InitNodeTypes()
            PublicVars.gNodeCache = SystemSetting.GetNodeCache()
        End If

        ' Logged in means a user exists and has an assigned database ID.
        Return m_currentUser IsNot Nothing AndAlso m_currentUser.ID <> DranoTo.KNSystem.UnassignedDBID
    End Function

    ''' <summary>
    ''' Looks up msgID as a localized string and shows it under the product title, with OK as the
    ''' default buttons.
    ''' </summary>
    Friend Function KNMsgBox(ByRef msgID As String, _
                    Optional ByRef buttons As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK, _
                    Optional ByRef helpfile As String = "", _
                    Optional ByRef context As Integer = 0) As System.Windows.Forms.DialogResult
        ' knin500034 this needs to also go through knkmessageevent
        Return MessageBox.Show(KNMessage(msgID), DranoTo.KNSystem.ProductLongTitle, buttons)
    End Function
    <ComVisible(False)> _
    Friend Function KNMsgBox2(ByRef msg As String, _
                    Optional ByRef buttons As System.Windows.Forms.MessageBoxButtons = MessageBoxButtons.OK, _
                    Optional ByRef helpfile As String = "", _
                    Optional ByRef context As Integer = 0) As System.Windows.Forms.DialogResult
        ' knin500034 this needs to also go through knkmessageevent
        Return MessageBox.Show(msg, DranoTo.KNSystem.ProductLongTitle, buttons)
    End Function

    Friend Function KNMessage(ByRef msgID As String) As String
        Return PublicVars.GetLocalizedString(msgID)
    End Function
    ''' <summary>
    ''' Shared form of the lookup, for callers that have no instance.
    ''' </summary>
    Friend Shared Function GetResString(ByVal in_ID As String) As String
        Return PublicVars.GetLocalizedString(in_ID)
    End Function
    ''' <summary>
    ''' Shared setup for every constructor. GetSetting reads the stored root under the application
    ''' name "EvsaTor".
    ''' </summary>
    Private Sub Class_Initialize_Renamed()

        ' Trailing backslashes are trimmed so that "\Projects" is joined with a single separator.
        ' An empty setting leaves the root empty, which makes InEvsaTorPath always False.
        m_EvsaTorProjectsPath = GetSetting("EvsaTor", "system", "MyPath", "").TrimEnd("\".ToCharArray())
        If m_EvsaTorProjectsPath <> "" Then
            m_EvsaTorProjectsPath = m_EvsaTorProjectsPath & "\Projects"
        End If

        ' The list is created here so RefreshKNNodes and CreateBlock can always use it; empty path
        ' and name make FullPath empty until a document is set.
        m_nodes = New ArrayList()
        m_currentPath = ""
        m_currentName = ""

    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Public Sub New(ByVal in_path As String, ByVal in_name As String)
        Class_Initialize_Renamed()
        SetActiveDocument(in_path, in_name)
    End Sub

    ''' <summary>
    ''' The linker name is stored before the document is resolved, so the write-access check in
    ''' SetActiveDocument uses this linker.
    ''' </summary>
    Public Sub New(ByVal in_path As String, ByVal in_name As String, in_applicationLinkerName As String)
        Class_Initialize_Renamed()
        m_linkerName = in_applicationLinkerName
        SetActiveDocument(in_path, in_name)
    End Sub

    ''' <summary>
    ''' Stores the linker name first so later linker calls use it, then takes the given document
    ''' directly.
    ''' </summary>
    Public Sub New(ByVal in_document As DranoTo.KNDocument, in_applicationLinkerName As String)
        Class_Initialize_Renamed()
        m_linkerName = in_applicationLinkerName
        SetActiveDocument(in_document)
    End Sub


    ''' <summary>
    ''' Returns the number of invalid links found and caches them for BreakInvalidLinks; with no
    ''' document the result is 0 and the cache stays Nothing.
    ''' </summary>
    Public Function SearchInvalidLegacyObjs() As Integer
        Dim numOfInvalidLegacyObj As Integer = 0

        m_invalidLegacyObj = Nothing

        If m_currentKNDoc Is Nothing Or m_systemSetting Is Nothing Then
            numOfInvalidLegacyObj = 0
        Else
            m_invalidLegacyObj = m_systemSetting.GetClient().GetInvalidLegacyObjectForDocument(m_currentKNDoc.ID)

            numOfInvalidLegacyObj = m_invalidLegacyObj.Length()
        End If

        Return numOfInvalidLegacyObj
    End Function

    Public Sub BreakInvalidLinks(in_removeFromDBOnly As Boolean)

        ' Works only on links cached by an earlier SearchInvalidLegacyObjs or InvalidLegacyObjs
        ' read; with no cache nothing happens.
        If m_currentKNDoc Is Nothing Or m_systemSetting Is Nothing Or m_invalidLegacyObj Is Nothing Then
            'do nothing
            Return
        End If

        ' The linker's parameters are saved and restored in Finally, and each break starts from
        ' empty parameters. If any break throws, the exception is passed on before marking links
        ' broken or committing.
        If Not in_removeFromDBOnly Then
            Dim param As DranoTo.KNParameters = GetLinker().GetParameters
            Try
                For Each lg As KNLegacyObject In m_invalidLegacyObj
                    m_linker.SetParameters(New KNParameters())
                    m_linker.BreakLink(lg)
                    ' Lets the user interface process pending messages between breaks in a long
                    ' list.
                    Windows.Forms.Application.DoEvents()
                Next
            Catch ex As Exception
                Throw
            Finally
                m_linker.SetParameters(param)
            End Try

        End If

        ' Runs on both paths, so in_removeFromDBOnly True only marks links broken in the store
        ' without touching the linker.
        For Each lg As KNLegacyObject In m_invalidLegacyObj
            lg.SetBrokenStatus()
        Next
        ' One repository commit covers all the status changes for the document.
        m_systemSetting.Repository.CommitChange(m_currentKNDoc, "")

    End Sub

    ''' <summary>
    ''' Releases only the held design view form; the document, linker and system state are left as
    ''' they are.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If m_navigatorForm IsNot Nothing Then
                m_navigatorForm.Dispose()
            End If
        End If

    End Sub


End Class
