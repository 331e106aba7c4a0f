namespace Bentley.ECOM.ProjectWiseProvider {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class LocalizedStrings {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal LocalizedStrings() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("Bentley.ECOM.ProjectWiseProvider.LocalizedStrings", typeof(LocalizedStrings).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        internal static string CategoryDescription_Attributes {
            get {
                return ResourceManager.GetString("CategoryDescription_Attributes", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_CodeAdditional {
            get {
                return ResourceManager.GetString("CategoryDescription_CodeAdditional", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_CodeParts {
            get {
                return ResourceManager.GetString("CategoryDescription_CodeParts", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_CodePreview {
            get {
                return ResourceManager.GetString("CategoryDescription_CodePreview", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_Document {
            get {
                return ResourceManager.GetString("CategoryDescription_Document", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_File {
            get {
                return ResourceManager.GetString("CategoryDescription_File", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_Folder {
            get {
                return ResourceManager.GetString("CategoryDescription_Folder", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_FolderStatistics {
            get {
                return ResourceManager.GetString("CategoryDescription_FolderStatistics", resourceCulture);
            }
        }
        
        internal static string CategoryDescription_MoreAttributes {
            get {
                return ResourceManager.GetString("CategoryDescription_MoreAttributes", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_Attributes {
            get {
                return ResourceManager.GetString("CategoryLabel_Attributes", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_CodeAdditional {
            get {
                return ResourceManager.GetString("CategoryLabel_CodeAdditional", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_CodeParts {
            get {
                return ResourceManager.GetString("CategoryLabel_CodeParts", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_CodePreview {
            get {
                return ResourceManager.GetString("CategoryLabel_CodePreview", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_Document {
            get {
                return ResourceManager.GetString("CategoryLabel_Document", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_File {
            get {
                return ResourceManager.GetString("CategoryLabel_File", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_Folder {
            get {
                return ResourceManager.GetString("CategoryLabel_Folder", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_FolderStatistics {
            get {
                return ResourceManager.GetString("CategoryLabel_FolderStatistics", resourceCulture);
            }
        }
        
        internal static string CategoryLabel_MoreAttributes {
            get {
                return ResourceManager.GetString("CategoryLabel_MoreAttributes", resourceCulture);
            }
        }
        
        internal static string Component_Classes {
            get {
                return ResourceManager.GetString("Component_Classes", resourceCulture);
            }
        }
        
        internal static string Components {
            get {
                return ResourceManager.GetString("Components", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_AttributesTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_AttributesTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_AuditTrailTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_AuditTrailTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_DocumentPropertiesTabs {
            get {
                return ResourceManager.GetString("ContentGroupLabel_DocumentPropertiesTabs", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_DocumentReferencesTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_DocumentReferencesTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_FolderPropertiesTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_FolderPropertiesTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_GeneralTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_GeneralTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_MoreAttributesTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_MoreAttributesTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_NewDocumentTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_NewDocumentTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_NewFolderTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_NewFolderTab", resourceCulture);
            }
        }
        
        internal static string ContentGroupLabel_ProjectPropertiesTab {
            get {
                return ResourceManager.GetString("ContentGroupLabel_ProjectPropertiesTab", resourceCulture);
            }
        }
        
        internal static string Custom_Folders {
            get {
                return ResourceManager.GetString("Custom_Folders", resourceCulture);
            }
        }
        
        internal static string Documents {
            get {
                return ResourceManager.GetString("Documents", resourceCulture);
            }
        }
        
        internal static string Error {
            get {
                return ResourceManager.GetString("Error", resourceCulture);
            }
        }
        
        internal static string Exception_NavNode_NotFound {
            get {
                return ResourceManager.GetString("Exception_NavNode_NotFound", resourceCulture);
            }
        }
        
        internal static string FieldLabel_ActionName {
            get {
                return ResourceManager.GetString("FieldLabel_ActionName", resourceCulture);
            }
        }
        
        internal static string FieldLabel_AdditionalData {
            get {
                return ResourceManager.GetString("FieldLabel_AdditionalData", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Application {
            get {
                return ResourceManager.GetString("FieldLabel_Application", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Comments {
            get {
                return ResourceManager.GetString("FieldLabel_Comments", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Conflicts {
            get {
                return ResourceManager.GetString("FieldLabel_Conflicts", resourceCulture);
            }
        }
        
        internal static string FieldLabel_CreatedBy {
            get {
                return ResourceManager.GetString("FieldLabel_CreatedBy", resourceCulture);
            }
        }
        
        internal static string FieldLabel_DateTime {
            get {
                return ResourceManager.GetString("FieldLabel_DateTime", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Department {
            get {
                return ResourceManager.GetString("FieldLabel_Department", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Description {
            get {
                return ResourceManager.GetString("FieldLabel_Description", resourceCulture);
            }
        }
        
        internal static string FieldLabel_DiskUsage {
            get {
                return ResourceManager.GetString("FieldLabel_DiskUsage", resourceCulture);
            }
        }
        
        internal static string FieldLabel_DocumentCount {
            get {
                return ResourceManager.GetString("FieldLabel_DocumentCount", resourceCulture);
            }
        }
        
        internal static string FieldLabel_DocumentDescription {
            get {
                return ResourceManager.GetString("FieldLabel_DocumentDescription", resourceCulture);
            }
        }
        
        internal static string FieldLabel_DocumentName {
            get {
                return ResourceManager.GetString("FieldLabel_DocumentName", resourceCulture);
            }
        }
        
        internal static string FieldLabel_EnvironmentDescription {
            get {
                return ResourceManager.GetString("FieldLabel_EnvironmentDescription", resourceCulture);
            }
        }
        
        internal static string FieldLabel_EnvironmentName {
            get {
                return ResourceManager.GetString("FieldLabel_EnvironmentName", resourceCulture);
            }
        }
        
        internal static string FieldLabel_File {
            get {
                return ResourceManager.GetString("FieldLabel_File", resourceCulture);
            }
        }
        
        internal static string FieldLabel_FileName {
            get {
                return ResourceManager.GetString("FieldLabel_FileName", resourceCulture);
            }
        }
        
        internal static string FieldLabel_FileSize {
            get {
                return ResourceManager.GetString("FieldLabel_FileSize", resourceCulture);
            }
        }
        
        internal static string FieldLabel_FileUpdatedBy {
            get {
                return ResourceManager.GetString("FieldLabel_FileUpdatedBy", resourceCulture);
            }
        }
        
        internal static string FieldLabel_FolderDescription {
            get {
                return ResourceManager.GetString("FieldLabel_FolderDescription", resourceCulture);
            }
        }
        
        internal static string FieldLabel_FolderName {
            get {
                return ResourceManager.GetString("FieldLabel_FolderName", resourceCulture);
            }
        }
        
        internal static string FieldLabel_FolderPath {
            get {
                return ResourceManager.GetString("FieldLabel_FolderPath", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Manager {
            get {
                return ResourceManager.GetString("FieldLabel_Manager", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Name {
            get {
                return ResourceManager.GetString("FieldLabel_Name", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Node {
            get {
                return ResourceManager.GetString("FieldLabel_Node", resourceCulture);
            }
        }
        
        internal static string FieldLabel_ObjectName {
            get {
                return ResourceManager.GetString("FieldLabel_ObjectName", resourceCulture);
            }
        }
        
        internal static string FieldLabel_On {
            get {
                return ResourceManager.GetString("FieldLabel_On", resourceCulture);
            }
        }
        
        internal static string FieldLabel_OutTo {
            get {
                return ResourceManager.GetString("FieldLabel_OutTo", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Overlaps {
            get {
                return ResourceManager.GetString("FieldLabel_Overlaps", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Revision {
            get {
                return ResourceManager.GetString("FieldLabel_Revision", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Sequence {
            get {
                return ResourceManager.GetString("FieldLabel_Sequence", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Shareable {
            get {
                return ResourceManager.GetString("FieldLabel_Shareable", resourceCulture);
            }
        }
        
        internal static string FieldLabel_State {
            get {
                return ResourceManager.GetString("FieldLabel_State", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Status {
            get {
                return ResourceManager.GetString("FieldLabel_Status", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Storage {
            get {
                return ResourceManager.GetString("FieldLabel_Storage", resourceCulture);
            }
        }
        
        internal static string FieldLabel_UpdatedBy {
            get {
                return ResourceManager.GetString("FieldLabel_UpdatedBy", resourceCulture);
            }
        }
        
        internal static string FieldLabel_UserName {
            get {
                return ResourceManager.GetString("FieldLabel_UserName", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Version {
            get {
                return ResourceManager.GetString("FieldLabel_Version", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Workflow {
            get {
                return ResourceManager.GetString("FieldLabel_Workflow", resourceCulture);
            }
        }
        
        internal static string FieldLabel_Workspace {
            get {
                return ResourceManager.GetString("FieldLabel_Workspace", resourceCulture);
            }
        }
        
        internal static string Global_Custom_Folders {
            get {
                return ResourceManager.GetString("Global_Custom_Folders", resourceCulture);
            }
        }
        
        internal static string Global_Saved_Searches {
            get {
                return ResourceManager.GetString("Global_Saved_Searches", resourceCulture);
            }
        }
        
        internal static string LinkedDocuments {
            get {
                return ResourceManager.GetString("LinkedDocuments", resourceCulture);
            }
        }
        
        internal static string No {
            get {
                return ResourceManager.GetString("No", resourceCulture);
            }
        }
        
        internal static string NotIndexed {
            get {
                return ResourceManager.GetString("NotIndexed", resourceCulture);
            }
        }
        
        internal static string Personal_Custom_Folders {
            get {
                return ResourceManager.GetString("Personal_Custom_Folders", resourceCulture);
            }
        }
        
        internal static string Personal_Saved_Searches {
            get {
                return ResourceManager.GetString("Personal_Saved_Searches", resourceCulture);
            }
        }
        
        internal static string ProjectWiseContentProvider {
            get {
                return ResourceManager.GetString("ProjectWiseContentProvider", resourceCulture);
            }
        }
        
        internal static string ProjectWiseImageProvider {
            get {
                return ResourceManager.GetString("ProjectWiseImageProvider", resourceCulture);
            }
        }
        
        internal static string ProjectWiseNavigationProvider {
            get {
                return ResourceManager.GetString("ProjectWiseNavigationProvider", resourceCulture);
            }
        }
        
        internal static string ProjectWiseODSImageProvider {
            get {
                return ResourceManager.GetString("ProjectWiseODSImageProvider", resourceCulture);
            }
        }
        
        internal static string RelatedDocuments {
            get {
                return ResourceManager.GetString("RelatedDocuments", resourceCulture);
            }
        }
        
        internal static string Saved_Searches {
            get {
                return ResourceManager.GetString("Saved_Searches", resourceCulture);
            }
        }
        
        internal static string Searches {
            get {
                return ResourceManager.GetString("Searches", resourceCulture);
            }
        }
        
        internal static string SearchResults {
            get {
                return ResourceManager.GetString("SearchResults", resourceCulture);
            }
        }
        
        internal static string ViewLabel_DocumentAttributes {
            get {
                return ResourceManager.GetString("ViewLabel_DocumentAttributes", resourceCulture);
            }
        }
        
        internal static string ViewLabel_DocumentCode {
            get {
                return ResourceManager.GetString("ViewLabel_DocumentCode", resourceCulture);
            }
        }
        
        internal static string ViewLabel_DocumentProperties {
            get {
                return ResourceManager.GetString("ViewLabel_DocumentProperties", resourceCulture);
            }
        }
        
        internal static string ViewLabel_FolderProperties {
            get {
                return ResourceManager.GetString("ViewLabel_FolderProperties", resourceCulture);
            }
        }
        
        internal static string ViewLabel_NewDocumentProperties {
            get {
                return ResourceManager.GetString("ViewLabel_NewDocumentProperties", resourceCulture);
            }
        }
        
        internal static string ViewLabel_NewFolderProperties {
            get {
                return ResourceManager.GetString("ViewLabel_NewFolderProperties", resourceCulture);
            }
        }
        
        internal static string CredentialField_UserName {
            get {
                return ResourceManager.GetString("CredentialField_UserName", resourceCulture);
            }
        }
        
        internal static string CredentialField_Password {
            get {
                return ResourceManager.GetString("CredentialField_Password", resourceCulture);
            }
        }
        
        internal static string CredentialField_Admin {
            get {
                return ResourceManager.GetString("CredentialField_Admin", resourceCulture);
            }
        }
        
        internal static string CredentialField_ImsUserId {
            get {
                return ResourceManager.GetString("CredentialField_ImsUserId", resourceCulture);
            }
        }
        
        internal static string Yes {
            get {
                return ResourceManager.GetString("Yes", resourceCulture);
            }
        }
    }
}
