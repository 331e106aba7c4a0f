/*
 * Holds internal string constants, grouped as category, view, content group and field label
 * identifiers, plus two standalone identifiers. Each value is the identifier text itself, so
 * callers refer to the constant instead of repeating the string. The value, not the constant's
 * name, is what any lookup sees.
 */
namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// All members are const, so they are used through the type name and never need an instance.
    /// </summary>
    internal class LSIDConstants
        {
        /// <summary>
        /// Categories come in label and description pairs, each pair sharing one suffix. The folder
        /// statistics pair is named FOLDERSTAT, but its values spell out FolderStatistics.
        /// </summary>
        internal const string   CATEGORYLABEL_DOCUMENT          = "CategoryLabel_Document";
        internal const string   CATEGORYDESCRIPTION_DOCUMENT    = "CategoryDescription_Document";
        internal const string   CATEGORYLABEL_FILE              = "CategoryLabel_File";
        internal const string   CATEGORYDESCRIPTION_FILE        = "CategoryDescription_File";
        internal const string   CATEGORYLABEL_FOLDER            = "CategoryLabel_Folder";
        internal const string   CATEGORYDESCRIPTION_FOLDER      = "CategoryDescription_Folder";
        internal const string   CATEGORYLABEL_FOLDERSTAT        = "CategoryLabel_FolderStatistics";
        internal const string   CATEGORYDESCRIPTION_FOLDERSTAT  = "CategoryDescription_FolderStatistics";                    
        internal const string   CATEGORYLABEL_ATTRIBUTES        = "CategoryLabel_Attributes";
        internal const string   CATEGORYDESCRIPTION_ATTRIBUTES  = "CategoryDescription_Attributes";                    
        internal const string   CATEGORYLABEL_MOREATTRIBUTES    = "CategoryLabel_MoreAttributes";
        internal const string   CATEGORYDESCRIPTION_MOREATTRIBUTES   = "CategoryDescription_MoreAttributes";                    

        /// <summary>
        /// View labels are split into properties of existing and of new documents and folders.
        /// </summary>
        internal const string   VIEWLABEL_DOCUMENTPROPERTIES    = "ViewLabel_DocumentProperties";
        internal const string   VIEWLABEL_FOLDERPROPERTIES      = "ViewLabel_FolderProperties";
        internal const string   VIEWLABEL_NEWDOCUMENTPROPERTIES = "ViewLabel_NewDocumentProperties";
        internal const string   VIEWLABEL_NEWFOLDERPROPERTIES   = "ViewLabel_NewFolderProperties";

        /// <summary>
        /// Content group identifiers name the properties tabs. For some of them the value differs
        /// from the constant name: REFERENCESTAB holds DocumentReferencesTab, and
        /// NEWFOLDERPROPERTIESTAB holds NewFolderTab. Renaming a constant leaves its value
        /// unchanged, and changing a value changes what every user of the constant looks up.
        /// </summary>
        internal const string   CONTENTGROUPLABEL_DOCUMENTPROPERTIESTABS    = "ContentGroupLabel_DocumentPropertiesTabs";
        internal const string   CONTENTGROUPLABEL_GENERALTAB                = "ContentGroupLabel_GeneralTab";
        internal const string   CONTENTGROUPLABEL_AUDITTRAILTAB             = "ContentGroupLabel_AuditTrailTab";
        internal const string   CONTENTGROUPLABEL_PROJECTPROPERTIESTAB      = "ContentGroupLabel_ProjectPropertiesTab";    
        internal const string   CONTENTGROUPLABEL_FOLDERPROPERTIESTAB       = "ContentGroupLabel_FolderPropertiesTab";
        internal const string   CONTENTGROUPLABEL_REFERENCESTAB             = "ContentGroupLabel_DocumentReferencesTab";
        internal const string   CONTENTGROUPLABEL_NEWFOLDERPROPERTIESTAB    = "ContentGroupLabel_NewFolderTab";
        internal const string   CONTENTGROUPLABEL_NEWDOCUMENTTAB            = "ContentGroupLabel_NewDocumentTab";

        /// <summary>
        /// Field label identifiers follow the FieldLabel_ prefix with a longer spelling in several
        /// values, such as FOLDERDESC holding FolderDescription and ENVNAME holding
        /// EnvironmentName.
        /// </summary>
        internal const string   FIELDLABEL_OUTTO        = "FieldLabel_OutTo";
        internal const string   FIELDLABEL_ON           = "FieldLabel_On";
        internal const string   FIELDLABEL_CREATEDBY    = "FieldLabel_CreatedBy";
        internal const string   FIELDLABEL_UPDATEDBY    = "FieldLabel_UpdatedBy";
        internal const string   FIELDLABEL_STORAGE      = "FieldLabel_Storage";    
        internal const string   FIELDLABEL_FILEUPDATEDBY= "FieldLabel_FileUpdatedBy";    
        internal const string   FIELDLABEL_REVISION     = "FieldLabel_Revision";
        internal const string   FIELDLABEL_OVERLAPS     = "FieldLabel_Overlaps";
        internal const string   FIELDLABEL_CONFLICTS    = "FieldLabel_Conflicts";
        internal const string   FIELDLABEL_SHAREABLE    = "FieldLabel_Shareable";    
        internal const string   FIELDLABEL_FOLDERNAME   = "FieldLabel_FolderName";
        internal const string   FIELDLABEL_FOLDERDESC   = "FieldLabel_FolderDescription";        
        internal const string   FIELDLABEL_FOLDERPATH   = "FieldLabel_FolderPath";
        internal const string   FIELDLABEL_ENVNAME      = "FieldLabel_EnvironmentName";    
        internal const string   FIELDLABEL_ENVDESC      = "FieldLabel_EnvironmentDescription";    
        internal const string   FIELDLABEL_OBJECTNAME    = "FieldLabel_ObjectName";
        internal const string   FIELDLABEL_ACTIONNAME   = "FieldLabel_ActionName";
        internal const string   FIELDLABEL_DATETIME     = "FieldLabel_DateTime";
        internal const string   FIELDLABEL_USERNAME     = "FieldLabel_UserName";    
        internal const string   FIELDLABEL_ADDITIONALDATA= "FieldLabel_AdditionalData";
        internal const string   FIELDLABEL_COMMENTS     = "FieldLabel_Comments";
        internal const string   FIELDLABEL_DOCUMENTNAME = "FieldLabel_DocumentName";
        internal const string   FIELDLABEL_DOCUMENTDESC = "FieldLabel_DocumentDescription";
        internal const string   FIELDLABEL_FILENAME     = "FieldLabel_FileName";    
        internal const string   FIELDLABEL_FILE         = "FieldLabel_File";    
        internal const string   FIELDLABEL_VERSION      = "FieldLabel_Version";    
        internal const string   FIELDLABEL_SEQUENCE     = "FieldLabel_Sequence";    
        internal const string   FIELDLABEL_STATE        = "FieldLabel_State";    
        internal const string   FIELDLABEL_APPLICATION  = "FieldLabel_Application";    
        internal const string   FIELDLABEL_DEPARTMENT   = "FieldLabel_Department";    
        internal const string   FIELDLABEL_WORKFLOW     = "FieldLabel_Workflow";    
        internal const string   FIELDLABEL_STATUS       = "FieldLabel_Status";    
        internal const string   FIELDLABEL_NODE         = "FieldLabel_Node";    
        internal const string   FIELDLABEL_FILESIZE     = "FieldLabel_FileSize";    
        internal const string   FIELDLABEL_DOCCOUNT     = "FieldLabel_DocumentCount";    
        internal const string   FIELDLABEL_DISKUSAGE    = "FieldLabel_DiskUsage";    
        /// <summary>
        /// The constant is named WORSPACE while its value spells Workspace; callers must use the
        /// name as it stands.
        /// </summary>
        internal const string   FIELDLABEL_WORSPACE     = "FieldLabel_Workspace";    
        internal const string   FIELDLABEL_MANAGER      = "FieldLabel_Manager";    
        internal const string   FIELDLABEL_NAME         = "FieldLabel_Name";
        internal const string   FIELDLABEL_DESC         = "FieldLabel_Description";    

        /// <summary>
        /// These two identifiers carry no prefix, unlike every other constant here.
        /// </summary>
        internal const string   LINKEDDOCUMENTS         = "LinkedDocuments";
        internal const string   RELATEDDOCUMENTS        = "RelatedDocuments";    

        /// <summary>
        /// The private constructor blocks creating instances of this constants-only class.
        /// </summary>
        private LSIDConstants ()
            {
            }
        }
    }
