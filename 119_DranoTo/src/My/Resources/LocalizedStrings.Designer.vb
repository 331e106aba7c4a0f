Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class LocalizedStrings

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DranoTo.LocalizedStrings", GetType(LocalizedStrings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property AcceptButton() As String
            Get
                Return ResourceManager.GetString("AcceptButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActionLabel() As String
            Get
                Return ResourceManager.GetString("ActionLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AdvancedSearch() As String
            Get
                Return ResourceManager.GetString("AdvancedSearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AllStatuses() As String
            Get
                Return ResourceManager.GetString("AllStatuses", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AlreadyCheckedOut() As String
            Get
                Return ResourceManager.GetString("AlreadyCheckedOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AlreadyExist() As String
            Get
                Return ResourceManager.GetString("AlreadyExist", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AppearancePropertiesLabel() As String
            Get
                Return ResourceManager.GetString("AppearancePropertiesLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AppearanceTabItem() As String
            Get
                Return ResourceManager.GetString("AppearanceTabItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property arrow_left_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_left_green", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property arrow_right_green() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("arrow_right_green", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property AskForBreakLink() As String
            Get
                Return ResourceManager.GetString("AskForBreakLink", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AskForGetLatestVersion() As String
            Get
                Return ResourceManager.GetString("AskForGetLatestVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AskForUpdate() As String
            Get
                Return ResourceManager.GetString("AskForUpdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AskForUpdateSubProject() As String
            Get
                Return ResourceManager.GetString("AskForUpdateSubProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AssociateButton() As String
            Get
                Return ResourceManager.GetString("AssociateButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property b_OutOfDate() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("b_OutOfDate", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockFeature_AllowCondition() As String
            Get
                Return ResourceManager.GetString("BlockFeature_AllowCondition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockFeature_CAD() As String
            Get
                Return ResourceManager.GetString("BlockFeature_CAD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockFeature_InputParameter() As String
            Get
                Return ResourceManager.GetString("BlockFeature_InputParameter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockFeature_ParseText() As String
            Get
                Return ResourceManager.GetString("BlockFeature_ParseText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockFeature_UseText() As String
            Get
                Return ResourceManager.GetString("BlockFeature_UseText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockType_Block() As String
            Get
                Return ResourceManager.GetString("BlockType_Block", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockType_Component() As String
            Get
                Return ResourceManager.GetString("BlockType_Component", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockType_CP() As String
            Get
                Return ResourceManager.GetString("BlockType_CP", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockType_Group() As String
            Get
                Return ResourceManager.GetString("BlockType_Group", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BlockTypeLabel() As String
            Get
                Return ResourceManager.GetString("BlockTypeLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BreakLinkButton() As String
            Get
                Return ResourceManager.GetString("BreakLinkButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BreakLinkWarning() As String
            Get
                Return ResourceManager.GetString("BreakLinkWarning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property btnRelationsApply() As String
            Get
                Return ResourceManager.GetString("btnRelationsApply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemAppListHide() As String
            Get
                Return ResourceManager.GetString("ButtonItemAppListHide", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemAppListShow() As String
            Get
                Return ResourceManager.GetString("ButtonItemAppListShow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemDepthApply() As String
            Get
                Return ResourceManager.GetString("ButtonItemDepthApply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemDepthShowAll() As String
            Get
                Return ResourceManager.GetString("ButtonItemDepthShowAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemFNameHide() As String
            Get
                Return ResourceManager.GetString("ButtonItemFNameHide", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemFNameShow() As String
            Get
                Return ResourceManager.GetString("ButtonItemFNameShow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemHideAll() As String
            Get
                Return ResourceManager.GetString("ButtonItemHideAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemHideHilighted() As String
            Get
                Return ResourceManager.GetString("ButtonItemHideHilighted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemShowAll() As String
            Get
                Return ResourceManager.GetString("ButtonItemShowAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonItemShowHilighted() As String
            Get
                Return ResourceManager.GetString("ButtonItemShowHilighted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ButtonRelationsApply() As String
            Get
                Return ResourceManager.GetString("ButtonRelationsApply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property C3dProjects() As String
            Get
                Return ResourceManager.GetString("C3dProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CancelButton() As String
            Get
                Return ResourceManager.GetString("CancelButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CannotCheckInAllDocument() As String
            Get
                Return ResourceManager.GetString("CannotCheckInAllDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CannotConnectServer() As String
            Get
                Return ResourceManager.GetString("CannotConnectServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CannotMove() As String
            Get
                Return ResourceManager.GetString("CannotMove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cboCommonPractice() As String
            Get
                Return ResourceManager.GetString("cboCommonPractice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cboCurrentView() As String
            Get
                Return ResourceManager.GetString("cboCurrentView", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cboProject() As String
            Get
                Return ResourceManager.GetString("cboProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ChangeAutoUpdate() As String
            Get
                Return ResourceManager.GetString("ChangeAutoUpdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckedOutLinkedDoc() As String
            Get
                Return ResourceManager.GetString("CheckedOutLinkedDoc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckinBeforGetOlderVersion() As String
            Get
                Return ResourceManager.GetString("CheckinBeforGetOlderVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckingProject() As String
            Get
                Return ResourceManager.GetString("CheckingProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckLocal() As String
            Get
                Return ResourceManager.GetString("CheckLocal", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CheckOutProjectFirst() As String
            Get
                Return ResourceManager.GetString("CheckOutProjectFirst", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CircularFormat() As String
            Get
                Return ResourceManager.GetString("CircularFormat", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ClearButton() As String
            Get
                Return ResourceManager.GetString("ClearButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CloseButton() As String
            Get
                Return ResourceManager.GetString("CloseButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CloseDocuments() As String
            Get
                Return ResourceManager.GetString("CloseDocuments", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConditionalColorLabel() As String
            Get
                Return ResourceManager.GetString("ConditionalColorLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConditionLabel() As String
            Get
                Return ResourceManager.GetString("ConditionLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConditionNameLabel() As String
            Get
                Return ResourceManager.GetString("ConditionNameLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConditionsExplorerBarItem() As String
            Get
                Return ResourceManager.GetString("ConditionsExplorerBarItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConditionTooLong() As String
            Get
                Return ResourceManager.GetString("ConditionTooLong", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmSameFile() As String
            Get
                Return ResourceManager.GetString("ConfirmSameFile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConnectServer() As String
            Get
                Return ResourceManager.GetString("ConnectServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContainerBlockUsedByMaps() As String
            Get
                Return ResourceManager.GetString("ContainerBlockUsedByMaps", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContainerNameEmpty() As String
            Get
                Return ResourceManager.GetString("ContainerNameEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContainerNameExists() As String
            Get
                Return ResourceManager.GetString("ContainerNameExists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContainerNameHasInvalidCharacters() As String
            Get
                Return ResourceManager.GetString("ContainerNameHasInvalidCharacters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentExplorerBarItem() As String
            Get
                Return ResourceManager.GetString("ContentExplorerBarItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ContentLabel() As String
            Get
                Return ResourceManager.GetString("ContentLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property cur101() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("cur101", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentEditor() As String
            Get
                Return ResourceManager.GetString("CurrentEditor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentTabItem() As String
            Get
                Return ResourceManager.GetString("CurrentTabItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CustomParametersExplorerBarItem() As String
            Get
                Return ResourceManager.GetString("CustomParametersExplorerBarItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateLabel() As String
            Get
                Return ResourceManager.GetString("DateLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DefaultViewName() As String
            Get
                Return ResourceManager.GetString("DefaultViewName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeleteButton() As String
            Get
                Return ResourceManager.GetString("DeleteButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeselectAllButton() As String
            Get
                Return ResourceManager.GetString("DeselectAllButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DesignMapAccessRight() As String
            Get
                Return ResourceManager.GetString("DesignMapAccessRight", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DesignMapInTestMode() As String
            Get
                Return ResourceManager.GetString("DesignMapInTestMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DirectionLabel() As String
            Get
                Return ResourceManager.GetString("DirectionLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisassociateButton() As String
            Get
                Return ResourceManager.GetString("DisassociateButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DiscardButton() As String
            Get
                Return ResourceManager.GetString("DiscardButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DiscardUploadWarning() As String
            Get
                Return ResourceManager.GetString("DiscardUploadWarning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentInUse() As String
            Get
                Return ResourceManager.GetString("DocumentInUse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentIsOpen() As String
            Get
                Return ResourceManager.GetString("DocumentIsOpen", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentLabel() As String
            Get
                Return ResourceManager.GetString("DocumentLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentRevisionLabel() As String
            Get
                Return ResourceManager.GetString("DocumentRevisionLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentStatus() As String
            Get
                Return ResourceManager.GetString("DocumentStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DocumentVersionDownloaded() As String
            Get
                Return ResourceManager.GetString("DocumentVersionDownloaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property downloadFailed() As String
            Get
                Return ResourceManager.GetString("downloadFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DuplicateParameterName() As String
            Get
                Return ResourceManager.GetString("DuplicateParameterName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EmptyOrNumberParameterName() As String
            Get
                Return ResourceManager.GetString("EmptyOrNumberParameterName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EmptyProjectName() As String
            Get
                Return ResourceManager.GetString("EmptyProjectName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_BlockTypeXML() As String
            Get
                Return ResourceManager.GetString("Error_BlockTypeXML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_LinkTypeXML() As String
            Get
                Return ResourceManager.GetString("Error_LinkTypeXML", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Error_NoDBConn() As String
            Get
                Return ResourceManager.GetString("Error_NoDBConn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorLoadUnit() As String
            Get
                Return ResourceManager.GetString("ErrorLoadUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrReadingDM() As String
            Get
                Return ResourceManager.GetString("ErrReadingDM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExitButton() As String
            Get
                Return ResourceManager.GetString("ExitButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExplorerBarGroupCircularRelations() As String
            Get
                Return ResourceManager.GetString("ExplorerBarGroupCircularRelations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExplorerBarGroupItemAppFilter() As String
            Get
                Return ResourceManager.GetString("ExplorerBarGroupItemAppFilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExplorerBarGroupItemBlockFilter() As String
            Get
                Return ResourceManager.GetString("ExplorerBarGroupItemBlockFilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExplorerBarGroupItemBlocks() As String
            Get
                Return ResourceManager.GetString("ExplorerBarGroupItemBlocks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExplorerBarGroupItemFileNameFilter() As String
            Get
                Return ResourceManager.GetString("ExplorerBarGroupItemFileNameFilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExplorerBarGroupItemNestingFilter() As String
            Get
                Return ResourceManager.GetString("ExplorerBarGroupItemNestingFilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExplorerBarGroupItemRelations() As String
            Get
                Return ResourceManager.GetString("ExplorerBarGroupItemRelations", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ExpressionIsEmpty() As String
            Get
                Return ResourceManager.GetString("ExpressionIsEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FailedToAddDocument() As String
            Get
                Return ResourceManager.GetString("FailedToAddDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FieldEmpty() As String
            Get
                Return ResourceManager.GetString("FieldEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FilterAlreadyExists() As String
            Get
                Return ResourceManager.GetString("FilterAlreadyExists", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FindWholeWordOnlyCheckBox() As String
            Get
                Return ResourceManager.GetString("FindWholeWordOnlyCheckBox", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderIsEmpty() As String
            Get
                Return ResourceManager.GetString("FolderIsEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderNameEmpty() As String
            Get
                Return ResourceManager.GetString("FolderNameEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderNameExistsInContainer() As String
            Get
                Return ResourceManager.GetString("FolderNameExistsInContainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FolderNameHasInvalidCharacters() As String
            Get
                Return ResourceManager.GetString("FolderNameHasInvalidCharacters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property functionNotSupported() As String
            Get
                Return ResourceManager.GetString("functionNotSupported", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GetButton() As String
            Get
                Return ResourceManager.GetString("GetButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupFeature_CanEdit() As String
            Get
                Return ResourceManager.GetString("GroupFeature_CanEdit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupFeature_CanExpand() As String
            Get
                Return ResourceManager.GetString("GroupFeature_CanExpand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupFeature_CanRelease() As String
            Get
                Return ResourceManager.GetString("GroupFeature_CanRelease", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupFeature_CanUngroup() As String
            Get
                Return ResourceManager.GetString("GroupFeature_CanUngroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property headerName() As String
            Get
                Return ResourceManager.GetString("headerName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property headerSelect() As String
            Get
                Return ResourceManager.GetString("headerSelect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property headerUnit() As String
            Get
                Return ResourceManager.GetString("headerUnit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property headerValue() As String
            Get
                Return ResourceManager.GetString("headerValue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property HistoryTabItem() As String
            Get
                Return ResourceManager.GetString("HistoryTabItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IllegalChar() As String
            Get
                Return ResourceManager.GetString("IllegalChar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IllegalChars() As String
            Get
                Return ResourceManager.GetString("IllegalChars", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IncludeSubProjectCheckBox() As String
            Get
                Return ResourceManager.GetString("IncludeSubProjectCheckBox", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputCMPFolderName() As String
            Get
                Return ResourceManager.GetString("InputCMPFolderName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputCMPName() As String
            Get
                Return ResourceManager.GetString("InputCMPName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputContainerName() As String
            Get
                Return ResourceManager.GetString("InputContainerName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputDesignMapName() As String
            Get
                Return ResourceManager.GetString("InputDesignMapName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputFolderName() As String
            Get
                Return ResourceManager.GetString("InputFolderName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputLoginInfo() As String
            Get
                Return ResourceManager.GetString("InputLoginInfo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputNewDesignMapName() As String
            Get
                Return ResourceManager.GetString("InputNewDesignMapName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InputProjectName() As String
            Get
                Return ResourceManager.GetString("InputProjectName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InsertParameterLabel() As String
            Get
                Return ResourceManager.GetString("InsertParameterLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidChars() As String
            Get
                Return ResourceManager.GetString("InvalidChars", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidDMName() As String
            Get
                Return ResourceManager.GetString("InvalidDMName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidDocumentName() As String
            Get
                Return ResourceManager.GetString("InvalidDocumentName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidProjectName() As String
            Get
                Return ResourceManager.GetString("InvalidProjectName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvertSelection() As String
            Get
                Return ResourceManager.GetString("InvertSelection", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvertVisible() As String
            Get
                Return ResourceManager.GetString("InvertVisible", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KDMFilterApply() As String
            Get
                Return ResourceManager.GetString("KDMFilterApply", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KDMFilterCheckAll() As String
            Get
                Return ResourceManager.GetString("KDMFilterCheckAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KDMFilterDepth() As String
            Get
                Return ResourceManager.GetString("KDMFilterDepth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property KDMFilterGroup() As String
            Get
                Return ResourceManager.GetString("KDMFilterGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LastestVersionDownloaded() As String
            Get
                Return ResourceManager.GetString("LastestVersionDownloaded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblAutoUpdate() As String
            Get
                Return ResourceManager.GetString("lblAutoUpdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblBlockBorder() As String
            Get
                Return ResourceManager.GetString("lblBlockBorder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblBlockColor() As String
            Get
                Return ResourceManager.GetString("lblBlockColor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblBlockText() As String
            Get
                Return ResourceManager.GetString("lblBlockText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblBorderColor() As String
            Get
                Return ResourceManager.GetString("lblBorderColor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblBorderDashStyle() As String
            Get
                Return ResourceManager.GetString("lblBorderDashStyle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblBorderWidth() As String
            Get
                Return ResourceManager.GetString("lblBorderWidth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblConditionalColor() As String
            Get
                Return ResourceManager.GetString("lblConditionalColor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblFont() As String
            Get
                Return ResourceManager.GetString("lblFont", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblGradientColor() As String
            Get
                Return ResourceManager.GetString("lblGradientColor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblGradientMode() As String
            Get
                Return ResourceManager.GetString("lblGradientMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblShowGradient() As String
            Get
                Return ResourceManager.GetString("lblShowGradient", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property lblTextColor() As String
            Get
                Return ResourceManager.GetString("lblTextColor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkedToLabel() As String
            Get
                Return ResourceManager.GetString("LinkedToLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkHistoryTabItem() As String
            Get
                Return ResourceManager.GetString("LinkHistoryTabItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinksLabel() As String
            Get
                Return ResourceManager.GetString("LinksLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LoadRepositoryFail() As String
            Get
                Return ResourceManager.GetString("LoadRepositoryFail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property localServerUnprepared() As String
            Get
                Return ResourceManager.GetString("localServerUnprepared", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MatchCaseCheckBox() As String
            Get
                Return ResourceManager.GetString("MatchCaseCheckBox", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MissignApplicationLinkers() As String
            Get
                Return ResourceManager.GetString("MissignApplicationLinkers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ModifiedByLabel() As String
            Get
                Return ResourceManager.GetString("ModifiedByLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ModifiedTimeLabel() As String
            Get
                Return ResourceManager.GetString("ModifiedTimeLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ModifiedWarning() As String
            Get
                Return ResourceManager.GetString("ModifiedWarning", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ModifyLabel() As String
            Get
                Return ResourceManager.GetString("ModifyLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_ContinueLoadingCircularReferences() As String
            Get
                Return ResourceManager.GetString("MSG_ContinueLoadingCircularReferences", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_ContinueSearchCircularReferences() As String
            Get
                Return ResourceManager.GetString("MSG_ContinueSearchCircularReferences", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_DoNotAskAgain() As String
            Get
                Return ResourceManager.GetString("MSG_DoNotAskAgain", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_NoDocumentsFound() As String
            Get
                Return ResourceManager.GetString("MSG_NoDocumentsFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_Title() As String
            Get
                Return ResourceManager.GetString("MSG_Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_Title_Continue() As String
            Get
                Return ResourceManager.GetString("MSG_Title_Continue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MSG_Title_Continue1() As String
            Get
                Return ResourceManager.GetString("MSG_Title_Continue1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgCannotSyncMissingObj() As String
            Get
                Return ResourceManager.GetString("msgCannotSyncMissingObj", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgDocInWrongProject() As String
            Get
                Return ResourceManager.GetString("msgDocInWrongProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgFailedToCheckOut() As String
            Get
                Return ResourceManager.GetString("msgFailedToCheckOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property msgNotPWDocument() As String
            Get
                Return ResourceManager.GetString("msgNotPWDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NameLabel() As String
            Get
                Return ResourceManager.GetString("NameLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NameTooLong() As String
            Get
                Return ResourceManager.GetString("NameTooLong", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NeedNewerVersion() As String
            Get
                Return ResourceManager.GetString("NeedNewerVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NeedRefresh() As String
            Get
                Return ResourceManager.GetString("NeedRefresh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property needUpload() As String
            Get
                Return ResourceManager.GetString("needUpload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewButton() As String
            Get
                Return ResourceManager.GetString("NewButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NewLabel() As String
            Get
                Return ResourceManager.GetString("NewLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoAccessRight() As String
            Get
                Return ResourceManager.GetString("NoAccessRight", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoCyclicLinksAllowed() As String
            Get
                Return ResourceManager.GetString("NoCyclicLinksAllowed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NodeNotInDesignMap() As String
            Get
                Return ResourceManager.GetString("NodeNotInDesignMap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NodeOutOfDateCannotUpdate() As String
            Get
                Return ResourceManager.GetString("NodeOutOfDateCannotUpdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDesignMapSelected() As String
            Get
                Return ResourceManager.GetString("NoDesignMapSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoMajorRevisionSet() As String
            Get
                Return ResourceManager.GetString("NoMajorRevisionSet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoParameterToImport() As String
            Get
                Return ResourceManager.GetString("NoParameterToImport", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NothingSelected() As String
            Get
                Return ResourceManager.GetString("NothingSelected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotInstalled() As String
            Get
                Return ResourceManager.GetString("NotInstalled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotSupportedInTestMode() As String
            Get
                Return ResourceManager.GetString("NotSupportedInTestMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotSupproted() As String
            Get
                Return ResourceManager.GetString("NotSupproted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoUserLoggedIn() As String
            Get
                Return ResourceManager.GetString("NoUserLoggedIn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OKButton() As String
            Get
                Return ResourceManager.GetString("OKButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OnExpressionLabel() As String
            Get
                Return ResourceManager.GetString("OnExpressionLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OpenLinkedDocumentTT() As String
            Get
                Return ResourceManager.GetString("OpenLinkedDocumentTT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OpenReadOnly() As String
            Get
                Return ResourceManager.GetString("OpenReadOnly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OpenReadOnlyMode() As String
            Get
                Return ResourceManager.GetString("OpenReadOnlyMode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OperationFailed() As String
            Get
                Return ResourceManager.GetString("OperationFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OverwriteCAD() As String
            Get
                Return ResourceManager.GetString("OverwriteCAD", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ParameterNameDuplicated() As String
            Get
                Return ResourceManager.GetString("ParameterNameDuplicated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ParametersExplorerBarItem() As String
            Get
                Return ResourceManager.GetString("ParametersExplorerBarItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ParameterUnitMismatch() As String
            Get
                Return ResourceManager.GetString("ParameterUnitMismatch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ParamsWillNotBeExtracted() As String
            Get
                Return ResourceManager.GetString("ParamsWillNotBeExtracted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PDMNotFound() As String
            Get
                Return ResourceManager.GetString("PDMNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrefixMustBeChar() As String
            Get
                Return ResourceManager.GetString("PrefixMustBeChar", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PressAndHoldCTRL() As String
            Get
                Return ResourceManager.GetString("PressAndHoldCTRL", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProductTitleFull() As String
            Get
                Return ResourceManager.GetString("ProductTitleFull", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProductTitleLong() As String
            Get
                Return ResourceManager.GetString("ProductTitleLong", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProductTitleShort() As String
            Get
                Return ResourceManager.GetString("ProductTitleShort", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ProjectNameLabel() As String
            Get
                Return ResourceManager.GetString("ProjectNameLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrompCreateProject() As String
            Get
                Return ResourceManager.GetString("PrompCreateProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PromptCheckOut() As String
            Get
                Return ResourceManager.GetString("PromptCheckOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RationaleLabel() As String
            Get
                Return ResourceManager.GetString("RationaleLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rbEqual() As String
            Get
                Return ResourceManager.GetString("rbEqual", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rbLess() As String
            Get
                Return ResourceManager.GetString("rbLess", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property rbLessOrEqual() As String
            Get
                Return ResourceManager.GetString("rbLessOrEqual", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReadOnlyNode() As String
            Get
                Return ResourceManager.GetString("ReadOnlyNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelationKDM() As String
            Get
                Return ResourceManager.GetString("RelationKDM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelationLinkSet() As String
            Get
                Return ResourceManager.GetString("RelationLinkSet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelationModels() As String
            Get
                Return ResourceManager.GetString("RelationModels", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelationRefBy() As String
            Get
                Return ResourceManager.GetString("RelationRefBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelationReference() As String
            Get
                Return ResourceManager.GetString("RelationReference", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelationRefTo() As String
            Get
                Return ResourceManager.GetString("RelationRefTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RelationSet() As String
            Get
                Return ResourceManager.GetString("RelationSet", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property reloadAllProjects() As String
            Get
                Return ResourceManager.GetString("reloadAllProjects", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveAccessRight() As String
            Get
                Return ResourceManager.GetString("RemoveAccessRight", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveButton() As String
            Get
                Return ResourceManager.GetString("RemoveButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveContainerNode() As String
            Get
                Return ResourceManager.GetString("RemoveContainerNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveDesignMap() As String
            Get
                Return ResourceManager.GetString("RemoveDesignMap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveLabel() As String
            Get
                Return ResourceManager.GetString("RemoveLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveLocalCopy() As String
            Get
                Return ResourceManager.GetString("RemoveLocalCopy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveLocalCopyRecursively() As String
            Get
                Return ResourceManager.GetString("RemoveLocalCopyRecursively", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveMenuItem() As String
            Get
                Return ResourceManager.GetString("RemoveMenuItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveProject() As String
            Get
                Return ResourceManager.GetString("RemoveProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RemoveRule() As String
            Get
                Return ResourceManager.GetString("RemoveRule", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetAllButton() As String
            Get
                Return ResourceManager.GetString("ResetAllButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetButton() As String
            Get
                Return ResourceManager.GetString("ResetButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ResetImpactMenuItem() As String
            Get
                Return ResourceManager.GetString("ResetImpactMenuItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RevertChangesYesNo() As String
            Get
                Return ResourceManager.GetString("RevertChangesYesNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RevisionIsLowerThanCurent() As String
            Get
                Return ResourceManager.GetString("RevisionIsLowerThanCurent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RevisionLabel() As String
            Get
                Return ResourceManager.GetString("RevisionLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RevisionsLabel() As String
            Get
                Return ResourceManager.GetString("RevisionsLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SameProject() As String
            Get
                Return ResourceManager.GetString("SameProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaveBeforeCheckIn() As String
            Get
                Return ResourceManager.GetString("SaveBeforeCheckIn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SaveButton() As String
            Get
                Return ResourceManager.GetString("SaveButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SchemeCannotBeginWithNum() As String
            Get
                Return ResourceManager.GetString("SchemeCannotBeginWithNum", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchButton() As String
            Get
                Return ResourceManager.GetString("SearchButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchForLabel() As String
            Get
                Return ResourceManager.GetString("SearchForLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchInLabel() As String
            Get
                Return ResourceManager.GetString("SearchInLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchResultsLabel() As String
            Get
                Return ResourceManager.GetString("SearchResultsLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchScopeLabel() As String
            Get
                Return ResourceManager.GetString("SearchScopeLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectAllButton() As String
            Get
                Return ResourceManager.GetString("SelectAllButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectAttributesTitle() As String
            Get
                Return ResourceManager.GetString("SelectAttributesTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectFolder() As String
            Get
                Return ResourceManager.GetString("SelectFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectLinkAttributesLabel() As String
            Get
                Return ResourceManager.GetString("SelectLinkAttributesLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectMatchParameter() As String
            Get
                Return ResourceManager.GetString("SelectMatchParameter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectSingleParameter() As String
            Get
                Return ResourceManager.GetString("SelectSingleParameter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ServerError() As String
            Get
                Return ResourceManager.GetString("ServerError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowImpactMenuItem() As String
            Get
                Return ResourceManager.GetString("ShowImpactMenuItem", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowRationaleButton() As String
            Get
                Return ResourceManager.GetString("ShowRationaleButton", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property statusCheching() As String
            Get
                Return ResourceManager.GetString("statusCheching", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StatusLabel() As String
            Get
                Return ResourceManager.GetString("StatusLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property statusRemoved() As String
            Get
                Return ResourceManager.GetString("statusRemoved", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property statusUpdatingLinkedDocument() As String
            Get
                Return ResourceManager.GetString("statusUpdatingLinkedDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property statusUpdatingServer() As String
            Get
                Return ResourceManager.GetString("statusUpdatingServer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property str_DocumentMissing() As String
            Get
                Return ResourceManager.GetString("str_DocumentMissing", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strActionCreate() As String
            Get
                Return ResourceManager.GetString("strActionCreate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strActionRemove() As String
            Get
                Return ResourceManager.GetString("strActionRemove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAdd() As String
            Get
                Return ResourceManager.GetString("strAdd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddAs() As String
            Get
                Return ResourceManager.GetString("strAddAs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddContainer() As String
            Get
                Return ResourceManager.GetString("strAddContainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddContainerBrowse() As String
            Get
                Return ResourceManager.GetString("strAddContainerBrowse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddedAt() As String
            Get
                Return ResourceManager.GetString("strAddedAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddedBy() As String
            Get
                Return ResourceManager.GetString("strAddedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddFolder() As String
            Get
                Return ResourceManager.GetString("strAddFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddLinkAt() As String
            Get
                Return ResourceManager.GetString("strAddLinkAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddNodeAt() As String
            Get
                Return ResourceManager.GetString("strAddNodeAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddParamPair() As String
            Get
                Return ResourceManager.GetString("strAddParamPair", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddToComponent() As String
            Get
                Return ResourceManager.GetString("strAddToComponent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAddToGroup() As String
            Get
                Return ResourceManager.GetString("strAddToGroup", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAffectedDocs() As String
            Get
                Return ResourceManager.GetString("strAffectedDocs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAll() As String
            Get
                Return ResourceManager.GetString("strAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAnd() As String
            Get
                Return ResourceManager.GetString("strAnd", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAssignedParamPairs() As String
            Get
                Return ResourceManager.GetString("strAssignedParamPairs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAssignParam() As String
            Get
                Return ResourceManager.GetString("strAssignParam", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAssocDocsToCheckIn() As String
            Get
                Return ResourceManager.GetString("strAssocDocsToCheckIn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAttributes() As String
            Get
                Return ResourceManager.GetString("strAttributes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAttributeTypeName() As String
            Get
                Return ResourceManager.GetString("strAttributeTypeName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAuthor() As String
            Get
                Return ResourceManager.GetString("strAuthor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strAvailableParams() As String
            Get
                Return ResourceManager.GetString("strAvailableParams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strBackupBeforeDownload() As String
            Get
                Return ResourceManager.GetString("strBackupBeforeDownload", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strBlock() As String
            Get
                Return ResourceManager.GetString("strBlock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strBlocks() As String
            Get
                Return ResourceManager.GetString("strBlocks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strBoth() As String
            Get
                Return ResourceManager.GetString("strBoth", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCannotTransferOwner() As String
            Get
                Return ResourceManager.GetString("strCannotTransferOwner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCaseSensitive() As String
            Get
                Return ResourceManager.GetString("strCaseSensitive", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCheckInAssocDocs() As String
            Get
                Return ResourceManager.GetString("strCheckInAssocDocs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCheckinDocument() As String
            Get
                Return ResourceManager.GetString("strCheckinDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCheckingInDoc() As String
            Get
                Return ResourceManager.GetString("strCheckingInDoc", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCOedBy() As String
            Get
                Return ResourceManager.GetString("strCOedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCollapse() As String
            Get
                Return ResourceManager.GetString("strCollapse", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strComment() As String
            Get
                Return ResourceManager.GetString("strComment", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strComponent() As String
            Get
                Return ResourceManager.GetString("strComponent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCondition() As String
            Get
                Return ResourceManager.GetString("strCondition", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strConfirmDocument() As String
            Get
                Return ResourceManager.GetString("strConfirmDocument", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strConnect() As String
            Get
                Return ResourceManager.GetString("strConnect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strContainer() As String
            Get
                Return ResourceManager.GetString("strContainer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strContainersTreeNode() As String
            Get
                Return ResourceManager.GetString("strContainersTreeNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strContainingDMs() As String
            Get
                Return ResourceManager.GetString("strContainingDMs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strContains() As String
            Get
                Return ResourceManager.GetString("strContains", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strContent() As String
            Get
                Return ResourceManager.GetString("strContent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCPM() As String
            Get
                Return ResourceManager.GetString("strCPM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCPMFolder() As String
            Get
                Return ResourceManager.GetString("strCPMFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCPMsTreeNode() As String
            Get
                Return ResourceManager.GetString("strCPMsTreeNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCreate() As String
            Get
                Return ResourceManager.GetString("strCreate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCreateNewDesignMap() As String
            Get
                Return ResourceManager.GetString("strCreateNewDesignMap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCreateTime() As String
            Get
                Return ResourceManager.GetString("strCreateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCriteria() As String
            Get
                Return ResourceManager.GetString("strCriteria", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCurrentViewTreeNode() As String
            Get
                Return ResourceManager.GetString("strCurrentViewTreeNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strCustomParameters() As String
            Get
                Return ResourceManager.GetString("strCustomParameters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDataChanged() As String
            Get
                Return ResourceManager.GetString("strDataChanged", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDate() As String
            Get
                Return ResourceManager.GetString("strDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDefParamsOutOfDate() As String
            Get
                Return ResourceManager.GetString("strDefParamsOutOfDate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDesignBlock() As String
            Get
                Return ResourceManager.GetString("strDesignBlock", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDesignBlockUpdate() As String
            Get
                Return ResourceManager.GetString("strDesignBlockUpdate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDesignMapName() As String
            Get
                Return ResourceManager.GetString("strDesignMapName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDesignMapsTreeNode() As String
            Get
                Return ResourceManager.GetString("strDesignMapsTreeNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDocAttrUpdateFailed() As String
            Get
                Return ResourceManager.GetString("strDocAttrUpdateFailed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDocHasTheSameName() As String
            Get
                Return ResourceManager.GetString("strDocHasTheSameName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDocsAlreadyCheckedOut() As String
            Get
                Return ResourceManager.GetString("strDocsAlreadyCheckedOut", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDocsNeedCheckout() As String
            Get
                Return ResourceManager.GetString("strDocsNeedCheckout", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDocumentAttributes() As String
            Get
                Return ResourceManager.GetString("strDocumentAttributes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDocumentHistory() As String
            Get
                Return ResourceManager.GetString("strDocumentHistory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDocumentSearch() As String
            Get
                Return ResourceManager.GetString("strDocumentSearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDone() As String
            Get
                Return ResourceManager.GetString("strDone", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strDown() As String
            Get
                Return ResourceManager.GetString("strDown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strEditor() As String
            Get
                Return ResourceManager.GetString("strEditor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strExpand() As String
            Get
                Return ResourceManager.GetString("strExpand", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strExtractParams() As String
            Get
                Return ResourceManager.GetString("strExtractParams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strFolder() As String
            Get
                Return ResourceManager.GetString("strFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strFrom() As String
            Get
                Return ResourceManager.GetString("strFrom", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strFromNode() As String
            Get
                Return ResourceManager.GetString("strFromNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strHiddenBlocks() As String
            Get
                Return ResourceManager.GetString("strHiddenBlocks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strHide() As String
            Get
                Return ResourceManager.GetString("strHide", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strHistory() As String
            Get
                Return ResourceManager.GetString("strHistory", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strIdentifiedParams() As String
            Get
                Return ResourceManager.GetString("strIdentifiedParams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strIfExpression() As String
            Get
                Return ResourceManager.GetString("strIfExpression", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strImpactedReason() As String
            Get
                Return ResourceManager.GetString("strImpactedReason", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strIN() As String
            Get
                Return ResourceManager.GetString("strIN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strIs() As String
            Get
                Return ResourceManager.GetString("strIs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strLink() As String
            Get
                Return ResourceManager.GetString("strLink", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strLinkDesignBlockInComponent() As String
            Get
                Return ResourceManager.GetString("strLinkDesignBlockInComponent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strLinker() As String
            Get
                Return ResourceManager.GetString("strLinker", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strLinkerRequired() As String
            Get
                Return ResourceManager.GetString("strLinkerRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strLinks() As String
            Get
                Return ResourceManager.GetString("strLinks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strLinkType() As String
            Get
                Return ResourceManager.GetString("strLinkType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strLocalVersion() As String
            Get
                Return ResourceManager.GetString("strLocalVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strMachine() As String
            Get
                Return ResourceManager.GetString("strMachine", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strMajor() As String
            Get
                Return ResourceManager.GetString("strMajor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strManageCPM() As String
            Get
                Return ResourceManager.GetString("strManageCPM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strMinor() As String
            Get
                Return ResourceManager.GetString("strMinor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strModifyNodeAt() As String
            Get
                Return ResourceManager.GetString("strModifyNodeAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strMoveTo() As String
            Get
                Return ResourceManager.GetString("strMoveTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strName() As String
            Get
                Return ResourceManager.GetString("strName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNameIsEmpty() As String
            Get
                Return ResourceManager.GetString("strNameIsEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNameRequired() As String
            Get
                Return ResourceManager.GetString("strNameRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNamingScheme() As String
            Get
                Return ResourceManager.GetString("strNamingScheme", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNewCPM() As String
            Get
                Return ResourceManager.GetString("strNewCPM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNewCriteria() As String
            Get
                Return ResourceManager.GetString("strNewCriteria", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNewFolder() As String
            Get
                Return ResourceManager.GetString("strNewFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNo() As String
            Get
                Return ResourceManager.GetString("strNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNotAvailable() As String
            Get
                Return ResourceManager.GetString("strNotAvailable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNotContains() As String
            Get
                Return ResourceManager.GetString("strNotContains", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNotIs() As String
            Get
                Return ResourceManager.GetString("strNotIs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strNumber() As String
            Get
                Return ResourceManager.GetString("strNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strObjectsAffectMe() As String
            Get
                Return ResourceManager.GetString("strObjectsAffectMe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strObjectsIAffect() As String
            Get
                Return ResourceManager.GetString("strObjectsIAffect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strOpenCPM() As String
            Get
                Return ResourceManager.GetString("strOpenCPM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strOpenDM() As String
            Get
                Return ResourceManager.GetString("strOpenDM", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strOperator() As String
            Get
                Return ResourceManager.GetString("strOperator", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strOpIsEmpty() As String
            Get
                Return ResourceManager.GetString("strOpIsEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strOr() As String
            Get
                Return ResourceManager.GetString("strOr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strOther() As String
            Get
                Return ResourceManager.GetString("strOther", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strOUT() As String
            Get
                Return ResourceManager.GetString("strOUT", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strParameters() As String
            Get
                Return ResourceManager.GetString("strParameters", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strParamToAssign() As String
            Get
                Return ResourceManager.GetString("strParamToAssign", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strPlace() As String
            Get
                Return ResourceManager.GetString("strPlace", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strPlaceCommonPractice() As String
            Get
                Return ResourceManager.GetString("strPlaceCommonPractice", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strPrefix() As String
            Get
                Return ResourceManager.GetString("strPrefix", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strPrevAssignedParams() As String
            Get
                Return ResourceManager.GetString("strPrevAssignedParams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strPrevAssignedParams1() As String
            Get
                Return ResourceManager.GetString("strPrevAssignedParams1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strProject() As String
            Get
                Return ResourceManager.GetString("strProject", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strProjectsContainers() As String
            Get
                Return ResourceManager.GetString("strProjectsContainers", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strReadOnly() As String
            Get
                Return ResourceManager.GetString("strReadOnly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRefresh() As String
            Get
                Return ResourceManager.GetString("strRefresh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRemove() As String
            Get
                Return ResourceManager.GetString("strRemove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRemove1() As String
            Get
                Return ResourceManager.GetString("strRemove1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRemoveLinkAt() As String
            Get
                Return ResourceManager.GetString("strRemoveLinkAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRemoveNodeAt() As String
            Get
                Return ResourceManager.GetString("strRemoveNodeAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRename() As String
            Get
                Return ResourceManager.GetString("strRename", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRequirementText() As String
            Get
                Return ResourceManager.GetString("strRequirementText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strResult() As String
            Get
                Return ResourceManager.GetString("strResult", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strRevision() As String
            Get
                Return ResourceManager.GetString("strRevision", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSameFiles() As String
            Get
                Return ResourceManager.GetString("strSameFiles", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSearching() As String
            Get
                Return ResourceManager.GetString("strSearching", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSelectContainerFolder() As String
            Get
                Return ResourceManager.GetString("strSelectContainerFolder", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSelectParams() As String
            Get
                Return ResourceManager.GetString("strSelectParams", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSelectParamsToTransfer() As String
            Get
                Return ResourceManager.GetString("strSelectParamsToTransfer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strServerVersion() As String
            Get
                Return ResourceManager.GetString("strServerVersion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSetConditionalColor() As String
            Get
                Return ResourceManager.GetString("strSetConditionalColor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSetNamingScheme() As String
            Get
                Return ResourceManager.GetString("strSetNamingScheme", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSetStatus() As String
            Get
                Return ResourceManager.GetString("strSetStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSetting() As String
            Get
                Return ResourceManager.GetString("strSetting", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strSetUpCustomFilter() As String
            Get
                Return ResourceManager.GetString("strSetUpCustomFilter", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strShow() As String
            Get
                Return ResourceManager.GetString("strShow", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strShowAll() As String
            Get
                Return ResourceManager.GetString("strShowAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strShowColor() As String
            Get
                Return ResourceManager.GetString("strShowColor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strShowThisOnly() As String
            Get
                Return ResourceManager.GetString("strShowThisOnly", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strStatus() As String
            Get
                Return ResourceManager.GetString("strStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strTo() As String
            Get
                Return ResourceManager.GetString("strTo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strToNode() As String
            Get
                Return ResourceManager.GetString("strToNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strType() As String
            Get
                Return ResourceManager.GetString("strType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strTypeName() As String
            Get
                Return ResourceManager.GetString("strTypeName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strTypeRequired() As String
            Get
                Return ResourceManager.GetString("strTypeRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strTypes() As String
            Get
                Return ResourceManager.GetString("strTypes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strUndefined() As String
            Get
                Return ResourceManager.GetString("strUndefined", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strUndoParamAssign() As String
            Get
                Return ResourceManager.GetString("strUndoParamAssign", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strUnknown() As String
            Get
                Return ResourceManager.GetString("strUnknown", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strUp() As String
            Get
                Return ResourceManager.GetString("strUp", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strUpdateLinkAt() As String
            Get
                Return ResourceManager.GetString("strUpdateLinkAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strUser() As String
            Get
                Return ResourceManager.GetString("strUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strValue() As String
            Get
                Return ResourceManager.GetString("strValue", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strValueIsEmpty() As String
            Get
                Return ResourceManager.GetString("strValueIsEmpty", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strValueRequired() As String
            Get
                Return ResourceManager.GetString("strValueRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strVariables() As String
            Get
                Return ResourceManager.GetString("strVariables", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strView() As String
            Get
                Return ResourceManager.GetString("strView", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strVisibleBlocks() As String
            Get
                Return ResourceManager.GetString("strVisibleBlocks", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strWhoAffectsMe() As String
            Get
                Return ResourceManager.GetString("strWhoAffectsMe", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strWhomIAffect() As String
            Get
                Return ResourceManager.GetString("strWhomIAffect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property strYes() As String
            Get
                Return ResourceManager.GetString("strYes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ToolTipBreakLink() As String
            Get
                Return ResourceManager.GetString("ToolTipBreakLink", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TypeHere() As String
            Get
                Return ResourceManager.GetString("TypeHere", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TypeLabel() As String
            Get
                Return ResourceManager.GetString("TypeLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property updatingNode() As String
            Get
                Return ResourceManager.GetString("updatingNode", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UsedByDesignMap() As String
            Get
                Return ResourceManager.GetString("UsedByDesignMap", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserNameNotFound() As String
            Get
                Return ResourceManager.GetString("UserNameNotFound", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UserNotExists() As String
            Get
                Return ResourceManager.GetString("UserNotExists", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
