' Defines the contract a host application adapter fulfils so legacy objects can be tied to
' documents open in that application. A caller binds a document and project, then reads or sets
' the selected object, display and short text, icons and parameters, and can break links, find
' changed or removed objects, highlight or close objects, and turn an object into a RepositoryDoc.
' The two delegate types have the same signature and take DataGridEnableEventArgs.
Imports System.Drawing

''' <summary>
''' This delegate and the next have identical signatures, so the same handler method fits both.
''' </summary>
Public Delegate Sub EnableUnitCellEventHandler(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)
Public Delegate Sub EnableCellEventHandler(ByVal sender As Object, ByVal e As DataGridEnableEventArgs)

Public Interface ApplicationLinker
    Function BreakLink(ByVal in_object As KNLegacyObject) As Boolean
    Function BreakLinkForOpenDocument(ByVal in_object As KNLegacyObject) As Boolean
    Sub CloseDocument()
    Function DestroyLinkerIcons() As Boolean
    ReadOnly Property CanExtractContent() As Boolean
    Function GetBackgroundColor() As Color
    Function GetClassName() As String
    ''' <summary>
    ''' Returns plain text and also hands back RTF through the ByRef argument, which mirrors the two
    ''' arguments of SetDisplayText.
    ''' </summary>
    Function GetDisplayText(ByRef out_rtf As String) As String
    Function GetDocument() As KNDocument
    Function GetIcon(ByVal in_legObj As KNLegacyObject, ByVal in_iconType As String) As Image
    Function GetLinkerName() As String
    Function UpdateLatestObjectData(ByVal in_object As KNLegacyObject) As Boolean
    ''' <summary>
    ''' The ArrayList is passed ByVal, but it is a reference type, so an implementer can still add
    ''' the affected nodes to the caller's list.
    ''' </summary>
    Function GetSelectedObject(ByVal in_parseText As Boolean, ByVal out_affectedNodes As ArrayList) As KNLegacyObject
    Function GetShortText() As String
    ''' <summary>
    ''' The Boolean result says whether the object changed, and out_removed separately reports
    ''' whether it is gone.
    ''' </summary>
    Function IsObjectChanged(ByVal in_object As KNLegacyObject, ByRef out_removed As Boolean) As Boolean
    Function IsDocumentOpen(ByVal in_document As KNDocument) As Boolean
    Sub SetDisplayText(ByVal in_text As String, ByVal in_rtf As String)
    Sub SetShortText(ByVal in_text As String)
    Sub SetDocument(ByVal Document As KNDocument)
    ''' <summary>
    ''' This overload names the document by folder path and file name, not by a KNDocument.
    ''' </summary>
    Sub SetDocument(ByVal in_path As String, ByVal in_fileName As String)
    Sub SetActiveDocument()
    Sub SetProject(ByVal in_proj As KNProject)
    Function SetSelectedObject(ByVal in_obj As KNLegacyObject, ByVal out_affectedDocument As ArrayList) As Boolean
    Sub ShowObject(ByVal in_object As KNLegacyObject)
    Function DoesApplicationApply(ByVal in_legacyObject As KNLegacyObject, ByVal in_obj As Object) As Boolean
    Sub ExtendMenu(ByVal in_object As KNLegacyObject, ByVal in_menu As Windows.Forms.ContextMenuStrip)
    ''' <summary>
    ''' Builds the repository-side view of a legacy object for the given Repository.
    ''' </summary>
    Function ToRepositoryDoc(ByVal in_object As KNLegacyObject, ByVal rep As Repository) As RepositoryDoc
    Sub CloseObject(ByVal in_object As KNLegacyObject)
    Sub HighlightObjects(ByVal in_objects() As KNLegacyObject)
    Function GetLegacyObjectType() As KNLegacyObjectType
    Sub SetLegacyObjectType(ByVal in_type As KNLegacyObjectType)
    Function WriteAccessRequired() As Boolean
    Function GetParameters() As KNParameters
    Sub SetParameters(ByVal in_para As KNParameters)
End Interface
