' Supplies default behaviour for application linkers and leaves four members for subclasses to
' define. Most members are no-op defaults or accessors over protected fields that hold the current
' document, project, parameters, display text and legacy object type. GetIcon picks an object icon
' from the icons folder (cached by GetIconGeneric) or from the repository document, adds a state
' icon for blocks, and joins the two in ConcatIcons. SetDocument(path, fileName) resolves a local
' file to a project document, rejects files outside the linker's project root, and refreshes the
' document from the server.
Imports WelriLia
''' <summary>
''' Dispose releases only m_bitmap, the last image composed by ConcatIcons.
''' </summary>
Public MustInherit Class CoreApplicationLinkerBase
    Implements ApplicationLinker
    Implements IDisposable

    ''' <summary>
    ''' Set by SetDocument; SetActiveDocument clears it, and so does the path overload of
    ''' SetDocument whenever it rejects a file.
    ''' </summary>
    Protected m_document As KNDocument
    Protected m_displayText As String
    Protected m_project As KNProject
    Protected m_shortText As String
    Protected m_bitmap As Bitmap            ' Bitmap containing linker icon.
    Protected sys As New KNSystem()
    Private m_images As New Hashtable()        ' maps iconname to image object 
    Protected m_parameters As KNParameters
    Protected m_rtf As String
    ''' <summary>
    ''' Bound by ApplicationLinkers when the linker is loaded or added, and read back through
    ''' GetLegacyObjectType.
    ''' </summary>
    Protected m_type As KNLegacyObjectType = Nothing
    Private m_resourceManager As VTolerantResourceManager = Nothing

    Public MustOverride Function GetBackgroundColor() As System.Drawing.Color Implements ApplicationLinker.GetBackgroundColor
    ''' <summary>
    ''' ApplicationLinkers compares this with a legacy type's ClassName, both to look a linker up
    ''' and to avoid adding a second linker for the same class.
    ''' </summary>
    Public MustOverride Function GetClassName() As String Implements ApplicationLinker.GetClassName
    ''' <summary>
    ''' Also appended to the icon type to form icon file names; for example "Block" plus "Sample"
    ''' searches for BlockSample.*.
    ''' </summary>
    Public MustOverride Function GetLinkerName() As String Implements ApplicationLinker.GetLinkerName
    Public MustOverride Function IsDocumentOpen(ByVal in_document As KNDocument) As Boolean Implements ApplicationLinker.IsDocumentOpen

#Region "IDisposable Support"
    Private m_disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag makes repeated calls do nothing after the first. It is set even when disposing
        ' is False.
        If Not Me.m_disposedValue Then
            If disposing Then
                If Not Me.m_bitmap Is Nothing Then
                    Me.m_bitmap.Dispose()
                End If
            End If
        End If
        Me.m_disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region


    Public Overridable ReadOnly Property CanExtractContent() As Boolean Implements ApplicationLinker.CanExtractContent
        Get
            Return False
        End Get
    End Property

    Public Overridable Function BreakLink(ByVal in_object As KNLegacyObject) As Boolean Implements ApplicationLinker.BreakLink
        Return True
    End Function

    Public Overridable Function BreakLinkForOpenDocument(ByVal in_object As KNLegacyObject) As Boolean Implements ApplicationLinker.BreakLinkForOpenDocument
        ' Assume if linker supports link breaking in closed documents, it supports it in open documents.
        Return True
    End Function


    Public Overridable Sub CloseDocument() Implements ApplicationLinker.CloseDocument
    End Sub

    ''' <summary>
    ''' Drops the reference without disposing the bitmap. With no Return, the function yields False.
    ''' </summary>
    Public Overridable Function DestroyLinkerIcons() As Boolean Implements ApplicationLinker.DestroyLinkerIcons
        Me.m_bitmap = Nothing
    End Function

    ''' <summary>
    ''' The RTF form comes back through the ByRef argument and the plain text as the return value,
    ''' both as last set by SetDisplayText.
    ''' </summary>
    Public Overridable Function GetDisplayText(ByRef out_rtf As String) As String Implements ApplicationLinker.GetDisplayText
        out_rtf = m_rtf
        Return m_displayText
    End Function

    Public Overridable Function GetDocument() As KNDocument Implements ApplicationLinker.GetDocument
        Return m_document
    End Function

    ''' <summary>
    ''' Uses the icon type plus the linker name as the cache key. The first file matching key.* in
    ''' the icons\Linker folder is loaded and cached. When no file matches, nothing is cached, so
    ''' the folder is searched again on the next call.
    ''' </summary>
    Private Function GetIconGeneric(ByVal in_iconType As String) As System.Drawing.Image
        Dim iconName As String = in_iconType + Me.GetLinkerName()
        Dim fileName As String

        ' First look in our hashtable to see if the icon is already in memory.
        GetIconGeneric = m_images.Item(iconName)
        If GetIconGeneric Is Nothing Then
            ' The icon isn't loaded yet.  Try to load it.
            Dim iconSystem As New KNSystem()

            For Each fileName In System.IO.Directory.GetFiles(KNSystem.GetEvsatorPath & "\icons\Linker\", iconName + ".*")
                m_images.Item(iconName) = Image.FromFile(fileName)
                GetIconGeneric = m_images.Item(iconName)
                Exit For
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns the non-null icon when either icon is Nothing, and Nothing when both are. Otherwise
    ''' the state icon goes on the left with the object icon right after it. For example, a 16x16
    ''' state icon and a 20x18 object icon give a 36x18 bitmap with the object drawn at x = 16.
    ''' </summary>
    Private Function ConcatIcons(ByVal in_stateIcon As Image, ByVal in_objIcon As Image) As Image
        If in_stateIcon Is Nothing Then
            Return in_objIcon
        ElseIf (in_objIcon Is Nothing) Then
            Return in_stateIcon
        End If

        ' Create a Bitmap containing both icons.
        m_bitmap = New Bitmap(in_stateIcon.Width + in_objIcon.Width, Math.Max(in_stateIcon.Height, in_objIcon.Height))
        Dim g As Graphics = Graphics.FromImage(m_bitmap)
        g.DrawImage(in_objIcon, in_stateIcon.Width, 0, in_objIcon.Width, in_objIcon.Height)
        g.DrawImage(in_stateIcon, 0, 0, in_stateIcon.Width, in_stateIcon.Height)
        ' Disposing the Graphics releases only the drawing surface; the bitmap stays valid and is
        ' kept in m_bitmap.
        g.Dispose()
        Return m_bitmap
    End Function


    ''' <summary>
    ''' Only a "Block" request for an object that has a repository document gets a state icon. Gears
    ''' mark a test document in test mode, a lock marks other test-mode objects, and otherwise the
    ''' repository supplies the state icon. The object icon comes from the icons folder and falls
    ''' back to the repository document.
    ''' </summary>
    Public Overridable Function GetIcon(ByVal in_legObj As KNLegacyObject, ByVal in_iconType As String) As System.Drawing.Image Implements ApplicationLinker.GetIcon
        Dim icon As Image = Nothing
        Dim stateIcon As Image = Nothing

        If Not in_legObj Is Nothing Then
            Dim rep As Repository = g_repositories.GetDefaultRepository()
            Dim doc As RepositoryDoc = Me.ToRepositoryDoc(in_legObj, rep)
            If Not doc Is Nothing Then
                ' The comparison ignores case, so "block" and "BLOCK" also take this branch; other
                ' icon types get no state icon.
                If "Block".ToUpper() = in_iconType.ToUpper() Then
                    ' If we are looking for a block icon the check for test mode.
                    If in_legObj.IsTestMode() And in_legObj.Document IsNot Nothing Then
                        If (in_legObj.Document.IsTestDocument) Then
                            stateIcon = My.Resources.SystemResources.status_gears
                        Else
                            stateIcon = My.Resources.SystemResources.status_lock
                        End If
                    Else
                        ' Only blocks can be in Edit or Check-Out mode.  Get the edit icon for this block.
                        stateIcon = doc.GetObjStateIcon(in_iconType)
                    End If
                End If

                icon = GetIconGeneric(in_iconType)
                If icon Is Nothing Then
                    icon = doc.GetObjIcon(in_iconType)
                End If
            End If
        End If

        ' Reached with no icon when there was no object, no repository document, or no icon from
        ' either source. In the last case the folder lookup is simply repeated.
        If icon Is Nothing Then
            icon = GetIconGeneric(in_iconType)
        End If

        Return ConcatIcons(stateIcon, icon)
    End Function

    Public Overridable Function GetParameters() As KNParameters Implements ApplicationLinker.GetParameters
        Return m_parameters
    End Function

    Public Overridable Function GetSelectedObject(ByVal in_parseText As Boolean, ByVal out_affectedNodes As ArrayList) As KNLegacyObject Implements ApplicationLinker.GetSelectedObject
        Return Nothing
    End Function

    Public Overridable Function GetShortText() As String Implements ApplicationLinker.GetShortText
        Return Me.m_shortText
    End Function

    Public Overridable Function IsObjectChanged(ByVal in_object As KNLegacyObject, ByRef out_removed As Boolean) As Boolean Implements ApplicationLinker.IsObjectChanged
        Return False
    End Function

    Public Overridable Sub CloseObject(ByVal in_object As KNLegacyObject) Implements ApplicationLinker.CloseObject
    End Sub

    Public Overridable Sub HighlightObjects(ByVal in_object() As KNLegacyObject) Implements ApplicationLinker.HighlightObjects
    End Sub

    Public Overridable Sub SetDisplayText(ByVal in_text As String, ByVal in_rtf As String) Implements ApplicationLinker.SetDisplayText
        Me.m_displayText = in_text
        Me.m_rtf = in_rtf
    End Sub

    Public Overridable Sub SetDocument(ByVal Document As KNDocument) Implements ApplicationLinker.SetDocument
        m_document = Document
    End Sub

    Public Overridable Sub SetActiveDocument() Implements ApplicationLinker.SetActiveDocument
        m_document = Nothing
    End Sub

    Public Overridable Sub SetParameters(ByVal in_para As KNParameters) Implements ApplicationLinker.SetParameters
        m_parameters = in_para
    End Sub

    Public Overridable Sub SetProject(ByVal in_proj As KNProject) Implements ApplicationLinker.SetProject
        m_project = in_proj
    End Sub

    Public Overridable Function SetSelectedObject(ByVal in_obj As KNLegacyObject, ByVal out_affectedDocument As ArrayList) As Boolean Implements ApplicationLinker.SetSelectedObject
        Return False
    End Function

    Public Overridable Sub ShowObject(ByVal in_object As KNLegacyObject) Implements ApplicationLinker.ShowObject
        ' Starts the file at the document's local path, which the shell opens with its associated
        ' application; in_object.Document must be set.
        System.Diagnostics.Process.Start(in_object.Document.GetLocalPath)
    End Sub

    Public Overridable Function DoesApplicationApply(ByVal in_legacyObject As KNLegacyObject, ByVal in_obj As Object) As Boolean Implements ApplicationLinker.DoesApplicationApply
        Return False
    End Function

    Public Overridable Function UpdateLatestObjectData(ByVal in_object As KNLegacyObject) As Boolean Implements ApplicationLinker.UpdateLatestObjectData

    End Function

    ''' <summary>
    ''' Binds the linker to the project document stored at in_path\in_fileName. The lookup passes
    ''' WriteAccessRequired through to FindLocalDocument. Because m_document is cleared first, every
    ''' rejection below leaves the linker without a document.
    ''' </summary>
    Public Overridable Sub SetDocument(ByVal in_path As String, ByVal in_fileName As String) Implements ApplicationLinker.SetDocument
        Dim projects As KNProjects = sys.GetProjects()
        Dim projectroot As String
        Dim docroot As String

        ' clear the document
        m_document = Nothing

        ' Lookup the document using the file path.
        Dim doc As KNDocument = projects.FindLocalDocument(in_path, in_fileName, Me.WriteAccessRequired())

        If Not (doc Is Nothing) Then
            docroot = g_repository.GetProjectRootID(doc.Project)
        Else
            docroot = Nothing
        End If

        projectroot = g_repository.GetProjectRootID(m_project)

        ' Rejects a missing document, a document whose project has no root, or two known roots
        ' that differ. For example, roots "A" and "B" show msgDocInWrongProject. A document root
        ' "A" with an unknown project root is accepted.
        If doc Is Nothing OrElse docroot Is Nothing OrElse (Not (docroot Is Nothing) AndAlso (Not (projectroot Is Nothing) AndAlso Not (docroot = projectroot))) Then
            If (doc Is Nothing) Then
                KNMsgBox("msgNotPWDocument", in_fileName)
            Else
                KNMsgBox("msgDocInWrongProject", in_fileName)
            End If
            Exit Sub
        End If

        ' Case-insensitive comparison of the joined path (joined with the system's separator). For
        ' example, "C:\Dir" and "a.doc" match "c:\dir\A.DOC".
        If Not (UCase(System.IO.Path.Combine(in_path, in_fileName)) = UCase(doc.GetLocalPath)) Then
            KNMsgBox("UnkownError") ' should never get here
            Exit Sub
        End If

        If Not (doc Is Nothing) Then
            ' Refreshes the document from the server before it becomes the current one.
            doc.UpdateFromServer()
        End If

        m_document = doc
    End Sub

    ''' <summary>
    ''' Appends each node that is not removed and whose ID is not yet in out_affectedNodes, so
    ''' repeated calls never add an ID twice. An empty array has UBound -1 and adds nothing. A
    ''' Nothing array, or any other exception, is swallowed and the nodes already added stay. With
    ''' no Return, the function yields False.
    ''' </summary>
    Protected Function AddNodes(ByVal in_nodes() As KNNode, ByVal out_affectedNodes As ArrayList) As Boolean
        ' Add nodes to out_affectedDocuments if not already in collection.
        Try
            Dim i As Integer

            For i = 0 To UBound(in_nodes)
                If Not in_nodes(i).IsRemoved AndAlso Not Me.IsNodeInCollection(in_nodes(i).ID, out_affectedNodes) Then
                    out_affectedNodes.Add(in_nodes(i))
                End If
            Next i
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Linear scan that compares IDs; each element is converted to KNNode, so any other type in the
    ''' list throws.
    ''' </summary>
    Private Function IsNodeInCollection(ByVal in_id As String, ByVal in_collection As ArrayList) As Boolean
        Dim node As KNNode

        For Each node In in_collection
            If (node.Id = in_id) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Creates the resource manager on first use and sets its culture from KNSystem.CultureCode
    ''' once; later culture changes do not reach this linker.
    ''' </summary>
    Protected Function GetLocalizedString(ByVal in_name) As String
        If (m_resourceManager Is Nothing) Then
            ' Resources are looked up in the assembly of the concrete subclass, because GetType
            ' returns the runtime type.
            m_resourceManager = New VTolerantResourceManager("ApplicationLinker", "ApplicationLinker.ApplicationLinker", Me.GetType().Assembly)
            m_resourceManager.SetCulture(KNSystem.CultureCode)
        End If

        Return m_resourceManager.GetLocalizedString(CType(in_name, String))
    End Function

    Public Sub SetShortText(ByVal in_text As String) Implements ApplicationLinker.SetShortText
        m_shortText = in_text
    End Sub

    Public Overridable Function ToRepositoryDoc(ByVal in_object As KNLegacyObject, ByVal rep As Repository) As RepositoryDoc Implements ApplicationLinker.ToRepositoryDoc
        Return rep.RepositoryDocFromKNDocument(in_object.Document)
    End Function

    Public Overridable Sub ExtendMenu(ByVal in_object As KNLegacyObject, ByVal in_menu As System.Windows.Forms.ContextMenuStrip) Implements ApplicationLinker.ExtendMenu
        Dim default_repo As Repository = g_repositories.GetDefaultRepository
        Me.ToRepositoryDoc(in_object, default_repo).ExtendMenu(in_menu)
    End Sub

    Public Overridable Function GetLegacyObjectType() As KNLegacyObjectType Implements ApplicationLinker.GetLegacyObjectType
        Return Me.m_type
    End Function

    Public Overridable Sub SetLegacyObjectType(ByVal in_type As KNLegacyObjectType) Implements ApplicationLinker.SetLegacyObjectType
        Me.m_type = in_type
    End Sub

    ''' <summary>
    ''' The default requests write access; SetDocument passes this value to FindLocalDocument.
    ''' </summary>
    Public Overridable Function WriteAccessRequired() As Boolean Implements ApplicationLinker.WriteAccessRequired
        Dim bWriteAccessRequired As Boolean = True

        Return bWriteAccessRequired
    End Function
End Class
