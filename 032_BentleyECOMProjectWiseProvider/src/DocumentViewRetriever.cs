/*
 * Builds presentation content groups for ProjectWise documents: property tabs, document and
 * set-member lists, a preview pane, a document-code view, a new-document form and an
 * environment-attribute view. Each group pairs a list of FieldDisplayInfo column definitions with
 * ECQuery objects over the Bentley_DMS schema, and the queries are handed to the caller rather
 * than run here. The only queries run here are look-ups: set flags, read-only flags, the folder's
 * environment, preview view columns and code-sheet editability. GetView picks the builder.
 * PrepareDocumentForPropertiesView runs before any builder that needs read-only flags.
 * AddDocumentAttributeFields is shared by the properties, code, attribute and new-document views,
 * and it either appends attribute fields to the caller's list or emits one group per attribute
 * page.
 */
namespace Bentley.ECOM.ProjectWiseProvider
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Drawing;
    using Bentley.ECObjects;
    using Bentley.ECObjects.Instance;
    using Bentley.ECObjects.Schema;
    using Bentley.ECObjects.UI;
    using Bentley.EC.AbstractUI;
    using Bentley.EC.Persistence;
    using Bentley.EC.Persistence.Query;
    using Bentley.EC.Presentation;
    using Bentley.EC.Presentation.Navigation;
    using Bentley.EC.Presentation.View;
    using Bentley.ECSystem;
    using Bentley.ECSystem.Repository;
    using Bentley.Exceptions;
    using Bentley.Collections;

    /// <summary>
    /// Retrieves views on ProjectWise documents using the Extended Presentation Framework.
    /// </summary>
    internal partial class DocumentViewRetriever : BaseViewRetriever
    {
        private const string ENV_LAYOUT_CACHE_KEY = "EnvLayoutCache";
        private const double FIELD_DTU_TO_PIXEL_WIDTH_SCALE = 1.5;

        /// <summary>
        /// Initializes a new instance of the DocumentViewerRetriever class.
        /// </summary>
        /// <param name="viewData">The source view data for which this retriever
        /// is to be used.</param>
        public DocumentViewRetriever(DMSServerExtension.GetViewData viewData) : base(viewData, "PropertyPane")
        {
        }

        /// <summary>
        /// Gets a view on a single locatable item.
        /// </summary>
        /// <param name="ecView">The view to set up.</param>
        /// <param name="navNode">The item being viewed.</param>
        /// <param name="displayType">The requested display type for the view.</param>
        /// <param name="classIdsIn">The class Ids to include.</param>
        /// <param name="classIdsEx">The class Ids to exclude.</param>
        /// <returns>A view on the locatable item.</returns>
        protected override IEnumerable<ContentGroup> GetView(ECView ecView, NavNode navNode, string displayType,
            string[] classIdsIn, string[] classIdsEx)
        {
            // The preview path needs context data that contains a GeneratePreview key, and only
            // the key's presence is checked, not its value. If GetPreviewPaneView returns null
            // because the view-column query gave no result set, dispatch falls through to the
            // checks below instead of returning an empty view.
            if (GetViewData.ContextData != null)
            {
                if (GetViewData.ContextData.ContainsKey("GeneratePreview"))
                {
                    ContentGroup contentGroup = GetPreviewPaneView(GetViewData.Connection, navNode, classIdsIn, classIdsEx);

                    if (contentGroup != null)
                    {
                        ecView.Label = "Document Preview Pane View";
                        return new ContentGroup[] { contentGroup };
                    }
                }
            }

            // Only nodes whose class is not DMSDocument reach the environment check. Their class
            // is looked up in the Bentley_DMS_Dynamic schema and tested against DMSEnvironment
            // from the static schema. A document's own attributes are shown through the property
            // pane instead.
            if ("DMSDocument" != navNode.Key.ClassName)
            {
                PersistenceService persistenceService = PersistenceServiceFactory.GetService();
                object schemaContext = persistenceService.GetSchemaContext(GetViewData.Connection);
                IECSchema dmsSchema = ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null,
                    schemaContext);
                IECSchema dynamicSchema = ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0, SchemaMatchType.Exact, null,
                    schemaContext);
                IECClass environmentBaseClass = dmsSchema.GetClass("DMSEnvironment");
                IECClass navNodeClass = dynamicSchema.GetClass(navNode.Key.ClassName);

                // A node class derived from DMSEnvironment is treated as an attribute sheet, and
                // the dynamic class itself becomes the environment whose fields are shown.
                if (navNodeClass.Is(environmentBaseClass))
                {
                    return GetDocumentAttributesView(ecView, navNode, dmsSchema, schemaContext, navNodeClass);
                }
            }

            // Checks run in this order: preview, then environment sheet, then the DocumentCode
            // display type. Any other display type is handled by the base retriever.
            if ("DocumentCode" == displayType)
            {
                return GetDocumentCodeView(ecView, navNode, classIdsIn, classIdsEx);
            }
            else
            {
                return base.GetView(ecView, navNode, displayType, classIdsIn, classIdsEx);
            }
        }

        /// <summary>
        /// Gets a view on the parent of a locatable item.
        /// </summary>
        /// <param name="ecView">The view to set up.</param>
        /// <param name="navNode">The item for which the parent is being viewed.</param>
        /// <param name="classIdsIn">The class Ids to include.</param>
        /// <param name="classIdsEx">The class Ids to exclude.</param>
        /// <returns>A view of the parent of the locatable item.</returns>
        protected override IEnumerable<ContentGroup> GetSpatialView(ECView ecView, NavNode navNode,
            string[] classIdsIn, string[] classIdsEx)
        {
            // The spatial view and the flexible list share GetDocumentListView and differ only in
            // display type and label. A null group, which happens when the node's document key
            // matches nothing, yields null rather than an empty array.
            ContentGroup contentGroup = GetDocumentListView(navNode, classIdsIn, classIdsEx, "Spatial");
            if (contentGroup != null)
            {
                ecView.Label = "Spatial";
                return new ContentGroup[] { contentGroup };
            }
            return null;
        }

        /// <summary>
        /// Gets a view on the children of a locatable item.
        /// </summary>
        /// <param name="ecView">The view to set up.</param>
        /// <param name="navNode">The item for which the children are being viewed.</param>
        /// <param name="classIdsIn">The class Ids to include.</param>
        /// <param name="classIdsEx">The class Ids to exclude.</param>
        /// <returns>A view of the children of the locatable item.</returns>
        protected override IEnumerable<ContentGroup> GetFlexibleListView(ECView ecView, NavNode navNode,
            string[] classIdsIn, string[] classIdsEx)
        {
            // Same builder as the spatial view, with the FlexibleList display type.
            ContentGroup contentGroup = GetDocumentListView(navNode, classIdsIn, classIdsEx, "FlexibleList");
            if (contentGroup != null)
            {
                ecView.Label = "Document List View";
                return new ContentGroup[] { contentGroup };
            }
            return null;
        }

        /// <summary>
        /// Gets a view of the properties of a locatable item.
        /// </summary>
        /// <param name="ecView">The view to set up.</param>
        /// <param name="navNode">The item for which the properties are being viewed.</param>
        /// <param name="classIdsIn">The class Ids to include.</param>
        /// <param name="classIdsEx">The class Ids to exclude.</param>
        /// <returns>A view of the properties of the locatable item.</returns>
        protected override IEnumerable<ContentGroup> GetPropertyPaneView(ECView ecView, NavNode navNode,
            string[] classIdsIn, string[] classIdsEx)
        {
            ecView.Label = LocalizedStrings.ViewLabel_DocumentProperties;
            // This always yields exactly one group: the tab container built by
            // GetDocumentPropertiesView.
            return new ContentGroup[] { GetDocumentPropertiesView(navNode, classIdsIn, classIdsEx) };
        }

        /// <summary>
        /// Gets a view for creating a new locatable item.
        /// </summary>
        /// <param name="ecView">The view to set up.</param>
        /// <param name="navNode">The parent item for which the new item will be created.</param>
        /// <returns>A view of the properties of the new instance to be created.</returns>
        protected override IEnumerable<ContentGroup> GetNewInstanceView(ECView ecView, NavNode navNode)
        {
            ecView.Label = LocalizedStrings.ViewLabel_NewDocumentProperties;
            // The context data is passed through because it carries the parent folder key under
            // NewInstanceParent, and that key drives name generation, pick-list filtering and
            // attribute fields.
            return new ContentGroup[] { GetNewDocumentView(GetViewData.Connection, navNode, GetViewData.ContextData) };
        }

        /// <summary>
        /// Gets a list view on a document
        /// </summary>
        /// <param name="navNode">The item to be viewed.</param>
        /// <param name="classIdsIn">The class Ids to include.</param>
        /// <param name="classIdsEx">The class Ids to exclude.</param>
        /// <param name="displayType">The requested display type to use.</param>
        /// <returns>A list view of the item.</returns>
        protected virtual ContentGroup GetDocumentListView(NavNode navNode, string[] classIdsIn, string[] classIdsEx,
            string displayType)
        {
            // The node's key is expected to identify a DMSDocument. The set-type query below
            // filters on that key, and if nothing matches, the whole list view is abandoned.
            RepositoryConnection connection = GetViewData.Connection;
            // Obtain the ECClasses from Bentley_DMS and AttributeClass schemas.
            List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo>();
            PersistenceService frameworkService = PersistenceServiceFactory.GetService();
            object schemaContext = frameworkService.GetSchemaContext(connection);
            IECSchema schema = ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null,
                schemaContext);
            IECClass documentClass = schema.GetClass("DMSDocument");
            IECClass folderClass = schema.GetClass("DMSFolder");

            // Required fields are seeded first, and this same list instance is then passed to
            // GetViewDisplayInfo and GetDocumentQuery and finally assigned to the group. Columns
            // added by any of these calls therefore end up in one shared list.
            AddRequiredProperties(fieldDisplayInfos);

            ContentGroup contentGroup = new ContentGroup();
            contentGroup.DisplayType = displayType;
            contentGroup.Name = "DocumentList";
            contentGroup.Label = "Document List";
            contentGroup.Queries = new List<ECQuery>();
            WhereCriteria viewCriteria = Utility.GetViewCriteria(schema, navNode.Key);
            // The view criteria come from the node key. GetViewDisplayInfo resolves which saved
            // view applies, and its CurrentViewId is published on the group as PWViewInstanceId.
            DisplayClassPropertyList displayPropertyList = GetViewDisplayInfo(connection, schema, viewCriteria, fieldDisplayInfos);
            contentGroup.CustomAttributes["PWViewInstanceId"] = displayPropertyList.CurrentViewId;

            #region Query for Master/Replica/Singleton special cases
            // Limit results to individual items unless the content is a set member or project master

            bool isMaster = false;
            bool isReplica = false;

            ECKeyExpression folderKeyCriterion = new ECKeyExpression(navNode.Key);
            // This look-up runs now, not at display time. It reads only SetType and IsMaster of
            // the node's own document so the method can choose how to filter the list.
            ECQuery folderQuery = QueryHelper.CreateQuery
            (
                schema,
                new string[] { "DMSDocument" }
            );
            folderQuery.SelectProperties("SetType", "IsMaster");
            folderQuery.WhereExpressions(folderKeyCriterion);
            PersistenceService folderService = PersistenceServiceFactory.GetService();
            using (QueryResults folderResults = folderService.ExecuteQuery(connection, folderQuery, -1))
            {
                // A missing result set and an empty one are treated alike: the method returns
                // null, and GetSpatialView and GetFlexibleListView then return null too.
                if (null == folderResults || 0 == folderResults.Count)
                {
                    return null;
                }
                IECInstance folderInstance = folderResults.GetElement(0);
                IECPropertyValue setIndicator = folderInstance["SetType"];
                // A positive SetType marks the document as a replica, and a positive IsMaster
                // marks it as a master. A null property value leaves the flag false. Both flags
                // can be set at once, and master handling then adds the extra query below.
                if (null != setIndicator && 0 < setIndicator.IntValue)
                {
                    isReplica = true;
                }
                IECPropertyValue masterIndicator = folderInstance["IsMaster"];
                if (null != masterIndicator && 0 < masterIndicator.IntValue)
                {
                    isMaster = true;
                }
            }

            WhereCriteria viewSubCriteria = new WhereCriteria();

            // For a set, the criterion walks from each candidate DMSDocument backward through
            // MemberDocument to a DMSSetMember, then backward through MasterChildren to the keyed
            // document. The list then holds the set's members rather than the document itself.
            if (isReplica || isMaster)
            {
                // Master and Replica cases deal with a select relationship from a single ECKey
                // ECKey is a Document
                viewSubCriteria.WhereRelatedAccessorExpressions
                (
                    schema,
                    RelatedClassSpecifier.FormatString("MemberDocument", RelatedInstanceDirection.Backward, "DMSSetMember") + "."
                    + RelatedClassSpecifier.FormatString("MasterChildren", RelatedInstanceDirection.Backward, "DMSDocument"),
                    folderKeyCriterion
                );
            }
            else
            {
                // Otherwise just filter on the single key
                // ECKey is a Document
                viewSubCriteria.Add(folderKeyCriterion);
            }

            // The same column list and view display info are used for every query, so rows from
            // the master query and the member query share columns.
            ECQuery query = GetDocumentQuery(viewSubCriteria, fieldDisplayInfos, displayPropertyList);
            #endregion Query for Master/Replica/Singleton special cases

            // A master gets two queries, added in this order: its own key first, then its members.
            // A replica gets only the member query, and a plain document gets only its own key.
            if (isMaster)
            {
                // A master also lists the master document itself ahead of its members
                WhereCriteria searchSetCriteria = new WhereCriteria();
                searchSetCriteria.Add(folderKeyCriterion);
                ECQuery searchSetQuery = GetDocumentQuery(searchSetCriteria, fieldDisplayInfos, displayPropertyList);
                contentGroup.Queries.Add(searchSetQuery);
                contentGroup.Queries.Add(query);
            }
            else
            {
                contentGroup.Queries.Add(query);
            }

            #region Add Query

            // The list is assigned after both queries are built, so any columns added while
            // building them are included.
            contentGroup.FieldDisplayInfos = fieldDisplayInfos;

            return contentGroup;

            #endregion Add Query
        }

        /// <summary>
        /// Gets a view of the properties of a document
        /// </summary>
        /// <param name="navNode">The document for which the properties are being viewed.</param>
        /// <param name="classIdsIn">The class Ids to include.</param>
        /// <param name="classIdsEx">The class Ids to exclude.</param>
        /// <returns>A view of the document properties.</returns>
        protected virtual ContentGroup GetDocumentPropertiesView(NavNode navNode, string[] classIdsIn,
            string[] classIdsEx)
        {
            // Builds a Tabs group. The General tab (optionally wrapped with a thumbnail) comes
            // first, then References, then an optional audit trail and an optional Components tab.
            RepositoryConnection connection = GetViewData.Connection;

            // Obtain the ECInstance and ECClasses from Bentley_DMS schema.
            List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo>();
            FieldDisplayInfo fieldDisplayInfo;
            PersistenceService frameworkService = PersistenceServiceFactory.GetService();
            object schemaContext = frameworkService.GetSchemaContext(connection);
            IECSchema schema = ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null,
                schemaContext);
            IECClass documentClass = schema.GetClass("DMSDocument");
            IECClass workflowClass = schema.GetClass("DMSWorkflow");
            IECClass stateClass = schema.GetClass("DMSState");
            IECClass applicationClass = schema.GetClass("DMSApplication");
            IECClass departmentClass = schema.GetClass("DMSDepartment");

            DocumentViewRetriever.PreparedDocumentInfo documentInfo;
            // This must run before any field is defined, because the read-only flags, project id,
            // document GUID and current application and department ids all come from documentInfo.
            PrepareDocumentForPropertiesView(connection, schema, schemaContext, navNode, out documentInfo);

            ContentGroup tabGroup = new ContentGroup();
            tabGroup.DisplayType = "Tabs";
            tabGroup.Name = "DocumentPropertiesTabGroup";
            tabGroup.Label = LocalizedStrings.ContentGroupLabel_DocumentPropertiesTabs;

            ContentGroup rootContentGroup = new ContentGroup();
            rootContentGroup.DisplayType = "PropertyPane";
            rootContentGroup.Queries = new List<ECQuery>();
            // Three categories group the General-tab fields: Document, File and Folder. Each field
            // attaches a category through its custom attributes.
            IECInstance documentPropertiesCategory = ECPropertyPane.CreateCategory("Document", LocalizedStrings.CategoryLabel_Document,
                LocalizedStrings.CategoryDescription_Document, 400000);
            IECInstance fileCategory = ECPropertyPane.CreateCategory("File", LocalizedStrings.CategoryLabel_File,
                LocalizedStrings.CategoryDescription_File, 300000);
            IECInstance folderCategory = ECPropertyPane.CreateCategory("Folder", LocalizedStrings.CategoryLabel_Folder,
                LocalizedStrings.CategoryDescription_Folder, 200000);
            fieldDisplayInfos.Clear();
            // Document name
            fieldDisplayInfo = new FieldDisplayInfo("Name", LocalizedStrings.FieldLabel_DocumentName, true,
                documentInfo.readOnly, "Name", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Description
            fieldDisplayInfo = new FieldDisplayInfo("Description", LocalizedStrings.FieldLabel_DocumentDescription,
                true, documentInfo.readOnly, "Description", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Version
            fieldDisplayInfo = new FieldDisplayInfo("Version", LocalizedStrings.FieldLabel_Version, true,
                true, "VersionString", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Sequence
            fieldDisplayInfo = new FieldDisplayInfo("Sequence", LocalizedStrings.FieldLabel_Sequence, true,
                true, "VersionNo", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(int));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Workflow
            fieldDisplayInfo = new FieldDisplayInfo("Workflow", LocalizedStrings.FieldLabel_Workflow, true,
                true, "DocumentWorkflow:0:DMSWorkflow.Label", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // State
            fieldDisplayInfo = new FieldDisplayInfo("State", LocalizedStrings.FieldLabel_State, true,
                true, "DocumentState:0:DMSState.Label", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Application
            fieldDisplayInfo = new FieldDisplayInfo("Application", LocalizedStrings.FieldLabel_Application, true,
                documentInfo.readOnly, "DocumentApplication:0:DMSApplication.Name",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            // The application pick list is limited to applications whose FolderID equals the
            // document's project id. For a document that was not found, projectId stays -1.
            ECQuery applicationQuery = QueryHelper.CreateQuery(schema, applicationClass.Name);
            applicationQuery.SelectProperties("Name");
            applicationQuery.WhereClause.Add(new Bentley.EC.Persistence.Query.Expression
            (
                RelationalOperator.EQ, "FolderID", documentInfo.projectId
            ));
            // When the document already has an application, its id is added as a second expression
            // and joined with OR. The list then reads "in this project OR the current one", so the
            // assigned value stays selectable even if it belongs elsewhere.
            if (null != documentInfo.applicationId)
            {
                applicationQuery.WhereClause.Add(new ECInstanceIdExpression(documentInfo.applicationId));
                // Index 1 is the second where-expression, the one just added. Setting OR before it
                // joins it to the FolderID test.
                applicationQuery.WhereClause.SetLogicalOperatorBefore(1, LogicalOperator.OR);
            }
            applicationQuery.OrderBy.Add("Name", true);
            // Attaches the pick-list query to the field so it is edited through the
            // DocumentApplication relationship instead of as plain text.
            RelationshipModifierField.SetRelationshipModifierField(connection, fieldDisplayInfo, applicationQuery, false);
            fieldDisplayInfos.Add(fieldDisplayInfo);
                      
            // Department
            fieldDisplayInfo = new FieldDisplayInfo("Department", LocalizedStrings.FieldLabel_Department, true,
                documentInfo.readOnly, "DocumentDepartment:0:DMSDepartment.Label",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            ECQuery departmentQuery = QueryHelper.CreateQuery(schema, departmentClass.Name);
            departmentQuery.SelectProperties("Label");
            departmentQuery.WhereClause.Add(new Bentley.EC.Persistence.Query.Expression
            (
                RelationalOperator.EQ, "FolderID", documentInfo.projectId
            ));
            // Same pattern as Application: departments of the project folder OR the department
            // currently assigned.
            if (null != documentInfo.departmentId)
            {
                departmentQuery.WhereClause.Add(new ECInstanceIdExpression(documentInfo.departmentId));
                departmentQuery.WhereClause.SetLogicalOperatorBefore(1, LogicalOperator.OR);
            }
            departmentQuery.OrderBy.Add("Label", true);
            RelationshipModifierField.SetRelationshipModifierField(connection, fieldDisplayInfo, departmentQuery, false);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Status
            fieldDisplayInfo = new FieldDisplayInfo("Status", LocalizedStrings.FieldLabel_Status, true,
                true, "Status", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Node
            fieldDisplayInfo = new FieldDisplayInfo("Node", LocalizedStrings.FieldLabel_Node,
                true, true, "Node", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // OutTo
            fieldDisplayInfo = new FieldDisplayInfo("OutTo",
                LocalizedStrings.FieldLabel_OutTo, true, true, "DocumentCheckedOutTo:0:DMSUser.Label",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // OutToOn
            fieldDisplayInfo = new FieldDisplayInfo("OutToOn", LocalizedStrings.FieldLabel_On, true, true,
                "DmsDate", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(DateTime));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // CreatedBy
            fieldDisplayInfo = new FieldDisplayInfo("CreatedBy",
                LocalizedStrings.FieldLabel_CreatedBy, true, true, "DocumentCreator:0:DMSUser.Label",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // CreatedByOn
            fieldDisplayInfo = new FieldDisplayInfo("CreatedByOn",
                LocalizedStrings.FieldLabel_On, true, true, "CreationTime",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(DateTime));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // UpdatedBy
            fieldDisplayInfo = new FieldDisplayInfo("UpdatedBy",
                LocalizedStrings.FieldLabel_UpdatedBy, true, true, "DocumentUpdater:0:DMSUser.Label",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // UpdatedByOn
            fieldDisplayInfo = new FieldDisplayInfo("UpdatedByOn",
                LocalizedStrings.FieldLabel_On, true, true, "UpdateTime",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(DateTime));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // File name
            fieldDisplayInfo = new FieldDisplayInfo("FileName", LocalizedStrings.FieldLabel_FileName, true,
                documentInfo.fileReadOnly, "FileName", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            // The custom-attribute key is the category class name taken from the Document
            // category, while the value stored is fileCategory. That value is what places the
            // field under File.
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, fileCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Size
            fieldDisplayInfo = new FieldDisplayInfo("FileSize", LocalizedStrings.FieldLabel_FileSize, true, true,
                "Size", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, fileCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // An extended-type instance for Size is attached to the FileSize field, with its
            // Standard value set to the Size enum value, so the pane can render the value with
            // size formatting.
            IECInstance sizeControl = ECPropertyPane.CreateExtendedType(
                ECPropertyPane.PropertyExtendedType.Size.ToString());
            sizeControl["Standard"].IntValue = (int)ECPropertyPane.PropertyExtendedType.Size;
            fieldDisplayInfo.CustomAttributes.Add(ECPropertyPane.PropertyExtendedType.Size.ToString(), sizeControl);

            // Storage
            fieldDisplayInfo = new FieldDisplayInfo("Storage", LocalizedStrings.FieldLabel_Storage, true,
            true, "DocumentStorage:0:DMSStorage.Label", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
            typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, fileCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // FileUpdatedBy
            fieldDisplayInfo = new FieldDisplayInfo("FileUpdatedBy",
                LocalizedStrings.FieldLabel_FileUpdatedBy,
                true, true, "DocumentFileUpdater:0:DMSUser.Label",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, fileCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // FileUpdatedOn
            fieldDisplayInfo = new FieldDisplayInfo("FileUpdatedOn",
                LocalizedStrings.FieldLabel_On, true, true, "FileUpdateTime",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(DateTime));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, fileCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // FolderName
            fieldDisplayInfo = new FieldDisplayInfo("FolderName", LocalizedStrings.FieldLabel_FolderName, true,
                true, "DocumentParent:0:DMSFolder.NamePath",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, folderCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // FolderDescription
            fieldDisplayInfo = new FieldDisplayInfo("FolderDescription", LocalizedStrings.FieldLabel_FolderDescription, true,
                true, "DocumentParent:0:DMSFolder.Description",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, folderCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // EnvironmentName
            fieldDisplayInfo = new FieldDisplayInfo("EnvironmentName", LocalizedStrings.FieldLabel_EnvironmentName, true,
                true, "DocumentParent:0:DMSFolder.FolderEnvironment:0:DMSEnvironmentInfo.Name",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, folderCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // EnvironmentDescription
            fieldDisplayInfo = new FieldDisplayInfo("EnvironmentDescription", LocalizedStrings.FieldLabel_EnvironmentDescription, true,
                true, "DocumentParent:0:DMSFolder.FolderEnvironment:0:DMSEnvironmentInfo.Description",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, folderCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // documentAbstract is set only for the abstract-annotation item type. It flags the
            // group as accepting a file attachment.
            if (documentInfo.documentAbstract)
            {
                rootContentGroup.CustomAttributes["FileAttachment"] = true;
            }

            // Document properties query
            ECQuery documentQuery = QueryHelper.CreateQuery(schema, "DMSDocument");
            // The flat properties behind the field accessors are selected here. The related values
            // are added further down, after the attribute fields have attached their own related
            // select.
            documentQuery.SelectProperties
            (
                "Name", "Description", "VersionString",
                "VersionNo", "DmsStatus", "Status",
                "Node", "DmsDate", "CreationTime",
                "UpdateTime", "FileName", "Size",
                "FileUpdateTime"
            );
            
            List<ContentGroup> docTabsContentGroups = new List<ContentGroup>();

            // contentGroups is null, so attribute fields are appended to this same field list and
            // one related select for the environment class is added to documentQuery, rather than
            // building separate tabs. The bool result is ignored, so a folder without an
            // environment simply shows no attribute fields.
            AddDocumentPropertiesViewAttribGuiFields(null, documentQuery, connection, navNode, fieldDisplayInfos,
                    schema, schemaContext, documentInfo.readOnly, documentInfo.readOnlyFinalStatus, false);

            rootContentGroup.FieldDisplayInfos = fieldDisplayInfos;

            // Related values shown in the general tab
            documentQuery.SelectRelatedProperties("DocumentCreator", RelatedInstanceDirection.Forward,
                "DMSUser", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentCheckedOutTo", RelatedInstanceDirection.Forward,
                "DMSUser", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentUpdater", RelatedInstanceDirection.Forward,
                "DMSUser", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentFileUpdater", RelatedInstanceDirection.Forward,
                "DMSUser", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentStorage", RelatedInstanceDirection.Forward,
                "DMSStorage", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentWorkflow", RelatedInstanceDirection.Forward,
                "DMSWorkflow", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentState", RelatedInstanceDirection.Forward,
                "DMSState", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentApplication", RelatedInstanceDirection.Forward,
                "DMSApplication", new string[] { "Name" });
            documentQuery.SelectRelatedProperties("DocumentDepartment", RelatedInstanceDirection.Forward,
                "DMSDepartment", new string[] { "Label" });
            documentQuery.SelectRelatedProperties("DocumentParent", RelatedInstanceDirection.Forward,
                "DMSFolder", new string[] { "NamePath", "Description" });
            // Two relationship hops fetch the environment info through the parent folder. This
            // matches the EnvironmentName and EnvironmentDescription accessors.
            documentQuery.SelectRelatedProperties
            (
                RelatedClassSpecifier.FormatString("DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder") + "."
                + RelatedClassSpecifier.FormatString("FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo"),
                new string[] { "Name", "Description" }
            );

            rootContentGroup.Queries.Add(documentQuery);

            // Create a where clause expression that joins the instance we are looking up.
            ECQueryHelper.WhereExpressions(documentQuery,
                new ECInstanceIdExpression(navNode.Key.InstanceId));

            UserSettings userSettings = UserSettings.GetInstance(connection);
            // With thumbnails on, rootContentGroup is replaced by a HorizontalFlow wrapper holding
            // the image and then the property pane. The name and label set next land on the
            // wrapper, not on the inner pane.
            if (null != userSettings && userSettings.ShowDocumentThumbnail)
            {
                ContentGroup propertyContentGroup = rootContentGroup;
                ContentGroup imageContentGroup = new ContentGroup();

                imageContentGroup.DisplayType = "Image";
                imageContentGroup.Name = "DocumentThumbnail";
                // The image group is keyed by the document GUID from
                // PrepareDocumentForPropertiesView. That GUID stays null if the document query
                // found no row.
                imageContentGroup.CustomAttributes["PWThumbnail"] = documentInfo.docGuid;

                rootContentGroup = new ContentGroup();
                rootContentGroup.DisplayType = "HorizontalFlow";
                rootContentGroup.ContentGroups = new List<ContentGroup>();
                rootContentGroup.ContentGroups.Add(imageContentGroup);
                rootContentGroup.ContentGroups.Add(propertyContentGroup);
            }
            rootContentGroup.Name = "DocumentGeneralProperties";
            rootContentGroup.Label = LocalizedStrings.ContentGroupLabel_GeneralTab;
            // The list is still empty here, so inserting at 0 makes General the first tab. Tabs
            // added after it follow in the order they are appended.
            docTabsContentGroups.Insert(0, rootContentGroup);

            // Document reference tab
            ContentGroup documentReferencesContentGroup =  GetDocumentReferencesGroup(schema, navNode);
            // The references tab is added unconditionally. The audit and components tabs depend on
            // user and datasource settings.
            docTabsContentGroups.Add(documentReferencesContentGroup);

            // Document audit tab
            if (null != userSettings && userSettings.ShowAuditTrailInDocumentProps)
            {
                docTabsContentGroups.Add(GetAuditTrailContentGroup(schema, navNode));
            }

            // Document components tab
              DatasourceSettings datasourceSettings = DatasourceSettings.GetInstance(connection);
              if (null != datasourceSettings && datasourceSettings.DisplayComponents)
              {
                  // A null group means the component look-up returned no map, and then no tab is
                  // added.
                  ContentGroup documentComponentsContentGroup =  GetDocumentComponentsGroup(connection, schemaContext, navNode);
                  if (documentComponentsContentGroup != null)
                  {
                      docTabsContentGroups.Add(documentComponentsContentGroup);
                  }
              }

            tabGroup.ContentGroups = docTabsContentGroups;

            return tabGroup;


        }

        /// <summary>
        /// Builds a single property pane for an environment attribute sheet node. The interface id
        /// and context node key come from the node's extended data when present.
        /// </summary>
        protected virtual IEnumerable<ContentGroup> GetDocumentAttributesView(ECView ecView, NavNode navNode, 
            IECSchema staticSchema, object schemaContext, IECClass environmentClass)
        {
            string interfaceId = null;
            if (navNode.ExtendedData.ContainsKey("Interface"))
            {
                interfaceId = navNode.ExtendedData["Interface"].ToString();
            }

            ECTypedKey ctxNodeKey = null;
            if (navNode.ExtendedData.ContainsKey("ContextNodeKey"))
            {
                ctxNodeKey = (ECTypedKey)navNode.ExtendedData["ContextNodeKey"];
            }

            ecView.Label = LocalizedStrings.ViewLabel_DocumentAttributes;
            List<ContentGroup> docTabsContentGroups = new List<ContentGroup>();

            DocumentViewRetriever.PreparedDocumentInfo documentInfo;
            // On the path from GetView the class name is never DMSDocument, so a fresh info object
            // is used there with readOnly and readOnlyFinalStatus both false, and the fields stay
            // editable.
            bool documentSpecified = navNode.Key.ClassName == "DMSDocument";
            if (!documentSpecified)
            {
                documentInfo = new DocumentViewRetriever.PreparedDocumentInfo();
                documentInfo.readOnly = documentInfo.readOnlyFinalStatus = false;
            }
            else
            {
                PrepareDocumentForPropertiesView(GetViewData.Connection, staticSchema, schemaContext,
                    navNode, out documentInfo);
            }

            // The dynamic class name is decoded back to the raw environment id.
            // AddDocumentAttributeFields re-encodes it to find the same class, so the decode here
            // and the encode there must stay inverse.
            string docEnvName = environmentClass.Name;
            ECNameValidation.DecodeFromValidName(ref docEnvName);

            ContentGroup rootContentGroup = new ContentGroup();
            rootContentGroup.Name = "DocumentAttributes";
            rootContentGroup.Label = "Environment attributes";
            rootContentGroup.DisplayType = "PropertyPane";
            List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo>();

            ECQuery documentQuery = QueryHelper.CreateQuery(staticSchema, "DMSDocument");
            // The query targets DMSDocument filtered by the node's instance id and carries the
            // PWTemplate marker on its where clause, as the new-document query does.
            documentQuery.WhereExpressions(new ECInstanceIdExpression(navNode.Key.InstanceId));

            documentQuery.WhereClause.ExtendedDataValueSetter["PWTemplate"] = true;

            rootContentGroup.Queries = new List<ECQuery>(new ECQuery[] { documentQuery });

            // contentGroups is null, so fields are appended to the local list and contextNodeKey
            // is not used. A null interfaceId falls back to the user's active interface inside the
            // callee.
            AddDocumentAttributeFields(null, documentQuery, GetViewData.Connection, fieldDisplayInfos,
                staticSchema, schemaContext, documentInfo.readOnly, documentInfo.readOnlyFinalStatus, docEnvName,
                interfaceId, ctxNodeKey, false, documentSpecified);

            rootContentGroup.FieldDisplayInfos = fieldDisplayInfos;

            return new ContentGroup[] { rootContentGroup };
        }

        /// <summary>
        /// Gets the code view for a document
        /// </summary>
        /// <param name="navNode">The document for which the code is being viewed.</param>
        /// <param name="classIdsIn">The class Ids to include.</param>
        /// <param name="classIdsEx">The class Ids to exclude.</param>
        /// <returns>A code view of the document.</returns>
        protected virtual IEnumerable<ContentGroup> GetDocumentCodeView(ECView ecView, NavNode navNode,
            string[] classIdsIn, string[] classIdsEx)
        {
            RepositoryConnection connection = GetViewData.Connection;

            // The code view builds no query or field list of its own. Everything comes from the
            // attribute pages produced with collectCodeFields set.
            PersistenceService frameworkService = PersistenceServiceFactory.GetService();
            object schemaContext = frameworkService.GetSchemaContext(connection);
            IECSchema schema = ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null,
                schemaContext);

            DocumentViewRetriever.PreparedDocumentInfo documentInfo;
            // Only readOnly and readOnlyFinalStatus are used from the prepared info here.
            PrepareDocumentForPropertiesView(connection, schema, schemaContext, navNode, out documentInfo);

            ecView.Label = LocalizedStrings.ViewLabel_DocumentCode;
            List<ContentGroup> contentGroups = new List<ContentGroup>();

            // documentQuery and fieldDisplayInfos are null while contentGroups is a list, which
            // selects the per-page branch: each page gets its own query built from navNode.Key. If
            // the attribute helper returns false, the view has no groups.
            AddDocumentPropertiesViewAttribGuiFields(contentGroups, null, connection, navNode, null,
                schema, schemaContext, documentInfo.readOnly, documentInfo.readOnlyFinalStatus, true);

            return contentGroups;
        }

        /// <summary>
        /// Gets the view for a new document
        /// </summary>
        /// <param name="navNode">The parent for which a new document is being added.</param>
        /// <returns>A view of the new document.</returns>
        protected virtual ContentGroup GetNewDocumentView(RepositoryConnection connection, NavNode navNode,
            IExtendedParameters contextMap)
        {
            // The parent folder key comes from the context map and defaults to null. Without it
            // the form still builds, but it has no default name or description, unfiltered pick
            // lists, no attribute fields and no folder restriction.
            ECTypedKey parentKey = contextMap.GetValueAs<ECTypedKey>("NewInstanceParent",null);
            if (null != parentKey)
            {
                // The parent folder is checked for permission to create items before any view is
                // built.
                DmsUtility.Utilities.EnsureCanCreateItem(connection, parentKey.InstanceId, true);
            }

            // Obtain the ECInstance and ECClasses from Bentley_DMS and AttributeClass schemas.
            List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo>();
            FieldDisplayInfo fieldDisplayInfo;
            PersistenceService frameworkService = PersistenceServiceFactory.GetService();
            object schemaContext = frameworkService.GetSchemaContext(connection);
            IECSchema schema = ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null,
                schemaContext);
            IECClass documentClass = schema.GetClass("DMSDocument");
            IECClass applicationClass = schema.GetClass("DMSApplication");
            IECClass departmentClass = schema.GetClass("DMSDepartment");

            // Every field of a new document is editable except FolderPath, which is passed true
            // explicitly.
            bool readOnly = false;

            ContentGroup rootContentGroup = new ContentGroup();
            rootContentGroup.DisplayType = "PropertyPane";
            rootContentGroup.Name = "DocumentGeneralProperties";
            rootContentGroup.Label = LocalizedStrings.ContentGroupLabel_NewDocumentTab;
            rootContentGroup.Queries = new List<ECQuery>();
            IECInstance documentPropertiesCategory = ECPropertyPane.CreateCategory("Document",
                LocalizedStrings.CategoryLabel_Document, LocalizedStrings.CategoryDescription_Document,
                400000, true);
            IECInstance fileCategory = ECPropertyPane.CreateCategory("File", LocalizedStrings.CategoryLabel_File,
                LocalizedStrings.CategoryDescription_File, 300000, true);
            fieldDisplayInfos.Clear();
            // Document name
            fieldDisplayInfo = new FieldDisplayInfo("Name", LocalizedStrings.FieldLabel_DocumentName, true,
                readOnly, "Name", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            // A default name is generated only when a parent exists. The default description is
            // derived from that name, so it too appears only when a name was generated.
            string docName = null != parentKey
                ? DmsUtility.Utilities.GenerateNewDocumentName(connection, parentKey.InstanceId) : null;
            if (null != docName)
            {
                fieldDisplayInfo.CustomAttributes.Add(FieldDisplayInfo.DEFAULT_VALUE, docName);
            }
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // Description
            fieldDisplayInfo = new FieldDisplayInfo("Description", LocalizedStrings.FieldLabel_DocumentDescription,
                true, readOnly, "Description", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            if (null != docName)
            {
                string docDescription = DmsUtility.Utilities.GenerateNewDocumentDescription(connection, docName);
                fieldDisplayInfo.CustomAttributes.Add(FieldDisplayInfo.DEFAULT_VALUE, docDescription);
            }
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // Application

            fieldDisplayInfo = new FieldDisplayInfo("Application", LocalizedStrings.FieldLabel_Application, true,
                readOnly, "DocumentApplication:0:DMSApplication.Name", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            ECQuery applicationQuery = QueryHelper.CreateQuery(schema, applicationClass.Name);
            applicationQuery.SelectProperties("Name");
            // With a parent, the pick lists show only entries whose FolderID is the parent folder.
            // There is no OR branch here, because a new document has no current value to preserve.
            if (null != parentKey)
            {
                applicationQuery.WhereClause.Add(new Bentley.EC.Persistence.Query.Expression(RelationalOperator.EQ,
                    "FolderID", parentKey.InstanceId));
            }
            applicationQuery.OrderBy.Add("Name", true);
            RelationshipModifierField.SetRelationshipModifierField(connection, fieldDisplayInfo, applicationQuery, false);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // Department
            fieldDisplayInfo = new FieldDisplayInfo("Department", LocalizedStrings.FieldLabel_Department, true,
                readOnly, "DocumentDepartment:0:DMSDepartment.Label", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            ECQuery departmentQuery = QueryHelper.CreateQuery(schema, departmentClass.Name);
            departmentQuery.SelectProperties("Label");
            if (null != parentKey)
            {
                departmentQuery.WhereClause.Add(new Bentley.EC.Persistence.Query.Expression(RelationalOperator.EQ,
                    "FolderID", parentKey.InstanceId));
            }
            departmentQuery.OrderBy.Add("Label", true);
            RelationshipModifierField.SetRelationshipModifierField(connection, fieldDisplayInfo, departmentQuery, false);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            //FolderPath
            fieldDisplayInfo = new FieldDisplayInfo("FolderPath", LocalizedStrings.FieldLabel_FolderPath, true, true,
                RelatedClassSpecifier.FormatString("DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder") + ".NamePath",
                PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name,
                documentPropertiesCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);
            // File name
            fieldDisplayInfo = new FieldDisplayInfo("FileName", LocalizedStrings.FieldLabel_FileName, true, readOnly,
                "FileName", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION,
                typeof(string));
            fieldDisplayInfo.CustomAttributes.Add(documentPropertiesCategory.ClassDefinition.Name, fileCategory);
            fieldDisplayInfos.Add(fieldDisplayInfo);

            // Unlike the properties view, a new document always accepts a file attachment.
            rootContentGroup.CustomAttributes["FileAttachment"] = true;

            // New Document properties query
            ECQuery documentQuery = QueryHelper.CreateQuery(schema, "DMSDocument");

            if (null != parentKey)
            {
                // Attribute fields for the parent folder's environment are appended to the same
                // field list and related select, and only when a parent is known.
                AddNewDocumentPropertiesViewAttribGuiFields(documentQuery, connection, parentKey, fieldDisplayInfos,
                    schema, schemaContext, readOnly);
            }

            rootContentGroup.FieldDisplayInfos = fieldDisplayInfos;
            documentQuery.SelectRelatedProperties("DocumentApplication", RelatedInstanceDirection.Forward,
                "DMSApplication", new string[] { "Name" });
            documentQuery.SelectRelatedProperties("DocumentDepartment", RelatedInstanceDirection.Forward,
                "DMSDepartment", new string[] { "Label" });
            // Folder list
            if (null != parentKey)
            {
                // The template query is tied to the parent folder through DocumentParent, and the
                // folder's NamePath is selected for the FolderPath field.
                ECQueryHelper.WhereRelatedExpressions(documentQuery.WhereClause,
                    schema, "DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder",
                    new ECInstanceIdExpression(parentKey.InstanceId));
                documentQuery.SelectRelatedProperties("DocumentParent", RelatedInstanceDirection.Forward,
                    "DMSFolder", new string[] { "NamePath" });
            }

            documentQuery.WhereClause.ExtendedDataValueSetter["PWTemplate"] = true;

            rootContentGroup.Queries.Add(documentQuery);

            return rootContentGroup;
        }

        /// <summary>
        /// Builds a property pane whose columns come from the saved DMSView linked to the document
        /// through DocumentPropertiesView. GetView falls back to normal dispatch when this returns
        /// null.
        /// </summary>
        protected virtual ContentGroup GetPreviewPaneView(RepositoryConnection connection, NavNode navNode, 
            string[] classIdsIn, string[] classIdsEx)
        {
            ContentGroup rootContentGroup = new ContentGroup();
            rootContentGroup.DisplayType = "PropertyPane";
            rootContentGroup.Name = "DocumentPreviewProperties";
            rootContentGroup.Label = "Document Preview Properties";
            rootContentGroup.Queries = new List<ECQuery>();
            
            List<FieldDisplayInfo> fieldDisplayInfos;

            PersistenceService service = PersistenceServiceFactory.GetService();
            object schemaContext = service.GetSchemaContext(connection);

            IECSchema schema = ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null,
                schemaContext);
            IECClass documentClass = schema.GetClass("DMSDocument");
            // Obtain the view fields from the database.
            ECQuery viewFieldQuery = QueryHelper.CreateQuery(schema, schemaContext, "DMSViewColumn");
            viewFieldQuery.SelectProperties(new string[] { "Name", "OrderNumber", "Alignment", "Width", "MappedPropertyArray", "FieldName" });
            // The column query walks backward from DMSViewColumn through ViewColumns to DMSView
            // and then through DocumentPropertiesView to the node's document. It therefore returns
            // the columns of the view assigned to that document.
            ECQueryHelper.WhereRelatedAccessorExpressions
            (
                viewFieldQuery.WhereClause,
                schema, 
                RelatedClassSpecifier.FormatString("ViewColumns", RelatedInstanceDirection.Backward, "DMSView") + "." + RelatedClassSpecifier.FormatString("DocumentPropertiesView", RelatedInstanceDirection.Backward, "DMSDocument"),
                new ECInstanceIdExpression(navNode.Key.InstanceId)
            );
            QueryResults viewFields = service.ExecuteQuery(connection, viewFieldQuery, -1);
            // Only a null result set returns null. An empty one still yields a pane holding just
            // the required fields.
            if (null == viewFields)
            {
                return null;
            }
            // Initialize the FieldDisplayInfo object with required defaults fields.
            ECQuery documentQuery;
            fieldDisplayInfos = new List<FieldDisplayInfo>();
            documentQuery = QueryHelper.CreateQuery(schema, schemaContext, "DMSDocument");
            documentQuery.WhereExpressions(new ECInstanceIdExpression(navNode.Key.InstanceId));
            AddRequiredProperties(fieldDisplayInfos);
            // Arrange the fields in order.
            int count = 0;
            // The array is sized by Count and filled from all pages, then wrapped in a throwaway
            // CachedView so ProcessViewColumns can turn the columns into field definitions and a
            // per-class property list.
            IECInstance[] columnInstances = new IECInstance[viewFields.Count];
            foreach (IECInstance columnInstance in viewFields.ElementsInAllPages)
            {
                columnInstances[count++] = columnInstance;
            }
            CachedView tempView = new CachedView();
            tempView.Columns = columnInstances;
            DisplayClassPropertyList displayList = FieldDisplayInfoHelper.ProcessViewColumns
            (
                connection, tempView, fieldDisplayInfos
            );
            viewFields.Dispose();
            // Select properties are synced between the fields and the display list before the
            // document query is given the DMSDocument properties and the related classes those
            // columns need.
            FieldDisplayInfoHelper.UpdateSelectProperties(fieldDisplayInfos, displayList);
            DisplayClassProperties documentDisplayProperties = displayList["DMSDocument"];
            // If no column maps to a DMSDocument property, the document query is left without
            // added selects.
            if (null != documentDisplayProperties)
            {
                ECQueryHelper.SelectProperties(documentQuery, documentDisplayProperties.Properties);
                documentDisplayProperties.AddedRelatedClasses(documentQuery);
            }
            rootContentGroup.Queries.Add(documentQuery);

            rootContentGroup.FieldDisplayInfos = fieldDisplayInfos;

            return rootContentGroup;
        }
        
        /// <summary>
        /// Same column set-up as GetDocumentListView, but always filtered to the set members of the
        /// node's document, without the master and replica check.
        /// </summary>
        protected ContentGroup GetDocumentReferencesGroup(IECSchema schema, NavNode navNode)
        {
            ContentGroup contentGroup = new ContentGroup();
            contentGroup.DisplayType = "FlexibleList";
            contentGroup.Name = "References";
            contentGroup.Label = LocalizedStrings.ContentGroupLabel_DocumentReferencesTab;
            contentGroup.Queries = new List<ECQuery>();            

            #region REFERENCES
            // Obtain the ECInstance and ECClasses from Bentley_DMS and AttributeClass schemas.
            List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo>();

            IECClass documentClass = schema.GetClass("DMSDocument");
            IECClass folderClass = schema.GetClass("DMSFolder");

            AddRequiredProperties(fieldDisplayInfos);
            WhereCriteria viewCriteria = Utility.GetViewCriteria(schema, navNode.Key);
            DisplayClassPropertyList displayPropertyList = GetViewDisplayInfo(GetViewData.Connection, schema, viewCriteria, fieldDisplayInfos);
            #region References
            contentGroup.CustomAttributes["PWViewInstanceId"] = displayPropertyList.CurrentViewId;
            // Assigned before GetDocumentQuery runs, so the group and the query share one list
            // instance.
            contentGroup.FieldDisplayInfos = fieldDisplayInfos;

            WhereCriteria viewSubCriteria = new WhereCriteria();
            // Select all set members of the document specified in navNode
            viewSubCriteria.WhereRelatedAccessorExpressions
            (
                schema,
                RelatedClassSpecifier.FormatString("MemberDocument", RelatedInstanceDirection.Backward, "DMSSetMember") + "."
                + RelatedClassSpecifier.FormatString("MasterChildren", RelatedInstanceDirection.Backward, "DMSDocument"),
                new ECKeyExpression(navNode.Key)
            );
            ECQuery query = GetDocumentQuery(viewSubCriteria, fieldDisplayInfos, displayPropertyList);
            contentGroup.Queries.Add(query);
            #endregion
            #endregion

            return contentGroup;

        }

        /// <summary>
        /// Gets all components of a document
        /// </summary>
        /// <param name="connection">connection to the dms server</param>
        /// <param name="schemaContext">the schema context of dms server</param>
        /// <param name="node">the node of DMS document</param>
        /// <returns>content group with all components</returns>
        private ContentGroup GetDocumentComponentsGroup(RepositoryConnection connection, object schemaContext, NavNode node)
        {
            ContentGroup contentGroup = new ContentGroup();
            contentGroup.Label = LocalizedStrings.Components;
            contentGroup.DisplayType = "VerticalFlow";
            contentGroup.ContentGroups = new List<ContentGroup>();

            ContentGroup comboBoxContentGroup = new ContentGroup();
            comboBoxContentGroup.DisplayType = "ComboBox";
            comboBoxContentGroup.Label = LocalizedStrings.Component_Classes;
            comboBoxContentGroup.ContentGroups = new List<ContentGroup>();
            contentGroup.ContentGroups.Add(comboBoxContentGroup);

            // The map goes from an ODS class id to the instance ids of that class's components in
            // the document. A null map gives no tab.
            Dictionary<int, List<string>> odsClassIds2IErIds = 
                DMSServerExtension.ODSApi.GetDocumentComponents(connection, node.Key);        
            if (null == odsClassIds2IErIds)
            {
                return null;
            }
            IECSchema dynamicSchema = ECObjects.LocateSchema
            (
                "Bentley_DMS_Dynamic", 1, 0, 
                SchemaMatchType.Exact, null,
                schemaContext
            );
            // Each component class becomes one FlexibleList under the ComboBox. An empty map still
            // returns the Components group with an empty combo box.
            foreach (KeyValuePair<int, List<string>> entry in odsClassIds2IErIds)
            {
                // The class id is turned into a class name in the dynamic schema, and that name
                // also makes the list's group name unique.
                string odsClassECName = DMSServerExtension.ODSApi.GetOdsClassECName(connection, entry.Key);
                IECClass odsDynamicClass = dynamicSchema[odsClassECName];

                ECQuery classQuery = new ECQuery(odsDynamicClass);
                classQuery.SelectClause.SelectAllProperties = true;
                // All properties of the component class are selected, restricted to exactly the
                // instance ids listed for that class.
                classQuery.WhereClause.Add(new ECInstanceIdExpression(entry.Value.ToArray()));

                List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo>();

                // A hidden ECSYSTEM_KEY field carries each row's typed key, and a hidden
                // image-moniker field carries the class icon. Only the Name column is visible.
                FieldDisplayInfo ecKeyFDI = new FieldDisplayInfo();
                ecKeyFDI.Type = typeof(ECTypedKey);
                ecKeyFDI.Name = "ECSYSTEM_KEY";
                ecKeyFDI.Visible = false;
                fieldDisplayInfos.Add(ecKeyFDI);

                FieldDisplayInfo fieldDisplayInfo = new FieldDisplayInfo();
                fieldDisplayInfo.Name = "Name";
                fieldDisplayInfo.Label = "Name";
                fieldDisplayInfo.PropertyAccessorSyntax = PWElementToDatasetMapper.ACCESSORSYNTAX_ECFORMATSTRING;
                // The visible Name column is produced by the class's EC format string, not by a
                // single property.
                fieldDisplayInfo.PropertyAccessor = DMSServerExtension.ODSApi.GetClassECFormatStr(connection, entry.Key);
                fieldDisplayInfo.Visible = true;
                fieldDisplayInfo.Width = 400;
                fieldDisplayInfos.Add(fieldDisplayInfo);

                FieldDisplayInfo imageFieldDefinition = new FieldDisplayInfo();
                imageFieldDefinition.Name = Bentley.ECOM.ProjectWiseProvider.Spatial.PWImageProvider.IMAGE_ODS_CLASS_ICON;
                imageFieldDefinition.Label = imageFieldDefinition.Name;
                imageFieldDefinition.Visible = false;
                imageFieldDefinition.ReadOnly = true;
                imageFieldDefinition.CustomAttributes[PresentationConstants.FIELDATTRIBUTE_IMAGEMONIKER] = true;
                fieldDisplayInfos.Add(imageFieldDefinition);

                ContentGroup classContentGroup = new ContentGroup();
                classContentGroup.DisplayType = "FlexibleList";
                classContentGroup.Name = "ComponentsList_" + odsClassECName;
                classContentGroup.Label = odsDynamicClass.DisplayLabel;
                classContentGroup.FieldDisplayInfos = fieldDisplayInfos;
                classContentGroup.Queries = new List<ECQuery> ();
                classContentGroup.Queries.Add(classQuery);

                comboBoxContentGroup.ContentGroups.Add(classContentGroup);
            }           
            return contentGroup;
        }

        #region Content Helper Methods

        /// <summary>
        /// Supplies additional GUI fields for document view dependeing on user settings.
        /// </summary>
        /// <param name="contentGroups">Where attribute field groups are recorded if they are to be displayed.</param>
        /// <param name="documentQuery"></param>
        /// <param name="connection"></param>
        /// <param name="navNode"></param>
        /// <param name="fieldDisplayInfos"></param>
        /// <param name="staticSchema"></param>
        /// <param name="schemaContext"></param>
        /// <param name="readOnly"></param>
        /// <param name="finalStatus"></param>
        /// <param name="collectCodeFields">If fields relevant to indexing should be collected</param>
        /// <returns>true for success, false if navNode needs more filtering or something went wrong</returns>
        private bool AddDocumentPropertiesViewAttribGuiFields(IList<ContentGroup> contentGroups, ECQuery documentQuery,
            RepositoryConnection connection, NavNode navNode, List<FieldDisplayInfo> fieldDisplayInfos,
            IECSchema staticSchema, object schemaContext, bool readOnly, bool finalStatus, bool collectCodeFields)
        {
            // Finds the environment through the document's parent folder. It selects the folder
            // whose DocumentParent relationship leads back to the document and asks only for the
            // FolderEnvironment relationship, with no properties.
            ECQuery environmentIdQuery = QueryHelper.CreateQuery(staticSchema, "DMSFolder");
            environmentIdQuery.SelectRelatedProperties("FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo", new string[] { });
            ECQueryHelper.WhereRelatedExpressions(environmentIdQuery.WhereClause, staticSchema,
                "DocumentParent", RelatedInstanceDirection.Backward, "DMSDocument",
                new ECInstanceIdExpression(navNode.Key.InstanceId));

            // Only one attribute environment page is supported in this view
            string environmentId = ExtractEnvironmentId(connection, staticSchema, environmentIdQuery);

            // The document's own key becomes the context key, and interfaceId is null so the
            // user's active interface applies. The bool result is passed back unchanged.
            return AddDocumentAttributeFields(contentGroups, documentQuery, connection, fieldDisplayInfos,
                staticSchema, schemaContext, readOnly, finalStatus, environmentId, null, navNode.Key,
                collectCodeFields, true);
        }


        private string ExtractEnvironmentId(RepositoryConnection connection, IECSchema staticSchema,
            ECQuery environmentIdQuery)
        {
            PersistenceService service = PersistenceServiceFactory.GetService();
            // Only the first folder row and its first related DMSEnvironmentInfo are used. Any
            // further matches are ignored.
            using (QueryResults environmentResults = service.ExecuteQuery(connection, environmentIdQuery, -1))
            {
                // No folder row, no relationship instances, or an empty related set all give null.
                // AddDocumentAttributeFields then returns false without adding fields.
                if (0 == environmentResults.Count)
                {
                    return null;
                }
                IECInstance environmentIdInstance = environmentResults.GetElement(0);
                if (0 < environmentIdInstance.GetRelationshipInstances().Count)
                {
                    IEnumerator environmentContentsEnum;
                    environmentContentsEnum = environmentIdInstance.GetRelationshipInstances().GetRelatedInstances
                    (
                        staticSchema["FolderEnvironment"] as IECRelationshipClass,
                        RelatedInstanceDirection.Forward, staticSchema["DMSEnvironmentInfo"]
                    ).GetEnumerator();
                    if (environmentContentsEnum.MoveNext())
                    {
                        return (environmentContentsEnum.Current as IECInstance).InstanceId;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Defaults are the most restrictive. PrepareDocumentForPropertiesView lowers them only
        /// when the document row is found, so a missing document leaves everything read-only,
        /// projectId at -1 and the ids null.
        /// </summary>
        private class PreparedDocumentInfo
        {
            internal bool readOnly = true;
            internal bool fileReadOnly = true;
            internal bool readOnlyFinalStatus = false;
            internal bool documentAbstract = false;
            internal int projectId = -1;
            internal string docGuid = null;
            internal string departmentId;
            internal string applicationId;
        }

        /// <summary>
        /// One attribute page's fields together with the properties that must be selected through
        /// the environment relationship to fill them.
        /// </summary>
        private class CachedAttributePage
        {
            public List<IECProperty> SelectProperties = new List<IECProperty>();
            public List<FieldDisplayInfo> FieldDisplayInfos = new List<FieldDisplayInfo>();
        }

        private class CachedAttributeLayout
        {
            /// <summary>
            /// A SortedDictionary visits pages in key order, not insertion order, so tab order
            /// follows the ordering of AttributesPage values.
            /// </summary>
            public IDictionary<AttributesPage, CachedAttributePage> Pages = new SortedDictionary<AttributesPage, CachedAttributePage>();
        }
        private bool AddDocumentAttributeFields(IList<ContentGroup> contentGroups, ECQuery documentQuery,
            RepositoryConnection connection, List<FieldDisplayInfo> fieldDisplayInfos,
            IECSchema staticSchema, object schemaContext, bool readOnly, bool finalStatus, string environmentId,
            string interfaceId, ECTypedKey contextNodeKey, bool collectCodeFields, bool documentSpecified)
        {
            #region Preconditions
            // Each early false leaves the caller's lists and query untouched: no environment id,
            // an environment with no class in the dynamic schema, no usable active interface, or
            // no layout collected.
            if (null == environmentId)
            {
                return false;
            }

            IECSchema dynamicSchema = ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0,
                SchemaMatchType.Exact, null, schemaContext);
            string environmentClassName = environmentId;
            // The raw environment id is encoded into a valid EC name because that is how its class
            // is named in the dynamic schema.
            ECNameValidation.EncodeToValidName(ref environmentClassName);

            IECClass environmentClass = dynamicSchema.GetClass(environmentClassName);
            if (null == environmentClass)
            {
                return false;
            }
            #endregion

            // A non-null contentGroups selects per-page groups, and a null one selects appending
            // to fieldDisplayInfos and documentQuery. In the per-page branch contextNodeKey must
            // be non-null, and in the appending branch the caller's list and query must be
            // non-null.
            bool hidden = null != contentGroups;
            CachedAttributeLayout attributeLayout = null;

            if (String.IsNullOrEmpty(interfaceId))
            {
                UserSettings userSettings = UserSettings.GetInstance(connection);
                // An ActiveInterface of zero or less makes the method give up instead of using a
                // default interface.
                if (0 >= userSettings.ActiveInterface)
                {
                    return false;
                }
                interfaceId = userSettings.ActiveInterface.ToString();
            }

            attributeLayout = CollectAttributeFields(connection, staticSchema, environmentClass, environmentId,
                interfaceId, readOnly, finalStatus, contextNodeKey, collectCodeFields, documentSpecified);

            if (null == attributeLayout)
            {
                return false;
            }

            // All attribute properties are reached through DocumentEnvironment from the document
            // to this environment's class.
            QueryRelatedClassSpecifier attributesQualifier = new QueryRelatedClassSpecifier
            (
                staticSchema["DocumentEnvironment"] as IECRelationshipClass,
                RelatedInstanceDirection.Forward, environmentClass
            );

            if (hidden)
            {
                foreach (KeyValuePair<AttributesPage, CachedAttributePage> layout in attributeLayout.Pages)
                {
                    CachedAttributePage page = layout.Value;

                    ContentGroup currentContentGroup = new ContentGroup();
                    currentContentGroup.DisplayType = "PropertyPane";
                    currentContentGroup.Queries = new List<ECQuery>();
                    // Each page gets a fresh query on the context key's class, replacing the
                    // parameter. A null query from the caller, as in the code view, is therefore
                    // fine here.
                    documentQuery = QueryHelper.CreateQuery(staticSchema, contextNodeKey.ClassName);
                    currentContentGroup.FieldDisplayInfos = page.FieldDisplayInfos;

                    RelatedInstanceSelectCriteria attributeInfo = new RelatedInstanceSelectCriteria
                        (attributesQualifier, page.SelectProperties);

                    documentQuery.SelectClause.SelectedRelatedInstances.Add(attributeInfo);

                    // Create a where clause expression that joins the document instance being looked at.
                    ECQueryHelper.WhereExpressions(documentQuery,
                        new ECInstanceIdExpression(contextNodeKey.InstanceId));

                    currentContentGroup.Queries.Add(documentQuery);
                    if (collectCodeFields)
                    {
                        currentContentGroup.Name = "DocumentCode";
                        currentContentGroup.Label = LocalizedStrings.ViewLabel_DocumentCode;

                        // In code mode every page is named DocumentCode. The query is also run
                        // right away to learn which environment sheet the document is actually
                        // linked to.
                        documentQuery.ExtendedDataValueSetter["DocumentCodeView"] = true;

                        // Check if editing is allowed
                        PersistenceService service = PersistenceServiceFactory.GetService();
                        string relatedEnvId = null;
                        using (QueryResults results = service.ExecuteQuery(connection, documentQuery, -1))
                        {
                            if (results.Count > 0)
                            {
                                IECInstance selectedInstance = results[0];
                                if (null != selectedInstance.GetRelationshipInstances())
                                {
                                    foreach (IECRelationshipInstance relInstance in selectedInstance.GetRelationshipInstances())
                                    {
                                        if (relInstance.ClassDefinition.Name == "DocumentEnvironment")
                                        {
                                            // The target of the first DocumentEnvironment
                                            // relationship found is taken as the sheet key. Other
                                            // relationship types on the row are skipped.
                                            relatedEnvId = relInstance.Target.InstanceId;
                                            break;
                                        }
                                    }
                                }
                            }
                        }

                        if (null != relatedEnvId)
                        {
                            int envId = 0;
                            int intId = 0;
                            int ctxId = 0;
                            DocumentCodeMarker isCodeMarker = default(DocumentCodeMarker);
                            // The sheet key is parsed into environment, interface and context ids
                            // and a code marker. Only the marker is used, and the three ids are
                            // ignored.
                            Utility.TryParseDocumentAttributeSheetKey
                            (
                                relatedEnvId, out envId, out intId, out ctxId, out isCodeMarker
                            );
                            // For a sheet marked OnlyDocCodeMarker, every field tagged with
                            // PWAttributeFieldName is made read-only. These field objects come
                            // from the collected page, so the change applies to that page's list
                            // instance.
                            if (DocumentCodeMarker.OnlyDocCodeMarker == isCodeMarker)
                            {
                                // Document doesn't support swapping out guassetted codes, so readonly the gauss fields
                                foreach (FieldDisplayInfo info in currentContentGroup.FieldDisplayInfos)
                                {
                                    if (info.CustomAttributes.ContainsKey("PWAttributeFieldName"))
                                    {
                                        info.ReadOnly = true;
                                    }
                                }
                            }
                        }
                    }
                    else
                    {
                        // Outside code mode, the Attributes page becomes the DocumentAttributes
                        // tab and every other page becomes DocumentMoreAttributes with the
                        // more-attributes label.
                        currentContentGroup.Name = (AttributesPage.Attributes == layout.Key)
                            ? "DocumentAttributes" : "DocumentMoreAttributes";
                        currentContentGroup.Label = (AttributesPage.Attributes == layout.Key)
                            ? LocalizedStrings.ContentGroupLabel_AttributesTab : LocalizedStrings.ContentGroupLabel_MoreAttributesTab;
                    }
                    contentGroups.Add(currentContentGroup);
                }
            }
            else
            {
                // In the flat branch all pages are merged: their fields go to the caller's list in
                // page order, and their properties go into one related select on the caller's
                // query.
                List<IECProperty> selectProperties = new List<IECProperty>();
                foreach (KeyValuePair<AttributesPage, CachedAttributePage> layout in attributeLayout.Pages)
                {
                    fieldDisplayInfos.AddRange(layout.Value.FieldDisplayInfos);
                    selectProperties.AddRange(layout.Value.SelectProperties);
                }
                RelatedInstanceSelectCriteria attributeInfo = new RelatedInstanceSelectCriteria
                    (attributesQualifier, selectProperties);
                documentQuery.SelectClause.SelectedRelatedInstances.Add(attributeInfo);
            }

            return true;
        }


        /// <summary>
        /// The new-document variant finds the environment from the parent folder itself, filtered
        /// by the folder's own id, because no document exists yet.
        /// </summary>
        private bool AddNewDocumentPropertiesViewAttribGuiFields(ECQuery documentQuery, 
            RepositoryConnection connection, ECTypedKey parentKey, List<FieldDisplayInfo> fieldDisplayInfos,
            IECSchema staticSchema, object schemaContext, bool readOnly)
        {
            ECQuery environmentIdQuery = QueryHelper.CreateQuery(staticSchema, "DMSFolder");
            environmentIdQuery.SelectRelatedProperties("FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo", new string[] { });
            environmentIdQuery.WhereExpressions(new ECInstanceIdExpression(parentKey.InstanceId));
            // Only one attribute environment page is supported in this view
            string environmentId = ExtractEnvironmentId(connection, staticSchema, environmentIdQuery);

            // finalStatus is fixed to false and the parent key stands in as context key. The
            // fields are appended, not split into pages.
            return AddDocumentAttributeFields(null, documentQuery, connection, fieldDisplayInfos,
                staticSchema, schemaContext, readOnly, false, environmentId, null, parentKey, false, true);
        }

        private void PrepareDocumentForPropertiesView(RepositoryConnection connection, IECSchema staticSchema,
            object schemaContext, NavNode navNode, out DocumentViewRetriever.PreparedDocumentInfo documentInfo)
        {
            // Deal with read only
            ECQuery documentQuery = QueryHelper.CreateQuery(staticSchema, "DMSDocument");
            // Reads lock state, item type, status, access flags, GUID and project folder for the
            // node's document. These few values decide every read-only flag.
            documentQuery.SelectProperties
            (
                "OriginalNo", "ItemType", "DmsStatus", // Lock state, file readonly
                "Access", "DocGuid",                   // Doc guid, doc readonly (status IF)
                "ProjectID"                            // Folder we want the doc from
            );
            documentQuery.WhereClause.Add(new ECInstanceIdExpression(navNode.Key.InstanceId));

            QueryRelatedClassSpecifier applicationFilter = new QueryRelatedClassSpecifier(staticSchema, schemaContext,
                "DocumentApplication", RelatedInstanceDirection.Forward, "DMSApplication");
            QueryRelatedClassSpecifier departmentFilter = new QueryRelatedClassSpecifier(staticSchema, schemaContext,
                "DocumentDepartment", RelatedInstanceDirection.Forward, "DMSDepartment");

            // The related application and department are selected so their instance ids can be
            // read back. The property views then OR those ids into the pick-list queries.
            documentQuery.SelectClause.SelectedRelatedInstances.Add
            (
                new RelatedInstanceSelectCriteria(applicationFilter, true)
            );
            documentQuery.SelectClause.SelectedRelatedInstances.Add
            (
                new RelatedInstanceSelectCriteria(departmentFilter, true)
            );

            documentInfo = new DocumentViewRetriever.PreparedDocumentInfo();
            documentInfo.readOnly = true;
            documentInfo.fileReadOnly = true;
            documentInfo.readOnlyFinalStatus = false;
            documentInfo.documentAbstract = false;
            bool finalStatus = false;

            PersistenceService service = PersistenceServiceFactory.GetService();

            using (QueryResults results = service.ExecuteQuery(connection, documentQuery, -1))
            {
                if (0 == results.Count)
                {
                    // The return inside the using block exits the whole method, skipping the
                    // final-status adjustments. A missing document keeps readOnly and fileReadOnly
                    // true.
                    return;
                }

                // Both flags start editable once the row exists, and each check below can only
                // make them read-only again.
                documentInfo.readOnly = false;
                documentInfo.fileReadOnly = false;
                IECInstance selectedInstance = results[0];

                documentInfo.docGuid = selectedInstance["DocGuid"].StringValue;
                documentInfo.projectId = selectedInstance["ProjectID"].IntValue;

                int originalNo = selectedInstance["OriginalNo"].IsNull ? 0 :
                    System.Convert.ToInt32(selectedInstance["OriginalNo"].NativeValue);
                // A positive OriginalNo makes the document read-only. A null OriginalNo counts as
                // 0.
                if (0 < originalNo)
                {
                    documentInfo.readOnly = true;
                }

                // ODS file related check
                int itemType = selectedInstance["ItemType"].IsNull ? 0 :
                    System.Convert.ToInt32(selectedInstance["ItemType"].NativeValue);
                // A physical annotation locks only the file name. An abstract annotation leaves
                // the flags alone and only enables the file-attachment flag.
                if ((int)DMSServerExtension.ODSItemTypes.ODS_PHYSICAL_ANNOTATION == itemType)
                {
                    documentInfo.fileReadOnly = true;
                }
                if ((int)DMSServerExtension.ODSItemTypes.ODS_ABSTRACT_ANNOTATION == itemType)
                {
                    documentInfo.documentAbstract = true;
                }

                string docStatus = selectedInstance["DmsStatus"].IsNull ? "" : selectedInstance["DmsStatus"].StringValue;
                // Status "IF" marks final status. Any status other than "I", including "IF" and a
                // null status read as empty, locks the file.
                if ("IF" == docStatus)
                {
                    finalStatus = true;
                }
                if ("I" != docStatus)
                {
                    documentInfo.fileReadOnly = true;
                }

                int accessFlags = selectedInstance["Access"].IsNull ? 0 : System.Convert.ToInt32(selectedInstance["Access"].NativeValue);
                // Access flags without the value 2 set make the document read-only. Example:
                // Access 3 keeps it editable, Access 1 or a null Access does not.
                if ((2 & accessFlags) == 0)
                {
                    documentInfo.readOnly = true;
                }

                // Get the application and department info
                documentInfo.applicationId = GetRelatedInstanceId(selectedInstance, applicationFilter);
                documentInfo.departmentId = GetRelatedInstanceId(selectedInstance, departmentFilter);
            }
            // readOnlyFinalStatus is set only when final status is the sole reason for read-only.
            // Example: status "IF", Access 2, OriginalNo 0 gives readOnlyFinalStatus true and
            // readOnly true. The same with Access 0 gives readOnlyFinalStatus false.
            if (finalStatus)
            {
                if (!documentInfo.readOnly)
                {
                    documentInfo.readOnlyFinalStatus = true;
                }
                documentInfo.readOnly = true;
            }
            // A read-only document always gets a read-only file. Status "I", Access 2 and
            // OriginalNo 0 on a plain item leave both flags false.
            if (documentInfo.readOnly)
            {
                documentInfo.fileReadOnly = true;
            }

            return;
        }

        #endregion
    }
}
