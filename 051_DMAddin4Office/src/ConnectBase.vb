' Base class for the Office host connectors. It implements the add-in events interface, merges the
' ObbeRix ribbon group into the host's ribbon XML, answers the ribbon's enabled, combo and
' supertip callbacks, and routes button clicks to handlers that act on one shared KNAddinDocument.
' Every click handler first calls the subclass's SetupAddinDoc, which binds that document to the
' host's active file. Afterwards the handler invalidates the ribbon controls so Office asks for
' their state again. Initialize must run before any document event, because those events call
' m_parent, and SetRibbonUI must run before InitKNSystem, which calls m_ribbon directly.
Imports System.Windows.Forms
Imports System.Xml

Public MustInherit Class ConnectBase
    Implements PWOfficeAddIn.CustomEventsProcessorInt

#Region "Class Members"
    '-- Office hosting application
    Protected m_parent As PWOfficeAddInImpl.EventsProcessor = Nothing
    ''' <summary>
    ''' Reads ribbon XML templates and localized strings from this assembly's embedded resources;
    ''' its culture follows SetResourceCulture.
    ''' </summary>
    Protected m_resMgr As New PWOfficeAddInImpl.ResourceManager("DMAddin4Office.res.Resources", "DMAddin4Office.res.LocalizedStrings", System.Reflection.Assembly.GetExecutingAssembly())
    Protected m_ribbon As Microsoft.Office.Core.IRibbonUI = Nothing
    Protected cbrCommandBar As Microsoft.Office.Core.CommandBar
    Protected m_currentFullPath As String
    ''' <summary>
    ''' Index into GetNodeTypes picked in the block-type combo; -1 means nothing is picked yet, and
    ''' GetRibbonComboSelItem and InitKNSystem replace it with m_defaultBlockIndex.
    ''' </summary>
    Protected m_defaultBlockIndex As Integer = 0
    Protected m_currBlockIndex As Integer = -1
    ''' <summary>
    ''' Path of the container last selected or used for a new block; while it is empty,
    ''' GetRibbonCtlSupertipText shows the generic supertip instead.
    ''' </summary>
    Protected containerBtnToolTip As String = ""
    ''' <summary>
    ''' True during CommitChange so the subclasses' WindowActivate handlers ignore any activation
    ''' raised meanwhile and leave m_currentDoc unchanged.
    ''' </summary>
    Protected m_InProgress As Boolean
    ''' <summary>
    ''' Shared, so every instance of every subclass works on the same KNAddinDocument; SetupAddinDoc
    ''' creates it on first use and sets it back to Nothing when user initialization fails.
    ''' </summary>
    Protected Shared m_AddInDoc As KNAddinShared.KNAddinDocument = Nothing
    ''' <summary>
    ''' Keys are lowercased full paths of documents already scanned for invalid legacy objects, and
    ''' values are the counts found; the subclasses remove an entry when its document closes, so a
    ''' reopened document is scanned again.
    ''' </summary>
    Protected m_validatedDocuments As New SortedList
#End Region

#Region "NewLayoutCode"

    ''' <summary>
    ''' After the commit the ribbon is refreshed, because the enabled state of the buttons may have
    ''' changed.
    ''' </summary>
    Public Sub commitBarButton_Click()
        If Not SetupAddinDoc() Then Exit Sub

        m_InProgress = True
        m_AddInDoc.CommitChange()
        m_InProgress = False
        DocumentButtonsSetting()
    End Sub

    Public Sub createBarButton_Click()
        If Not SetupAddinDoc() Then Exit Sub

        Dim nodeTypes As String() = m_AddInDoc.GetNodeTypes
        If nodeTypes Is Nothing Then Exit Sub

        ' The combo selection is used as an index into the same array the combo lists through
        ' GetRibbonComboItemText, so picking the third entry sets nodeTypes(2) as the block type.
        Dim success As Boolean = m_AddInDoc.SetBlockType(nodeTypes(m_currBlockIndex))
        If Not success Then Exit Sub

        m_AddInDoc.CreateBlock()
        ' A new block sets the container path that the container button's supertip then shows.
        containerBtnToolTip = m_AddInDoc.CurrentContainerPath
        DocumentButtonsSetting()
    End Sub

    Public Sub containerBarButton_Click()
        If Not SetupAddinDoc() Then Exit Sub

        ' A failed or cancelled selection clears the tooltip, so the supertip goes back to the
        ' generic text.
        If m_AddInDoc.SelectContainer() Then
            containerBtnToolTip = m_AddInDoc.CurrentContainerPath
        Else
            containerBtnToolTip = ""
        End If
        DocumentButtonsSetting()
    End Sub

    Public Sub analysisBarButton_Click()
        If Not SetupAddinDoc() Then Exit Sub

        m_AddInDoc.EIMViewer("", False, Nothing)
    End Sub


    Public Sub namingBarButton_Click()
        If Not SetupAddinDoc() Then Exit Sub

        m_AddInDoc.Naming()
    End Sub

#End Region

#Region "Custom methods"
    Protected MustOverride Function SetupAddinDoc() As Boolean
    Protected MustOverride Function ExistActiveDocument() As Boolean

    ''' <summary>
    ''' Update the enabled state of the toolbar and menu items.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub DocumentButtonsSetting()
        ' The enabled state is not computed here: invalidating the controls makes Office call
        ' GetRibbonButtonEnabled and the combo callbacks again.
        InvalidateRibbonCtls()
    End Sub

    ''' <summary>
    ''' Runs after a new active document is bound: it resets the block-type choice to the first node
    ''' type and invalidates the combo so it re-reads its items and selection.
    ''' </summary>
    Protected Sub InitKNSystem()
        m_defaultBlockIndex = 0
        m_currBlockIndex = m_defaultBlockIndex
        m_ribbon.InvalidateControl("ObbeRix_block_type")
    End Sub
#End Region

#Region "PWOfficeAddIn.CustomEventsProcessor implementation"
    Public MustOverride Sub Initialize(ByVal officeApplication As Object, ByVal parentEventsProc As Object) Implements PWOfficeAddIn.CustomEventsProcessorInt.Initialize

    ''' <summary>
    ''' Returns the host's ribbon XML with the ObbeRix group from the resources appended to the
    ''' ProjectWise tab; the incoming XML must already contain that tab.
    ''' </summary>
    Public Function GetCustomRibbonUI(ByVal ribbonID As String, ByVal inRibbonXml As String) As String Implements PWOfficeAddIn.CustomEventsProcessorInt.GetCustomRibbonUI
        Dim outRibbonXml As String
        Dim origRibbonXml As New XmlDocument
        Dim extRibbonXml As New XmlDocument
        Dim extRibbonTabNode, extRibbonGroupNode As XmlNode
        Dim extRibbonNs, extRibbonNsLocator As String
        Dim currentXmlExtRibbonNamespaceMgr, extXmlExtRibbonNamespaceMgr As XmlNamespaceManager

        ' The resource key and the namespace bound to prefix w have a default, and both switch
        ' when the input uses the other customUI namespace, so the host XML and the resource XML
        ' are queried under the same namespace.
        extRibbonNs = "Microsoft_Office_Document_14"
        extRibbonNsLocator = "http://schemas.microsoft.com/office/2009/07/customui"
        If inRibbonXml.Contains("http://schemas.microsoft.com/office/2006/01/customui") Then
            extRibbonNs = "Microsoft_Office_Document"
            extRibbonNsLocator = "http://schemas.microsoft.com/office/2006/01/customui"
        End If
        origRibbonXml.LoadXml(inRibbonXml)
        extRibbonXml.LoadXml(m_resMgr.GetParsedString(extRibbonNs))

        ' Each document needs its own manager built from its own name table, with w mapped to the
        ' chosen namespace, or the XPath queries below find nothing.
        currentXmlExtRibbonNamespaceMgr = New XmlNamespaceManager(origRibbonXml.NameTable)
        extXmlExtRibbonNamespaceMgr = New XmlNamespaceManager(extRibbonXml.NameTable)
        currentXmlExtRibbonNamespaceMgr.AddNamespace("w", extRibbonNsLocator)
        extXmlExtRibbonNamespaceMgr.AddNamespace("w", extRibbonNsLocator)

        extRibbonTabNode = origRibbonXml.SelectSingleNode("w:customUI/w:ribbon/w:tabs/w:tab[@idQ='pw:ProjectWiseTab']", currentXmlExtRibbonNamespaceMgr)
        extRibbonGroupNode = extRibbonXml.SelectSingleNode("w:customUI/w:ribbon/w:tabs/w:tab[@idQ='pw:ProjectWiseTab']/w:group[@idQ='pw:ObbeRixGrp']", extXmlExtRibbonNamespaceMgr)
        ' The deep ImportNode copies the group and all its controls into the host document before
        ' appending; appending a node owned by another XmlDocument throws.
        extRibbonTabNode.AppendChild(origRibbonXml.ImportNode(extRibbonGroupNode, True))
        outRibbonXml = origRibbonXml.InnerXml

        Return outRibbonXml
    End Function
    ''' <summary>
    ''' Buttons are enabled only when the parent exists, the active file is a ProjectWise document,
    ''' the shared document exists with a non-blank CurrentUser, and SetupAddinDoc succeeds; the
    ''' cheaper checks run first, and because m_AddInDoc must already exist this callback never
    ''' creates it.
    ''' </summary>
    Public Function GetRibbonButtonEnabled(ByVal control As Microsoft.Office.Core.IRibbonControl) As Boolean Implements PWOfficeAddIn.CustomEventsProcessorInt.GetRibbonButtonEnabled
        If m_parent Is Nothing Then
            Return False
        End If
        If Not m_parent.IsProjectWiseDocument() Then
            Return False
        End If
        If (m_AddInDoc Is Nothing) Then
            Return False
        End If
        If m_AddInDoc.CurrentUser = "" Then
            Return False
        End If

        If Not SetupAddinDoc() Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Sub SetRibbonUI(ByVal ribbonCtl As System.Object) Implements PWOfficeAddIn.CustomEventsProcessorInt.SetRibbonUI
        m_ribbon = DirectCast(ribbonCtl, Microsoft.Office.Core.IRibbonUI)

    End Sub

    ''' <summary>
    ''' Forces Office to query every ObbeRix control again; does nothing until SetRibbonUI has
    ''' stored the ribbon.
    ''' </summary>
    Public Sub InvalidateRibbonCtls() Implements PWOfficeAddIn.CustomEventsProcessorInt.InvalidateRibbonCtls
        If m_ribbon Is Nothing Then Exit Sub
        m_ribbon.InvalidateControl("ObbeRix_commit")
        m_ribbon.InvalidateControl("ObbeRix_container_folder")
        m_ribbon.InvalidateControl("ObbeRix_naming_scheme")
        m_ribbon.InvalidateControl("ObbeRix_navigator")
        m_ribbon.InvalidateControl("ObbeRix_createBlock")
        m_ribbon.InvalidateControl("ObbeRix_block_type")
    End Sub

    ''' <summary>
    ''' Dispatches by control id; the block-type combo has no case because its changes arrive
    ''' through OnRibbonDropDownChange, and unknown ids are ignored.
    ''' </summary>
    Public Sub OnRibbonButtonClick(ByVal control As Microsoft.Office.Core.IRibbonControl) Implements PWOfficeAddIn.CustomEventsProcessorInt.OnRibbonButtonClick
        Dim id As String = control.Id
        Select Case id
            Case "ObbeRix_commit"
                commitBarButton_Click()
            Case "ObbeRix_container_folder"
                containerBarButton_Click()
            Case "ObbeRix_naming_scheme"
                namingBarButton_Click()
            Case "ObbeRix_navigator"
                analysisBarButton_Click()
            Case "ObbeRix_createBlock"
                createBarButton_Click()
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Keeps the ribbon strings and DranoTo.KNSystem on the same culture.
    ''' </summary>
    Public Sub SetResourceCulture(ByVal cultureCode As String) Implements PWOfficeAddIn.CustomEventsProcessorInt.SetResourceCulture
        m_resMgr.SetCulture(cultureCode)
        DranoTo.KNSystem.CultureCode = cultureCode
    End Sub

    ''' <summary>
    ''' The count and the item texts both come from GetNodeTypes; with no shared document or no node
    ''' types the combo is empty.
    ''' </summary>
    Public Function GetRibbonComboCount(ByVal control As Microsoft.Office.Core.IRibbonControl) As Integer Implements PWOfficeAddIn.CustomEventsProcessorInt.GetRibbonComboCount
        If m_AddInDoc Is Nothing Then Return 0

        Dim nodeTypes As String() = m_AddInDoc.GetNodeTypes
        If nodeTypes Is Nothing Then Return 0
        Return nodeTypes.Length
    End Function

    Public Function GetRibbonComboItemText(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal index As Integer) As String Implements PWOfficeAddIn.CustomEventsProcessorInt.GetRibbonComboItemText
        If m_AddInDoc Is Nothing Then Return ""

        Dim nodeTypes As String() = m_AddInDoc.GetNodeTypes
        If nodeTypes Is Nothing Then Return ""
        Return nodeTypes(index)
    End Function

    ''' <summary>
    ''' Only stores the index; createBarButton_Click reads it when a block is created.
    ''' </summary>
    Public Sub OnRibbonDropDownChange(ByVal control As Microsoft.Office.Core.IRibbonControl, ByVal text As String, ByVal index As Integer) Implements PWOfficeAddIn.CustomEventsProcessorInt.OnRibbonDropDownChange
        m_currBlockIndex = index
    End Sub

    Public Function GetRibbonComboSelItem(ByVal control As Microsoft.Office.Core.IRibbonControl) As Integer Implements PWOfficeAddIn.CustomEventsProcessorInt.GetRibbonComboSelItem
        ' The initial -1 is replaced by the default and stored, so later calls return the same
        ' value.
        If 0 > m_currBlockIndex Then
            m_currBlockIndex = m_defaultBlockIndex
        End If
        Return m_currBlockIndex
    End Function

    ''' <summary>
    ''' Only the container button gets a supertip; every other id gets an empty string.
    ''' </summary>
    Public Function GetRibbonCtlSupertipText(ByVal control As Microsoft.Office.Core.IRibbonControl) As String Implements PWOfficeAddIn.CustomEventsProcessorInt.GetRibbonCtlSupertipText
        Dim supertip As String = ""

        Select Case control.Id
            Case "ObbeRix_container_folder"
                If "" = containerBtnToolTip Then
                    supertip = m_resMgr.GetLocalizedString("ObbeRix container folder supertip")
                Else
                    supertip = m_resMgr.GetLocalizedString("ObbeRix selected container") & containerBtnToolTip
                End If
            Case Else
        End Select
        Return supertip
    End Function

    ''' <summary>
    ''' Open, save and save-as all rebind the active document and refresh the ribbon, skipping files
    ''' that are not ProjectWise documents; the result of SetupAddinDoc is not kept because the
    ''' refresh calls GetRibbonButtonEnabled again.
    ''' </summary>
    Public Sub OnDocumentOpened() Implements PWOfficeAddIn.CustomEventsProcessorInt.OnDocumentOpened
        If Not m_parent.IsProjectWiseDocument() Then Exit Sub
        SetupAddinDoc()
        InvalidateRibbonCtls()
    End Sub

    Public Sub OnDocumentSaved() Implements PWOfficeAddIn.CustomEventsProcessorInt.OnDocumentSaved
        If Not m_parent.IsProjectWiseDocument() Then Exit Sub
        SetupAddinDoc()
        InvalidateRibbonCtls()
    End Sub

    Public Sub OnDocumentSavedAs() Implements PWOfficeAddIn.CustomEventsProcessorInt.OnDocumentSavedAs
        If Not m_parent.IsProjectWiseDocument() Then Exit Sub

        SetupAddinDoc()
        InvalidateRibbonCtls()
    End Sub
#End Region

End Class
