using System;

namespace Bentley.ECOM.ProjectWiseProvider
{
    /// <summary>
    /// Constants for DMS WCF Client units.
    /// </summary>
    public static class PWConstants
    {
        //Type system with a separate Navigator
        public const string TYPESYSTEM_PWGUI = "pwgui";

        public const string INSTANCEID_SEPARATOR_TOKEN = "_";

        //ECSession indexer
        public const string ECSESSION_CONNECTION_ID = "ECSESSION_CONNECTION_ID";
        public const string ECSESSION_KEY_USERSUBWORKDIR = "UserSubWorkDir";

        /// <summary>
        /// PW credentialfields keys
        /// </summary>
        public const string CREDENTIALFIELD_USERNAME = "username";
        public const string CREDENTIALFIELD_PASSWORD = "password";
        public const string CREDENTIALFIELD_ISADMIN = "isadmin";
        public const string CREDENTIALFIELD_IMSUSERID = "imsUserId";

        public const string ECSESSION_DMSHANDLE = "DMSServerExtension.SessionHandle";

        public const string ECSYSTEM_KEY_NAME = "ECSYSTEM_KEY";
        public const string ECSYSTEM_NODE_NAME = "ECSYSTEM_NODE";


        /// <summary>
        /// Common CustomAttributes.
        /// </summary>
        public const string CA_DMS_BUFFERCOLUMNID = "DMS_BUFFERCOLUMNID";
        public const string CA_DMS_QUERYRESULTCOLUMNID = "DMS_QUERYRESULTCOLUMNID";
        public const string CA_DMS_GUIDTYPE = "DMS_GUIDTYPE";
        public const string CA_DELEGATE_PROPERTYPROVIDER = "DELEGATE_PROPERTYPROVIDER";
        public const string CA_DMS_BUFFERTABLEID = "DMS_BUFFERTABLEID";
        public const string CA_DMS_ENVDEF = "DMS_ENVDEF";
        public const string CA_DMS_COLUMN_SPEC = "DMS_COLUMN_SPEC";
        public const string CA_DMS_TRIGGERED_FIELD = "DMS_TRIGGERED_FIELD";
        public const string CA_DMS_CODE_PLACEHOLDER_FIELD = "DMS_CODE_PLACEHOLDER_FIELD";
        public const string CA_DMS_PROPERTY = "DMS_PROPERTY";
        
        // Built-in object class
        public const string CA_DMS_BUILTIN_CLASS = "DMS_BUILTIN_CLASS";
        
        public const string CA_DMS_COLUMN_MAPPINGS = "DMS_COLUMN_MAPPINGS";
        public const string CA_DMS_LABEL = "DMS_LABEL";

        /// <summary>
        /// ODS CustomAttributes.
        /// </summary>
        public const string CA_ODS_CLASSPROPERTIES = "ODS_CLASSPROPERTIES";
        public const string CA_ODS_ATTRPROPERTIES = "ODS_AttributeProperties";

        // ODS & FileAttribute
        public const string CA_FIELD_LENGTH = "FIELD_LENGTH";

        // DMS_CAPROP_COLUMN_SPEC& ODS & FileAttribute Properties names
        public const string CAPROP_VALUE = "VALUE";
        public const string CAPROP_VALUEARRAY = "VALUE_ARRAY";
        public const string CAPROP_CLASSNAME = "ClassName";
        public const string CAPROP_ENVID = "EnvironmentID";

        //Saved Query CA properties
        public const string CAPROP_TABLEID = "TableID";
        public const string CAPROP_TABLENAME = "TableName";
        public const string CAPROP_TABLEDESC = "TableDesc";

        //CA for DMS_Inform Column
        public const string CAPROP_SERIALCOLUMNID = "SerialColumnId";
        public const string CAPROP_SERIALCOLUMN = "SerialColumnName";

        //CA for DMS_BufferColumn
        public const string CAPROP_COLUMNID = "ColumnID";
        public const string CAPROP_COLUMNTYPE = "ColumnType";
        public const string CAPROP_COLUMNSQLTYPE = "ColumnSqlType";
        public const string CAPROP_COLUMNSCALE = "ColumnScale";
        public const string CAPROP_COLUMNPRECISION = "ColumnPrecision";   // DgnDB field length
        public const string CAPROP_COLUMNLENGTH = "ColumnLength";      // SQL field length

        // ODSClass Fields
        public const string CAPROP_ID = "ID";

        // DMSGUISearch class
        public const string CAPROP_MASK = "MASK";

        // DMSAuditTrailRecord properties
        public const string CAPROP_AUDITTRAILTARGET = "AUDITTRAILTARGET";
        public const string CAPROP_AUDITTRAILACTION = "AUDITTRAILACTION";

        public const string CAPROP_NAME = "Name";
        public const string CAPROP_UNIQUEID = "UniqueId";
        public const string CAPROP_FIXED = "Fixed";
        public const string CAPROP_UPDATEVALUE = "UpdateValue";
        public const string CAPROP_UPDATEON = "UpdateOn";
        public const string CAPROP_VALUETEMPLATE = "UpdateTemplate";
        public const string CAPROP_VALUETEMPLATE_TYPE = "UpdateTemplateType";
        public const string CAPROP_MAX_LENGTH = "MaxLength";

        /// <summary>
        /// DMS WCF Client unit specific class, property and relationship class names.
        /// Note : This constant class contains all the static classes, relationship and property such as
        ///        DMSFolder,DMSDocument, etc as defined by DMS server and which cannot be changed.
        /// </summary>
        ///
        public const string CLASS_FOLDER = "DMSFolder";
        public const string CLASS_CUSTOMFOLDER = "DMSCustomFolder";
        public const string CLASS_DOCUMENT = "DMSDocument";
        public const string CLASS_ENVATTRIBS = "DMSEnvironment";
        public const string CLASS_ENVINFO = "DMSEnvironmentInfo";
        public const string CLASS_VIEWCOLUMN = "DMSViewColumn";
        public const string CLASS_SQUERY = "DMSSavedQuery";
        public const string CLASS_USERSETTING = "DMSUserSettings";
        public const string CLASS_CONNECTIONINFO = "DMSConnectionInfo";
        public const string CLASS_DATASOURCESETTING = "DMSDatasourceSettings";
        public const string CLASS_STORAGE = "DMSStorage";
        public const string CLASS_USER = "DMSUser";
        public const string CLASS_USERLIST = "DMSUserList";
        public const string CLASS_GROUP = "DMSGroup";
        public const string CLASS_VIEW = "DMSView";
        public const string CLASS_FILEPROPERTIES = "DMSFileProperties";
        public const string CLASS_APPLICATION = "DMSApplication";
        public const string CLASS_WEBVIEWER = "DMSViewer";
        public const string CLASS_CUSTOMLINK = "DMSCustomLink";
        public const string CLASS_SETMEMBER = "DMSSetMember";
        public const string CLASS_AUDITTRAILRECORD = "DMSAuditTrailRecord";
        public const string CLASS_SEARCH = "DMSSearch";
        public const string CLASS_CUSTOMSEARCH = "DMSCustomSearch";
        public const string CLASS_MONIKER = "DMSMoniker";
        public const string CLASS_GUIFIELD = "DMSGuiField";
        public const string CLASS_GUIFIELDVALUE = "DMSGuiFieldValue";
        public const string CLASS_INTERFACE = "DMSInterface";
        public const string CLASS_WORKFLOW = "DMSWorkflow";
        public const string CLASS_STATE = "DMSState";
        public const string CLASS_DEPARTMENT = "DMSDepartment";
        public const string CLASS_WORKSPACEPROFILE = "DMSWorkspaceProfile";
        public const string CLASS_PRINCIPAL = "DMSPrincipal";

        public const string CLASS_ODSCLASS = "ODSClass";

        public const string CLASS_ODSSEARCH = "OdsSavedQuery";

        public const string CLASS_COMPONENTBYELEMENTID = "DMSComponentByElementId";
        public const string CLASS_INDEXEDINFORMATION = "DMSIndexedInformation";

        public const string RELCLASS_ODSINDEX = "DocumentIndexedComponents";
        public const string RELCLASS_ODSINSTANCEPROJECT = "ODSInstanceProject";

        public const string RELCLASS_FOLDERENVIRONMENT = "FolderEnvironment";
        public const string RELCLASS_FOLDERPARENT = "FolderParent";
        public const string RELCLASS_FOLDERSTORAGE = "FolderStorage";
        public const string RELCLASS_FOLDERWORKFLOW = "FolderWorkflow";
        public const string RELCLASS_FOLDERSTATE = "FolderState";
        public const string RELCLASS_FOLDERWORKSPACE = "FolderWorkspaceProfile";
        public const string RELCLASS_FOLDERMANAGER = "FolderManager";
        public const string RELCLASS_FOLDERCREATOR = "FolderCreator";
        public const string RELCLASS_FOLDERUPDATER = "FolderUpdater";

        public const string RELCLASS_DOCUMENTAPPLICATION = "DocumentApplication";
        public const string RELCLASS_DOCUMENTCHECKEDOUTTO = "DocumentCheckedOutTo";
        public const string RELCLASS_DOCUMENTCREATOR = "DocumentCreator";
        public const string RELCLASS_DOCUMENTDEPARTMENT = "DocumentDepartment";
        public const string RELCLASS_DOCUMENTPARENT = "DocumentParent";
        public const string RELCLASS_DOCUMENTSTATE = "DocumentState";
        public const string RELCLASS_DOCUMENTSTORAGE = "DocumentStorage";
        public const string RELCLASS_DOCUMENTUPDATER = "DocumentUpdater";
        public const string RELCLASS_DOCUMENTFILEUPDATER = "DocumentFileUpdater";
        public const string RELCLASS_DOCUMENTWORKFLOW = "DocumentWorkflow";
        public const string RELCLASS_DOCUMENTENVATTRIBS = "DocumentEnvironment";
        public const string RELCLASS_DOCUMENTMANAGER = "DocumentManager";

        public const string RELCLASS_VIEWCOLUMNS = "ViewColumns";

        public const string RELCLASS_SQUERYPARENT = "SQueryParent";
        public const string RELCLASS_SQUERYUSER = "SQueryUser";

        public const string RELCLASS_FOLDERVIEW = "FolderView";
        public const string RELCLASS_DOCUMENTFILEPROPERTIES = "DocumentFileProperties";

        public const string RELCLASS_SQRYDOCS = "SQueryDocuments";
        public const string RELCLASS_SQRYFOLDERS = "SQueryFolders";
        public const string RELCLASS_SQRYVIEW = "SQueryView";
        public const string RELCLASS_DOCPROPVIEW = "DocumentPropertiesView";

        public const string RELCLASS_APPLICATIONVIEWER = "ApplicationViewer";

        public const string RELCLASS_CUSTOMFOLDERPARENT = "CustomFolderParent";
        public const string RELCLASS_CUSTOMFOLDERFOLDERS = "CustomFolderFolders";
        public const string RELCLASS_CUSTOMFOLDERDOCUMENTS = "CustomFolderDocuments";
        public const string RELCLASS_CUSTOMFOLDERURLS = "CustomFolderURLs";
        public const string RELCLASS_CUSTOMFOLDERVIEW = "CustomFolderView";

        public const string RELCLASS_MASTERCHILDREN = "MasterChildren";
        public const string RELCLASS_MEMBERDOCUMENT = "MemberDocument";
        public const string RELCLASS_DOCUMENTAUDITTRAIL = "DocumentAuditTrail";
        public const string RELCLASS_PROJECTAUDITTRAIL = "ProjectAuditTrail";
        public const string RELCLASS_AUDITTRAILUSER = "AuditTrailRecordUser";

        public const string RELCLASS_MONIKERDOCUMENT = "MonikerDocument";
        public const string RELCLASS_MONIKERFOLDER = "MonikerFolder";
        public const string RELCLASS_MONIKERSQUERY = "MonikerSavedQuery";

        public const string RELCLASS_ENVIRONMENTGUIFIELDS = "EnvironmentGuiFields";
        public const string RELCLASS_INTERFACEGUIFIELDS = "InterfaceGuiFields";
        public const string RELCLASS_GUIVALUELISTS = "GuiValueLists";
        public const string RELCLASS_WORKFLOWSTATES = "WorkflowStates";
        public const string RELCLASS_ENVIRONMENTINTERFACES = "EnvironmentInterfaces";

        /// <summary>
        /// DMS Property/Object/Action names.
        /// </summary>
        public const int TYPE_PROJECT = 2;

        public const string PROP_USER_EMAIL = "Email";
        public const string PROP_USER_TYPE = "Type";
        public const string PROP_USER_SECURITYPROVIDER = "SecurityProvider";

        public const string USER_TYPE_LOGICAL = "D";
        public const string USER_TYPE_WINDOWS = "W";

        public const string PROP_OBJECTTYPE = "ObjectType";
        public const string PROP_OBJECTTYPEID = "ObjectTypeID";
        public const string PROP_OBJECTNAME = "ObjectName";
        public const string PROP_OBJECTGUID = "ObjectGuid";
        public const string PROP_OBJECTID = "ObjectID";

        public const string PROP_ACTION = "Action";
        public const string PROP_ACTION_ID = "ActionID";

        public const string PROP_DATE = "Date";
        public const string PROP_EXTRAINFO = "ExtraInfo";
        public const string PROP_COMMENT = "Comment";
        public const string PROP_GUIDPARAM = "GuidParam";
        public const string PROP_TEXTPARAM = "TextParam";
        public const string PROP_PARAM1 = "Param1";
        public const string PROP_PARAM2 = "Param2";

        public const string PROP_DISKUSAGE = "DiskUsage";
        public const string PROP_DOCUMENTCOUNT = "DocumentCount";
        public const string PROP_NAMEPATH = "NamePath";
        public const string PROP_DESCPATH = "DescPath";

        public const string PROP_TABLEID = "TableID";
        public const string PROP_GUID = "Guid";
        public const string PROP_PARENTGUID = "ParentGuid";
        public const string PROP_NAME = "Name";
        public const string PROP_DESCRIPTION = "Description";
        public const string PROP_DOCGUID = "DocGuid";
        public const string PROP_PROJGUID = "ProjGuid";
        public const string PROP_PROJECTID = "ProjectID";
        public const string PROP_VERSIONNO = "VersionNo";
        public const string PROP_FILENAME = "FileName";
        public const string PROP_VERSIONSTRING = "VersionString";
        public const string PROP_DMSSTATUS = "DmsStatus";
        public const string PROP_DMSDATE = "DmsDate";
        public const string PROP_CREATIONTIME = "CreationTime";
        public const string PROP_UPDATETIME = "UpdateTime";
        public const string PROP_FILETYPE = "FileType";
        public const string PROP_FILEUPDATETIME = "FileUpdateTime";
        public const string PROP_FILEREVISION = "FileRevision";

        public const string PROP_ITEMTYPE = "ItemType";
        public const string PROP_ISOUTTOME = "IsOutToMe";
        public const string PROP_ACCESS = "Access";
        public const string PROP_ORIGINALNO = "OriginalNo";
        public const string PROP_NODE = "Node";
        public const string PROP_STATUS = "Status";
        public const string PROP_TYPE = "Type";
        public const string PROP_TYPESTRING = "TypeString";
        public const string PROP_ISGLOBAL = "IsGlobal";
        public const string PROP_HASSUBFOLDERS = "HasSubFolders";
        public const string PROP_PARENTID = "ParentID";
        public const string PROP_HASITEMS = "HasItems";
        public const string PROP_URLADDRESS = "URL";

        public const string PROP_FOLDERID = "FolderID";

        public const string PROP_MASTERGUID = "MasterGuid";
        public const string PROP_CHILDGUID = "ChildGuid";

        public const string PROP_TRANSFERTYPE = "TransferType";
        public const string PROP_FILECONTENTS = "FileContents";

        public const string PROP_ATTRIBUTEVALUE = "AttributeValue";

        public const string PROP_SEARCHSUBFOLDERS = "SearchSubFolders";

        public const string PROP_REDLINEDITEM = "RedlinedItem";
        public const string PROP_ORIGGUID = "OrigGuid";

        public const string PROP_FULLTEXT = "FTR";

        public const string PROP_SESSIONCOOKIE = "SessionCookie";

        public const string PROP_DATASOURCE = "DataSourceName";
        public const string PROP_USERNAME = "UserName";
        public const string PROP_USERID = "UserID";

        public const string PROP_DISPLAYCLASS = "DisplayClass";

        public const string PROP_RELPATH = "RelationshipPath";
        public const string PROP_RELPATH_RELCLASS = "RelationshipClass";
        public const string PROP_RELPATH_DIRECTION = "Direction";
        public const string PROP_RELPATH_TOCLASS = "ToClass";

        public const string PROP_PROPERTY = "Property";
        public const string PROP_MAPPEDPROPERTYARRAY = "MappedPropertyArray";

        public const string PROP_FIELDNAME = "FieldName";
        public const string PROP_ALIGNMENT = "Alignment";
        public const string PROP_ORDERNO = "OrderNumber";
        public const string PROP_WIDTH = "Width";
        public const string PROP_SORTORDER = "SortOrder";
        public const string PROP_SORTDIR = "SortDir";

        public const string PROP_SETTYPE = "SetType";
        public const string PROP_ISMASTER = "IsMaster";
        public const string PROP_FINALSTATUS = "FinalStatus";
        internal const string PROP_ORIGINALFINALSTATUS = "OriginalFinalStatus";
        public const string PROP_ISREFMASTER = "IsRefMaster";
        public const string PROP_ISSATELITEMASTER = "IsSateliteMaster";
        public const string PROP_ISREDLINEMASTER = "IsRedlineMaster";

        public const string PROP_MIMETYPE = "MimeType";

        public const string PROP_PRINCIPAL_TYPE = "PrincipalType";

        public const string PROP_HASSUBITEMS = "HasSubItems";
        public const string PROP_HASCRITERIA = "HasCriteria";

        public const string PROP_URI = "URI";
        public const string PROP_OBJECTID1 = "ObjectID1";
        public const string PROP_OBJECTID2 = "ObjectID2";
        public const string PROP_OBJECTSTRING = "ObjectString";
        public const string PROP_VISUAL = "Visual";

        public const string PROP_ODSCLASSID = "ComponentClassID";
        public const string PROP_ODSINSTANCEID = "ComponentInstanceID";

        public const string PROP_COLUMN = "Column";
        public const string PROP_PAGENO = "PageNo";
        public const string PROP_TABORDER = "TabOrder";
        public const string PROP_LABEL = "Label";
        public const string PROP_PROMPT = "Prompt";
        public const string PROP_LABELTOP = "LabelTop";
        public const string PROP_LABELLEFT = "LabelLeft";
        public const string PROP_LABELWIDTH = "LabelWidth";
        public const string PROP_LABELHEIGHT = "LabelHeight";
        public const string PROP_FIELDTOP = "FieldTop";
        public const string PROP_FIELDLEFT = "FieldLeft";
        public const string PROP_FIELDWIDTH = "FieldWidth";
        public const string PROP_FIELDHEIGHT = "FieldHeight";
        public const string PROP_HIDDEN = "Hidden";
        public const string PROP_FIELDFONTNAME = "FieldFontName";
        public const string PROP_FIELDFONTSIZE = "FieldFontSize";
        public const string PROP_LABELFONTNAME = "LabelFontName";
        public const string PROP_LABELFONTSIZE = "LabelFontSize";
        public const string PROP_SIZE = "Size";
        public const string PROP_LIMITTOLIST = "LimitToList";
        public const string PROP_DEFAULTVALUE = "DefaultValue";
        public const string PROP_READONLY = "ReadOnly";
        public const string PROP_EDITABLEFINAL = "EditableFinal";
        public const string PROP_ISCODEFIELD = "IsCodeField";
        public const string PROP_CODE_TYPE = "CodeFieldType";
        public const string PROP_CODE_ORDERNO = "CodeOrderNo";
        public const string PROP_CODE_CONNECT_STR = "CodeConnectString";
        public const string PROP_MULTIPLESELECTION = "MultipleSelection";
        public const string PROP_REQUIRED = "Required";

        public const string PROP_CONTROLTYPE = "ControlType";
        public const string PROP_VALUE = "Value";
        public const string PROP_FIELDLENGTH = "FieldLength";
        public const string PROP_MULTILINE = "Multiline";

        //    Document-ODS instance properties
        public const string PROP_NATIVEIDS = "NativeIds";
        public const string PROP_SYS_NATIVEIDS = ".NativeIds";

        public const string PROP_ATTRIBUTECLASS = "AttributeClass";


        public const string PROP_LASTUPDATED = "LastUpdated";

        public const string FIELDNAME_WORKFLOW = "Workflow";

        // DMS_PROP_VIEWCOLUMN_FIELDNAME definitions
        public const string FIELD_FONT = "FieldFont";
        public const string FIELD_LABEL_FONT = "LabelFont";
        public const string FIELD_LABEL_POSITION = "LabelPosition";
        public const string FIELD_POSITION = "Position";

        /// <summary>
        /// DMS Data Item Types.
        /// </summary>
        public const int DMS_ITYPE = 10;       // PW Sets - Flat set
        public const int DMS_ITYPE_SET = 12;       // PW Sets - Hierarchical set
        public const int DMS_ITYPE_REDLINE = 13;       // Central Management Portal
        public const int DMS_ITYPE_ABSTRACT = 15;
        public const int DMS_ITYPE_OVERLAY = 16;       // 8.11.7.43 Facilitates overlays in Central Management Portal special use case

        public const int SORTDIR_DESC = 0;
        public const int SORTDIR_ASC = 1;

        /// <summary>
        /// DocumentStatus / ItemStatus.
        /// </summary>
        public const string DMS_ITEM_COMING_IN = "CI";
        public const string DMS_ITEM_IN = "I";
        public const string DMS_ITEM_GOING_OUT = "GO";
        public const string DMS_ITEM_OUT = "O";
        public const string DMS_ITEM_OUT_EXPORTED = "OX";
        public const string DMS_ITEM_OUT_SHARED = "OS";
        public const string DMS_ITEM_IN_FINAL = "IF";
        public const string DMS_ITEM_MOVING = "M";
        public const string DMS_ITEM_DELETING = "D";
        public const int DMS_ITYPE_UNKNOWN = 0;

        /// <summary>
        /// Audit Trail import image names
        /// </summary>
        public const string IMAGE_READONLY = "ReadOnly";
        public const string IMAGE_READWRITE = "ReadWrite";
        public const string IMAGE_EXPORTED = "Exported";
        public const string IMAGE_CHECKEDOUTTOME = "CheckedOutToMe";
        public const string IMAGE_FINALSTATUS = "FinalStatus";
        public const string IMAGE_VERSIONFINALSTATUS = "VersionFinalStatus";
        public const string IMAGE_SHAREDOUT = "SharedOut";
        public const string IMAGE_SHAREDOUTTOME = "SharedOutToMe";
        public const string IMAGE_CHECKEDOUT = "CheckedOut";
        public const string IMAGE_GOINGOUT = "GoingOut";
        public const string IMAGE_COMINGIN = "CommingIn";
        public const string IMAGE_UNKNOWN = "Unknown";

        public const string IMAGE_ICON_FOLDERCLOSED = "FolderClosed";
        public const string IMAGE_ICON_FOLDEROPEN = "FolderOpen";
        public const string IMAGE_ICON_PROJECTCLOSED = "ProjectClosed";
        public const string IMAGE_ICON_PROJECTOPEN = "ProjectOpen";
        public const string IMAGE_ICON_CUSTOMFOLDERCLOSED = "CustomFolderClosed";
        public const string IMAGE_ICON_CUSTOMFOLDEROPEN = "CustomFolderOpen";
        public const string IMAGE_ICON_CUSTOMFOLDERURL = "CustomFolderURL";
        public const string IMAGE_ICON_GENERICDOCUMENT = "GenericDocument";
        public const string IMAGE_ICON_OPENCONNECTION = "OpenConnection";
        public const string IMAGE_ICON_USER = "User";
        public const string IMAGE_ICON_SAVEDQUERYFOLDER = "SavedQueryFolder";
        public const string IMAGE_ICON_SAVEDQUERY = "SavedQuery";
        public const string IMAGE_ICON_SEARCHRESULTS = "SearchResults";
        public const string IMAGE_ICON_SAVEDQUERYROOT = "SavedQueryRoot";
        public const string IMAGE_ICON_SAVEDQUERIESGLOBAL = "SavedQueriesGlobal";
        public const string IMAGE_ICON_SAVEDQUERIESPERSONAL = "SavedQueriesPersonal";
        public const string IMAGE_ICON_FLATSET = "FlatSet";
        public const string IMAGE_ICON_REDLINE = "Redline";

        /// <summary>
        /// Thumbnail constants.
        /// </summary>
        public const string THUMBNAIL_KEY = "PWThumbnail";
        public const string THUMBNAIL_URL_PREFIX = "pwthumb";
        //
        // PW PROVIDER GUIDs
        //
        public const string PROVIDERID = "Bentley.ECOM.ProjectWiseProvider";
        public static readonly Guid PUBLISHER_GUID = new Guid("77719e0e-e9d4-4107-af36-9244b9e01116");
        public const string PROVIDER_NAMESPACE = "Bentley.ECOM.ProjectWiseProvider.";
        public static readonly Guid NAVIGATOR_GUID = new Guid("011DA847-3F0F-4809-9207-4E1E2EA79B30");
        public static readonly Guid SYSTEM_VIEWER_GUID = new Guid("A925B434-AB38-4a31-9C8E-D666ECCF0434");

        /// <summary>
        /// ContentGroup identifiers.
        /// </summary>
        public const string CONTENTGROUP_FOLDER_LIST = "FolderList";
        public const string CONTENTGROUP_DOCUMENT_LIST = "DocumentList";
        public const string CONTENTGROUP_REFERENCES = "References";
        public const string CONTENTGROUP_LINKED_DOCUMENTS = "LinkedDocument";
        public const string CONTENTGROUP_RELATED_DOCUMENTS = "RelatedDocuments";
        public const string CONTENTGROUP_RELATED_DOCUMENTS_PREFIX = "RelatedDocuments_";
        public const string CONTENTGROUP_CUSTOM_FOLDER_CONTENT = "CustomFolderContentsList";
        public const string CONTENTGROUP_SEARCH_RESULTS = "SearchResultsList";
        public const string CONTENTGROUP_SAVED_QUERY_RESULTS = "SavedQueryResultsList";

        public const string CONTENTGROUP_COMPONENTS_LIST_PREFIX = "ComponentsList_";
        public const string CONTENTGROUP_COMPONENTS_SUMMARY_PREFIX = "ComponentsSummary_";
        public const string CONTENTGROUP_COMPONENTS_CATEGORY_PREFIX = "ComponentsCategory_";

        public const string CONTENTGROUP_DOCUMENT_PROPERTIES = "DocumentGeneralProperties";
        public const string CONTENTGROUP_DOCUMENT_ATTRIBUTES = "DocumentAttributes";
        public const string CONTENTGROUP_DOCUMENT_MORE_ATTRIBUTES = "DocumentMoreAttributes";
        public const string CONTENTGROUP_DOCUMENT_CODE = "DocumentCode";
        public const string CATEGORY_DOCUMENT = "Document";
        public const string CATEGORY_FILE = "File";
        public const string CATEGORY_FOLDER = "Folder";
        public const string CATEGORY_ATTRIBUTES = "Attributes";
        public const string CATEGORY_MORE_ATTRIBUTES = "MoreAttributes";
        public const string CATEGORY_DOCUMENT_CODE_PARTS = "CodeParts";
        public const string CATEGORY_DOCUMENT_CODE_ADDITIONAL = "CodeAdditional";
        public const string CATEGORY_DOCUMENT_CODE_PREVIEW = "CodePreview";

        public const string CONTENTGROUP_FOLDER_PROPERTIES = "FolderProperties";

        public const string FILE_ATTACHMENT = "FileAttachment";

        /// <summary>
        /// Root path identifiers.
        /// </summary>
        public const string ROOT_PATH_DMS_FOLDERS = PROVIDER_NAMESPACE + CLASS_FOLDER;
        public const string ROOT_PATH_DMS_CUSTOM_FOLDERS = PROVIDER_NAMESPACE + CLASS_CUSTOMFOLDER;
        public const string ROOT_PATH_DMS_SAVED_SEARCH = PROVIDER_NAMESPACE + CLASS_SQUERY;
        public const string ROOT_PATH_ODS_COMPONENTS = PROVIDER_NAMESPACE + NAVNODE_COMPONENTS_CLASS;

        public const string NAVNODE_COMPONENTS_CLASS = "ODSComponent";
        public const string NAVNODE_ODSFOLDER_CLASS = "ODSFolder";

        /// <summary>
        /// Various constants.
        /// PW: Keys for context
        /// </summary>
        public const string CONTEXT_SAVED_QUERY_TYPE = "SavedQueryType";
        public const string SAVED_QUERY_TYPE_PERSONAL = "P";
        public const string SAVED_QUERY_TYPE_GLOBAL = "G";
        public const string SAVED_QUERY_ROOT = "DMSSavedQueryRoot";

        /// <summary>
        /// ODS specific
        /// </summary>
        public const string ODS_CAPROP_INSTANCEIDATTRIBUTE = "InstanceIdAttribute";
        public const string ODS_CAPROP_VISIBLE = "Visible";
        public const string ODS_CAPROP_PICKLISTCLASSID = "PicklistClassId";
        public const string ODS_CAPROP_PICKLISTCODEID = "PicklistCodeId";
        public const string ODS_CAPROP_PICKLISTVALUEID = "PicklistValueId";

        /// <summary>
        /// ODS specific
        /// </summary>
        public const string ODS_SRCH_PROP_ID = "ID";
        public const string ODS_SRCH_PROP_NAME = "Name";
        public const string ODS_SRCH_PROP_DESC = "Description";

        /// <summary>
        /// Monikers specific
        /// </summary>
        public const string MONIKER_TYPE_LOCATION = "URL";
        public const string MONIKER_TYPE_NAME = "URN";
        public const string MONIKER_TYPE_DESCRIPTION = "Description";
        public const string MONIKER_STRING_DOCUMENTS = "Documents";
        public const string MONIKER_STRING_COMPONENTS = "Components";
        public const string MONIKER_STRING_SAVEDSEARCHES = "Saved Searches";
        public const string MONIKER_STRING_PERSONAL = "Personal";
        public const string MONIKER_STRING_GLOBAL = "Global";

        // Static, dynamic, fileprop and environment schema names.
        public const string SCHEMA_STATIC_NAME = "Bentley_DMS";
        public const string SCHEMA_DYNAMIC_NAME = "Bentley_DMS_Dynamic";
        public const string SCHEMA_ODS_NAME = "Bentley_DMS_Dynamic";
        public const string SCHEMA_FILEPROP_NAME = "Bentley_DMS_Dynamic";
        public const string SCHEMA_ENV_NAME = "Bentley_DMS_Dynamic";
        public const int SCHEMA_MAJOR_VERSION = 1;
        public const int SCHEMA_MINOR_VERSION = 0;

        // Other Constants
        public const string TRUNCATED_COUNT_KEY = "TruncatedCount";

        // ReadOnlyWebParts tells ECObjects that WebParts should not be updated, trash them instead.
        public const string KEY_WEBPARTS_READONLY = "ReadOnlyWebParts";

        // INdicates the provider should overrite the auth means and delegate
        public const string KEY_FORCE_DELEGATING = "ForceLoginDelegating";
        public const string KEY_DELEGATED_IDENTITY = "DelegatedIdentity";
        public const string KEY_DELEGATE_USERNAME = "DelegateUserName";
        public const string KEY_DELEGATE_PASSWORD = "DelegatePasword";
        public const string KEY_DELEGATE_IMSUSERID = "DelegateImsUserId";

        // Used for the done node under the user node
        public const string KEY_USERNODE = "PWUserNode";


        //The presence of these keys in the instances that will be returned by providers through querying their relationships to other instances
        //are used to communicate same information needed from the provider. E.g. The PWDropdownValueListQuery informs AB's provider what additional
        //query it requires to populate a dropdown (valuelist) control.
        public const string KEY_DROPDOWN_VALUELIST = "PWDropdownValueListQuery";//Tells ECSchema to generate a dropdown 
        public const string KEY_DROPDOWN_MULTIPLE = "PWDropdownMultipleValueList";//Tells ECSchema to make a dropdown a multi select
        public const string KEY_CONTEXT_SENSITIVE_FIELD = "PWContextSensitiveField";//Tells ECSchema that given Attribute has its Multiplicity set to many
        public const string KEY_ATTRIBUTE_FIELD_NAME = "PWAttributeFieldName";

        //Context Sensitve Valuelist infrastructure was newly implemented for CONNECT, was decided that we wold keep it
        //on a separate track both on ECSchema and provider side. So It intentionally has different key names even they did same thing
        //the dropdownvaluelist above was doing.
        public const string KEY_CONTEXT_SENSITIVE_VALUELIST = "PWContextSensitiveValueList";//Tells ECSchema to generate a dropdown   
        public const string KEY_VALUELIST_UNIQUE_ID = "PWValueListId";

        public const string KEY_FIELD_CODE_TYPE= "FieldCodeType";
        public const string KEY_FIELD_ENVIRONMENT_CLASS = "FieldEnvironmentClass";
        public const string KEY_FIELD_UNIQUEID = "PWFieldInstanceId";
        public const string KEY_FIELD_LENGTH = "PWFieldLength";
        public const string KEY_FIELD_REQUIRED = "PWFieldRequired";

        public const string KEY_ATTRIBUTE_CONTEXT = "PWAttributeContext";
        public const string KEY_ATTRFIELD_UPDATEVALUE = "PWAttributeUpdateValue";
        public const string KEY_ATTRFIELD_UPDATEON = "PWAttributeUpdateOn";
        public const string KEY_ATTRFIELD_UPDATEVALUE_FIXED = "PWAttributeUpdateValueFixed";
        public const string KEY_ATTRFIELD_VALUETEMPLATE = "PWAttributeUpdateTemplate";
        public const string KEY_ATTRFIELD_VALUETEMPLATE_TYPE = "PWAttributeUpdateTemplateType";
        public const string KEY_ATTRFIELD_CODE_PLACEHOLDER_FIELD = "PWAttributeCodePlaceholderField";
        public const string KEY_TRIGGEREDFIELD = "TriggeredField";

        public const string KEY_DOCUMENTCODEVIEW = "DocumentCodeView";

        // Views specific query keys
        public const string KEY_VIEW_INSTANCEID = "PWViewInstanceId";
        public const string KEY_VIEW_NAVIGATE_TO = "PWViewTargetId";
        public const string KEY_NEEDS_VIEWS_QUERY = "PWNeedsViewQuery";
        public const string KEY_VIEWS_PROJECT_ID = "PWViewProject";
        internal const string KEY_QUERY_AS_TEMPLATE = "PWTemplate";

        // To be used for specifying new instance templates.
        internal const string KEY_NEW_INSTANCE_TEMPLATE = "PWTemplateInstance";

        // ECPerisistance seems to not use the ROOT_PATH_DMS_FOLDER prefix for the NodeType
        // inside the node info if the root node of the hierarchy has a node type different from the prefix.
        public const string KEY_FOLDER_TYPE_PROJECT = "DMSProjectFolder";

        // We do not want to repeatedly request the id of the "Documents" document node from the server
        public const string DOCUMENTS_NODE_ID = "-1";

        // PW Navigator registered its own display templates for document codes. The plugin has dependency on
        // these strings
        public const string DISPLAY_TYPE_DOCUMENT_CODE = "DocumentCode";
        internal const string DISPLAY_TYPE_TEMPLATE_FOR_NEW ="NewInstance";
        

         // Used by ECObjects to tell the createECInstanceContent methods about the parents guid
        // of new instances the user tries to create.
        public const string NEW_INSTANCE_PARENT = "NewInstanceParent";

        // ECObjects uses the key for copying and moving instances as they see fit
        public const string KEY_TARGET_LOCATION = "PWTargetLocation";
        public const string KEY_NEEDS_TARGET_LOCATION = "PWNeedsTargetLocation";
        public const string KEY_SIMPLIFIED_FILE_REPOSITORY = "PWSimplifiedFileRetrieval";

        public const string KEY_TARGET_NODE = "PWTargetNode";
        public const string KEY_TARGET_WORKDIR = "PWTargetPath";
        public const string KEY_REFERENCE_INSTANCES = "PWReferences";
        public const string KEY_TARGET_OPERATION = "PWCheckinTargets";

        // This should not be equal to any PW constant or otherwise be prefixed with the PW namepsace.
        public const string KEY_WORK_DIR = "PWWorkDir";
        public const string KEY_PARENT = "ECParentKey";
        public const string KEY_PARENT_NODE = "ECParentNode";

        public const string KEY_SORT_COLUMNS = "SortColumns";

        //This key enables queryparm models to specify that the
        //results expected need to limited to the class specified in the context.
        //This is used in the publish to folder place where the feasibility query
        //needs every result to comply with being able to go undereath the given folder (so limit to DMSFolder results)
        //and need be able to publish under TypeSystem project folders in which case it needs to limit the results to project folders.
        //use 'true' and 'false'; parsing booleans of other stuff is not supported. once a time permits using
        //custom marshalling provided by a superclass we can make this an actual boolean.

        //parent folder guid indication is already present for the expanding of nodes and expanding of templatenodes purposes. 
        //if same query model is used in other places it needs to include this indication.
        public const string KEY_VERIFY_AGAINST_CLASS = "PWVerifyAgainst";

        public const string DATETIME_FORMAT = "yyyy'-'MM'-'dd' 'HH':'mm':'ss'.'fff";
        public const string DATETIME_FORMAT_SHORT = "yyyy'-'MM'-'dd' 'HH':'mm':'ss";
      
        // Key used by the service proxy, internal since it indicates how it wants the service export to the fsr.
        internal const string KEY_EXPORT_TO_FSR = "EXPORT_TO_FSR";

        // This particular ECSession flag can be used by applications that wish to keep the ProcessCredentialsProvider
        // solely responsible for the creation of the PW connection once it is known that there is no clientpassthrough
        // authentication handled ie. client authenticates through dms standalone.
        public const string KEY_PROCESS_CREDENTIALS_SWITCH = "ProcessCredentialsProvider";

        // This key can be used to summarily reject the tasks presented to it
        public const string KEY_CLIENT_HOSTNAME = "ClientHostName";
        
        // Possibly errors in a connection
        public const string KEY_FAILURE_REASON = "PWError";



        // This key tells ECPersistence to allocate resources for opening multiple connections
        // per process. It is developed with ItemHandlerFactory`s in mind, but could be used by
        // plug-in applications, but more for fun than profit.
        public const string KEY_EXPECT_MANY_CONNECTIONS = "ExpectManyConnectionsPerProcess";

        // KEY is set by IServiceAuthenticationSession has deeper understanding of DMSServer and tells the StandardServer
        // to do its log in with admin logon or not.
        public const string AUTHENTICATION_DO_ADMIN_LOGIN = "PWDoAdminLogin";

        // KEY is passed in by WS to make recursive versions of the document
        public const string INCLUDE_VERSIONS = "IncludeVersions";

        // This is a filter parameter used by the DMSElementManager for the Graph documents of 'that time'
        // Requests documents that have been touched since a particular time interval.
        public const string KEY_FILTER_BY_LASTUPDATED = "LastUpdatedFrom";

        // Used to tell the IECInstanceUpdater AND IECInstancePublisher to process additionaly
        // componentproperties since some instnace already contains some.
        public const string KEY_INSTANCE_UPTODATE = "PWECPlugin_InstanceUpToDate";

        // Used to query for the parent folder ID from the IECProperty object
        public const string PARENT_DMS_FOLDER_ID = "PARENTID";

        public const string SEARCH_TYPE_DOCUMENTS = "1";
        public const string SEARCH_TYPE_FOLDERS = "2";
        public const string SEARCH_ITEMTYPE_SEPARATOR = ",";
        public const string SEARCH_CLASS_PROPERTY_SEPARATOR = "#";

        public const string FILE_EXT_IPARM = "I";

        public const string FILE_EXT_IPS = "IPS";
        public const string FILE_EXT_DGN = "DGN";
        public const string FILE_EXT_DWG = "DWG";
        public const string FILE_EXT_DPR = "DPR";
        public const string OVERLAY_DGN_EXTENSION = ".overlay.dgn";
    }
}
