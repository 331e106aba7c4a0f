/*
 * Builds the content groups that describe how a folder node is shown: a flexible list, a spatial
 * view, a property pane and a new-folder form. The list and spatial views differ only in the
 * display type string they pass to GetFolderListView. The property and new-folder views pass the
 * connection, required fields and context data held in GetViewData to GetFolderPropertyView and
 * GetNewFolderView. The private helpers query the DMSFolder class of the static schema. One turns
 * the component record linked to a folder into a project properties group over a class of the
 * dynamic schema. The other two read the folder's related environment, storage, workflow and
 * workspace ids, and one of them also works out which of these the user may edit.
 */
namespace Bentley.ECOM.ProjectWiseProvider
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using Bentley.EC.AbstractUI;
    using Bentley.EC.Persistence;
    using Bentley.EC.Persistence.Query;
    using Bentley.EC.Presentation.Navigation;
    using Bentley.EC.Presentation.View;
    using Bentley.ECObjects;
    using Bentley.ECObjects.Instance;
    using Bentley.ECObjects.Schema;
    using Bentley.ECObjects.UI;
    using Bentley.ECSystem;
    using Bentley.ECSystem.Repository;
    using System.Linq;

    /// <summary>
    /// View retriever for DMSFolders.
    /// </summary>
    internal partial class FolderViewRetriever : BaseViewRetriever
        {
        /// <summary>
        /// Initializes a new instance of the FolderViewRetriever class.
        /// </summary>
        /// <param name="viewData"></param>
        public FolderViewRetriever (DMSServerExtension.GetViewData viewData)
            : base (viewData, "FlexibleList")
            {
            }

        /// <summary>
        /// GetFlexibleListView
        /// </summary>
        /// <param name="ecView"></param>
        /// <param name="navNode"></param>
        /// <param name="classIdsIn"></param>
        /// <param name="classIdsEx"></param>
        /// <returns></returns>
        protected override IEnumerable<ContentGroup> GetFlexibleListView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            ecView.Label = "Folder View";
            // The display type given here is the same string passed to the base constructor, so
            // this is the default list layout.
            return new ContentGroup[] { this.GetFolderListView (navNode, classIdsIn, classIdsEx, "FlexibleList") };
            }

        /// <summary>
        /// GetSpatialView
        /// </summary>
        /// <param name="ecView"></param>
        /// <param name="navNode"></param>
        /// <param name="classIdsIn"></param>
        /// <param name="classIdsEx"></param>
        /// <returns></returns>
        protected override IEnumerable<ContentGroup> GetSpatialView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            ecView.Label = "Spatial";
            // Uses the same helper as the flexible list, with "Spatial" as the display type, so
            // only the presentation differs.
            return new ContentGroup[] { this.GetFolderListView (navNode, classIdsIn, classIdsEx, "Spatial") };
            }

        /// <summary>
        /// GetPropertyPaneView
        /// </summary>
        /// <param name="ecView"></param>
        /// <param name="navNode"></param>
        /// <param name="classIdsIn"></param>
        /// <param name="classIdsEx"></param>
        /// <returns></returns>
        protected override IEnumerable<ContentGroup> GetPropertyPaneView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            // A node without DMSProjectFolder extended data is treated as a plain folder, because
            // the value defaults to false.
            bool isProject = navNode.ExtendedData.GetValueAs<bool> ("DMSProjectFolder", false);
            ContentGroup view = this.GetFolderPropertyView (this.GetViewData.Connection, navNode, isProject, this.GetViewData.RequiredFields, classIdsIn, classIdsEx, this.GetViewData.ContextData);
            // When GetFolderPropertyView yields null, the method returns null rather than an empty
            // array and leaves the view label unchanged.
            if (view != null)
                {
                ecView.Label = LocalizedStrings.ViewLabel_FolderProperties;
                return new ContentGroup[] { view };
                }
            else
                {
                return null;
                }
            }

        /// <summary>
        /// GetNewInstanceView
        /// </summary>
        /// <param name="ecView"></param>
        /// <param name="navNode"></param>
        /// <returns></returns>
        protected override IEnumerable<ContentGroup> GetNewInstanceView (ECView ecView, NavNode navNode)
            {
            ecView.Label = LocalizedStrings.ViewLabel_NewFolderProperties;
            return new ContentGroup[] { this.GetNewFolderView (this.GetViewData.Connection, navNode, this.GetViewData.RequiredFields, this.GetViewData.ContextData) };
            }

        /// <summary>
        /// Returns null at each step where no usable component is found: no folder row, a zero
        /// class id or null instance id, an ODS class id with no EC name, or a name absent from the
        /// dynamic schema. Otherwise the group carries the field infos filled by AddComponentFields
        /// and one query over the component class.
        /// </summary>
        private ContentGroup GetProjectPropertiesGroup (RepositoryConnection connection, IECSchema staticSchema, object schemaContext, NavNode navNode, bool forceReadOnly)
            {
            ContentGroup result = new ContentGroup ();
            result.DisplayType = "PropertyPane";
            result.Name = "ProjectProperties";
            result.Label = LocalizedStrings.ContentGroupLabel_ProjectPropertiesTab;
            result.Queries = new List<ECQuery> ();
            // This first query reads only the two component link properties of this folder, keyed
            // by the node's instance id; navNode.Key must be an ECKey or the cast throws.
            ECQuery ecQuery = QueryHelper.CreateQuery (staticSchema, "DMSFolder");
            QueryHelper.SelectProperties (ecQuery, "ComponentClassID", "ComponentInstanceID");
            ecQuery.WhereExpressions (new ECInstanceIdExpression (((ECKey)navNode.Key).InstanceId));
            string componentInstanceId = null;
            int componentClassId = 0;
            PersistenceService persistenceService = PersistenceServiceFactory.GetService ();
            using (QueryResults results = persistenceService.ExecuteQuery (connection, ecQuery, -1))
                {
                if (results.Count == 0)
                    {
                    // Returning inside the using block still disposes the results.
                    return null;
                    }

                IECInstance folderInstance = results[0];
                componentInstanceId = folderInstance["ComponentInstanceID"].StringValue;
                componentClassId = folderInstance["ComponentClassID"].IntValue;
                }

            // A class id of 0 or a null instance id is taken to mean that the folder has no linked
            // component.
            if (componentClassId == 0 || componentInstanceId == null)
                {
                return null;
                }

            // Maps the numeric ODS class id read from the folder to the EC class name used in the
            // dynamic schema.
            string projectClassName = DMSServerExtension.ODSApi.GetOdsClassECName (connection, componentClassId);
            if (projectClassName == null)
                {
                return null;
                }

            IECSchema dynamicSchema = ECObjects.LocateSchema ("Bentley_DMS_Dynamic", 1, 0, SchemaMatchType.Exact, null, schemaContext);
            IECClass dynamicProjectClass = dynamicSchema.GetClass (projectClassName);
            if (dynamicProjectClass == null)
                {
                return null;
                }

            // The category instance is handed to AddComponentFields together with the list it
            // fills, which becomes the group's FieldDisplayInfos.
            IECInstance instance = ECPropertyPane.CreateCategory ("Properties", LocalizedStrings.ContentGroupLabel_ProjectPropertiesTab, LocalizedStrings.ContentGroupLabel_ProjectPropertiesTab, 400000, true);
            List<FieldDisplayInfo> fieldDisplayInfos = new List<FieldDisplayInfo> ();
            this.AddComponentFields (connection, fieldDisplayInfos, dynamicSchema, dynamicProjectClass, instance, forceReadOnly);
            // Enumerating the class yields its properties; the Contains check skips repeats, so
            // each property is selected only once.
            IEnumerator enumerator = dynamicProjectClass.GetEnumerator ();
            List<IECProperty> properties = new List<IECProperty> ();
            while (enumerator.MoveNext ())
                {
                IECProperty property = enumerator.Current as IECProperty;
                if (!properties.Contains (property))
                    {
                    properties.Add (property);
                    }
                }

            // This query targets the component class rather than DMSFolder, so it is keyed by the
            // component instance id read above. It is not run here; it is added to the group for
            // the caller to execute.
            ECQuery componentQuery = QueryHelper.CreateQuery (dynamicSchema, projectClassName);
            componentQuery.SelectClause.SelectedProperties.AddRange (properties);
            componentQuery.WhereExpressions (new ECInstanceIdExpression (componentInstanceId));
            result.FieldDisplayInfos = fieldDisplayInfos;
            result.Queries.Add (componentQuery);
            return result;
            }

        /// <summary>
        /// The out values start as: readOnly and workflowReadOnly true, envReadOnly false, and all
        /// ids null. They stay that way if the folder row is missing. The Access bit clears
        /// readOnly, links through the environment table lock the environment, and user settings
        /// can restore read-only for projects and decide the workflow flag.
        /// </summary>
        private void PrepareFolderForPropertiesView (RepositoryConnection connection, IECSchema staticSchema, object schemaContext, NavNode navNode, bool isProject, out bool readOnly, out bool envReadOnly, out bool workflowReadOnly, out string environmentId, out string storageId, out string workflowId, out string workspaceId)
            {
            ECQuery ecQuery = QueryHelper.CreateQuery (staticSchema, "DMSFolder");
            QueryHelper.SelectProperties (ecQuery, "Access", "ObjectID");
            // The TableID of the related environment is selected so that the link count can be
            // computed below.
            QueryHelper.SelectRelatedProperties (ecQuery, "FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo", "TableID");
            ecQuery.WhereExpressions (new ECInstanceIdExpression (((ECKey)navNode.Key).InstanceId));
            QueryRelatedClassSpecifier environmentSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo");
            QueryRelatedClassSpecifier storageSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderStorage", RelatedInstanceDirection.Forward, "DMSStorage");
            QueryRelatedClassSpecifier workflowSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderWorkflow", RelatedInstanceDirection.Forward, "DMSWorkflow");
            QueryRelatedClassSpecifier workspaceSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderWorkspaceProfile", RelatedInstanceDirection.Forward, "DMSWorkspaceProfile");
            // Each related-instance criterion makes that relationship's target part of the result,
            // so that GetRelatedInstanceId can read its id from the folder instance.
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (storageSpecifier, true));
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (workflowSpecifier, true));
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (environmentSpecifier, true));
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (workspaceSpecifier, true));
            readOnly = true;
            workflowReadOnly = true;
            envReadOnly = false;
            environmentId = null;
            storageId = null;
            workflowId = null;
            workspaceId = null;
            PersistenceService persistenceService = PersistenceServiceFactory.GetService ();
            using (QueryResults results = persistenceService.ExecuteQuery (connection, ecQuery, -1))
                {
                if (results.Count == 0)
                    {
                    return;
                    }

                IECInstance folderInstance = results[0];
                // A null Access is treated as 0, which leaves the folder read-only. For example,
                // Access 6 (binary 110) has the 2 bit set and becomes writable, while Access 5
                // (binary 101) stays read-only.
                int access = folderInstance["Access"].IsNull ? 0 : Convert.ToInt32 (folderInstance["Access"].NativeValue);
                if ((2 & access) != 0)
                    {
                    readOnly = false;
                    }

                // The path is the formatted relationship string plus ".TableID". When no
                // environment is related it is null, and envReadOnly stays false.
                IECPropertyValue tableIdPropertyValue = ECRelationshipUtility.GetRelatedPropertyValue (folderInstance, RelatedClassSpecifier.FormatString ("FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo") + ".TableID", schemaContext);
                if (tableIdPropertyValue != null)
                    {
                    int objectId = folderInstance["ObjectID"].IntValue;
                    int tableId = tableIdPropertyValue.IntValue;
                    // Any link count above zero locks the environment, whatever the folder's own
                    // access is.
                    int linkedFoldersCount = DMSServerExtension.DMSQueryExecutor.GetLinkCount (connection, objectId, tableId);
                    if (linkedFoldersCount > 0)
                        {
                        envReadOnly = true;
                        }
                    }

                environmentId = GetRelatedInstanceId (folderInstance, environmentSpecifier);
                storageId = GetRelatedInstanceId (folderInstance, storageSpecifier);
                workflowId = GetRelatedInstanceId (folderInstance, workflowSpecifier);
                workspaceId = GetRelatedInstanceId (folderInstance, workspaceSpecifier);
                }

            // User settings are read after the query is disposed. A null result skips both
            // permission checks below.
            UserSettings userSettings = UserSettings.GetInstance (connection);
            if (!readOnly && userSettings != null)
                {
                // Only project folders consult CanChangeProjectProperties; an ordinary folder
                // keeps the result from its access bits.
                if (isProject)
                    {
                    readOnly = !userSettings.CanChangeProjectProperties;
                    }
                }

            // A read-only folder forces envReadOnly to true and returns before the workflow check,
            // so workflowReadOnly stays true.
            if (readOnly)
                {
                envReadOnly = readOnly;
                return;
                }

            if (userSettings != null)
                {
                // Without user settings this line is skipped, and workflowReadOnly keeps its
                // default of true.
                workflowReadOnly = !userSettings.CanChangeProjectWorkflow;
                }
            }

        /// <summary>
        /// Reads only the four related ids of the folder whose id is given. It selects no
        /// properties and makes no access checks, unlike PrepareFolderForPropertiesView.
        /// </summary>
        private void SelectParentFolderProperties (RepositoryConnection connection, IECSchema staticSchema, object schemaContext, string folderId, out string environmentId, out string storageId, out string workflowId, out string workspaceId)
            {
            environmentId = null;
            storageId = null;
            workflowId = null;
            workspaceId = null;
            // An id of "-1" returns all ids as null without running a query.
            if (folderId == "-1")
                {
                return;
                }

            ECQuery ecQuery = QueryHelper.CreateQuery (staticSchema, "DMSFolder");
            ecQuery.WhereExpressions (new ECInstanceIdExpression (folderId));
            QueryRelatedClassSpecifier environmentSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo");
            QueryRelatedClassSpecifier storageSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderStorage", RelatedInstanceDirection.Forward, "DMSStorage");
            QueryRelatedClassSpecifier workflowSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderWorkflow", RelatedInstanceDirection.Forward, "DMSWorkflow");
            QueryRelatedClassSpecifier workspaceSpecifier = new QueryRelatedClassSpecifier (staticSchema, schemaContext, "FolderWorkspaceProfile", RelatedInstanceDirection.Forward, "DMSWorkspaceProfile");
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (storageSpecifier, true));
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (workflowSpecifier, true));
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (environmentSpecifier, true));
            ecQuery.SelectClause.SelectedRelatedInstances.Add (new RelatedInstanceSelectCriteria (workspaceSpecifier, true));
            PersistenceService persistenceService = PersistenceServiceFactory.GetService ();
            using (QueryResults results = persistenceService.ExecuteQuery (connection, ecQuery, -1))
                {
                if (results.Count == 0)
                    {
                    // With no matching row, all four ids stay null.
                    return;
                    }

                IECInstance folderInstance = results[0];
                environmentId = GetRelatedInstanceId (folderInstance, environmentSpecifier);
                storageId = GetRelatedInstanceId (folderInstance, storageSpecifier);
                workflowId = GetRelatedInstanceId (folderInstance, workflowSpecifier);
                workspaceId = GetRelatedInstanceId (folderInstance, workspaceSpecifier);
                }
            }
        }
}
