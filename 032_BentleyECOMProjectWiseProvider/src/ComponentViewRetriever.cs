/*
 * Builds the presentation content groups that show ProjectWise component (ODS) data for a
 * navigation node. The flexible-list view asks ODSApi for the node's custom views and turns each
 * one into a content group. By the view's display location, that group is a full property page, a
 * combo of property panes, a name/value summary list or per-class grid lists, and several groups
 * are wrapped in tabs. The property pane view and the by-element subclass both resolve one
 * component instance and call GetFullComponentProperties. That method nests a property pane with a
 * tab set of linked and related document lists. Each builder locates its schemas through the
 * connection's schema context and queries component instances by class id and instance id.
 */
using System.Collections.Generic;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.UI;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using DMSServerExtension;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// Overrides the CB.Presentation provider
    /// </summary>
    class ComponentViewRetriever :BaseViewRetriever
        {
        /// <summary>
        /// Fixes the display type to a flexible list; the by-element subclass passes its view data
        /// through this constructor.
        /// </summary>
        public ComponentViewRetriever (GetViewData viewData) : base(viewData, PresentationConstants.DISPLAYTYPE_FLEXIBLELIST)
            {
            }    

        /// <summary>
        /// A null result from GetOdsView is passed straight back, so the caller gets no view; the
        /// view's label, description and id are overwritten only when content was built.
        /// </summary>
        protected override IEnumerable<ContentGroup> GetFlexibleListView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
	        {
            IEnumerable<ContentGroup> retValue = GetOdsView(navNode, classIdsIn, classIdsEx);
            if (null != retValue)
                {
                ecView.Label = "Default View";
                ecView.Description = "Default view for displaying Component content list";
                ecView.Id = "DefaultView";
                }

            return retValue;
	        }

        /// <summary>
        /// Builds the property page for one component instance. ODS root nodes of the pwgui type
        /// system, and nodes that do not parse to an instance, give null. Otherwise the node's
        /// label becomes the page label, and index 0 names its property panel.
        /// </summary>
        protected override IEnumerable<ContentGroup> GetPropertyPaneView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            PresentationKey pk = navNode.Key;
            // Root nodes are filtered before parsing, with the same test GetOdsView uses, because
            // a root carries no component instance to show.
            if (pk.TypeSystem == "pwgui" && pk.InstanceId.StartsWith("OdsRoot"))
                return null;

            OdsNode odsNode = OdsNode.Parse (GetViewData.Connection, pk);
            if (! odsNode.IsInstanceNode)
                return null;

            var cg = GetFullComponentProperties (odsNode.classId, odsNode.instanceId, odsNode.projectId, navNode.Label, 0);

            ecView.Label = "Default View";
            ecView.Description = "Default view for displaying Component Properties";
            ecView.Id = "DefaultView";
            return new ContentGroup[]{cg};
            }

        /// <summary>
        /// Turns each ODS custom view of the node into one content group, skipping views with no
        /// categories. index is the number of groups already added, so panel names built from it
        /// differ between views in one call; for example, the third kept view gets index 2.
        /// </summary>
        private IEnumerable<ContentGroup> GetOdsView (NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            RepositoryConnection ecConnection = GetViewData.Connection;
            PresentationKey key = navNode.Key;
            if (key.TypeSystem == "pwgui" && key.InstanceId.StartsWith("OdsRoot"))
                return null;

            OdsNode odsNode = OdsNode.Parse (ecConnection, key);
            // A null or empty list of custom views means the node has nothing to show, and
            // GetFlexibleListView then returns no view.
            System.Collections.ArrayList customViews = ODSApi.GetCustomViewInfo (ecConnection, odsNode);
            if (null == customViews || customViews.Count == 0)
                return null;

            List<ContentGroup> contentGroups = new List<ContentGroup> ();

            foreach (OdsCustomView customView in customViews)
                {
                if (null == customView.categories || customView.categories.Length == 0)
                    continue;

                int index = contentGroups.Count;
                // The display location picks the builder. The properties layout uses only the
                // first category and ignores the rest. Any location other than the three constants
                // falls through to the per-class grid view.
                if (customView.lDisplayLocation == OdsCustomView.ODS_CUSTOMVIEW_PROPERTIES)
                    {
                    InstanceCatEntry category = customView.categories[0];
                    contentGroups.Add (GetFullComponentProperties (category.classId, category.instanceId, odsNode.projectId, category.categoryName, index));
                    }
                else if (customView.lDisplayLocation == OdsCustomView.ODS_CUSTOMVIEW_SEPARATECATEGORY)
                    {
                    contentGroups.Add (GetComponentsSeparateCategoryView (ecConnection, customView, index));
                    }
                else if (customView.lDisplayLocation == OdsCustomView.ODS_CUSTOMVIEW_SINGLECATEGORY)
                    {
                    contentGroups.Add (GetComponentsSingleCategoryView (ecConnection, customView, index));
                    }
                else
                    contentGroups.Add (GetComponentsGridView (ecConnection, customView, index));
                }

            // A single group is returned as it is; otherwise each group becomes one tab of a tabs
            // group. If every view was skipped, the list is empty and the result is a tabs group
            // with no children, not null.
            if (contentGroups.Count == 1)
                return contentGroups;

            return new ContentGroup[]{new ContentGroup()
                    {
                    ContentGroups = new List<ContentGroup> (contentGroups),
                    DisplayType = PresentationConstants.DISPLAYTYPE_TABS,
                    }};
            }

        /// <summary>
        /// Builds a vertical flow. Its first child is the instance's property pane and its second
        /// is a tab set. The tab set holds a LinkedDocument list of documents tied to the instance
        /// through DocumentIndexedComponents. When ODSApi reports related documents, it also holds
        /// a combo with one list per named search. index affects only the property panel's name.
        /// </summary>
        protected internal ContentGroup GetFullComponentProperties (int classId, int instanceId, int projectId, string label, int index)
            {
            RepositoryConnection ecConnection = GetViewData.Connection;
            var persistenceService = PersistenceServiceFactory.GetService();
            var schemaContext = persistenceService.GetSchemaContext(ecConnection);
            // get the Bentley_DMS schema
            IECSchema coreSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.LatestCompatible, null, schemaContext);
            // Bentley_DMS supplies the folder criteria and the DocumentIndexedComponents
            // relationship; Bentley_DMS_Dynamic holds the component classes named by
            // GetOdsClassECName.
            IECSchema dynSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0, SchemaMatchType.LatestCompatible, null, schemaContext);

            List<Bentley.EC.Presentation.View.FieldDisplayInfo> fields = new List<Bentley.EC.Presentation.View.FieldDisplayInfo> ();
            // This one list object is handed to the linked document list and to every named search
            // list, so any later change to it shows in all of them.
            FieldDisplayInfoHelper.AddRequiredProperties (ecConnection, fields, GetViewData.RequiredFields, true);

            WhereCriteria refOnlyWhere = new WhereCriteria ();
            // Limits the view lookup to the project given by projectId. The result supplies the
            // view id stored on the linked document list, and it is passed to every document query
            // built here.
            Bentley.EC.Presentation.Utility.AddFolderViewCriteria (refOnlyWhere, coreSchema, new ECInstanceIdExpression (new string[]{projectId.ToString()}));
            DisplayClassPropertyList researchRelatedClasses =
                GetViewDisplayInfo (ecConnection, coreSchema, refOnlyWhere, fields, null, true);

            ContentGroup cgProphost = new ContentGroup ();
            cgProphost.Label = label;
            cgProphost.DisplayType = PresentationConstants.DISPLAYTYPE_VERTICALFLOW;
            cgProphost.ContentGroups = new List<ContentGroup>();
            // For example, index 2 gives the panel name ComponentsCategory_2.
            string propertyPanelName = "ComponentsCategory_" + index.ToString ();
            ContentGroup cgProperties = GetComponentProperties (ecConnection, dynSchema, classId, instanceId, label, propertyPanelName);
            cgProphost.ContentGroups.Add (cgProperties);

            ContentGroup cgTabset = new ContentGroup();
            cgTabset.DisplayType = PresentationConstants.DISPLAYTYPE_TABS;
            cgTabset.ContentGroups = new List<ContentGroup>();
            // The tab set is added to the host before it gets children; document tabs are appended
            // to it further down.
            cgProphost.ContentGroups.Add (cgTabset);

            ContentGroup cg = new ContentGroup ();
            cg.Name = "LinkedDocument";
            cg.Label = LocalizedStrings.LinkedDocuments;
            cg.DisplayType = PresentationConstants.DISPLAYTYPE_FLEXIBLELIST;
            cg.FieldDisplayInfos = fields;
            cg.CustomAttributes["PWViewInstanceId"] = researchRelatedClasses.CurrentViewId;
            cg.Queries = new List<ECQuery>();
            cgTabset.ContentGroups.Add (cg);

            string className = ODSApi.GetOdsClassECName(ecConnection, classId);
            IECClass odsClass = dynSchema.GetClass(className);
            IECRelationshipClass relClass = (IECRelationshipClass)coreSchema.GetClass ("DocumentIndexedComponents");
            // Walks the relationship forward to the component class; combined with the instance id
            // criterion below, the document query keeps only documents related to this component
            // instance.
            QueryRelatedClassSpecifier relatedClassSpec = new QueryRelatedClassSpecifier (relClass, RelatedInstanceDirection.Forward, odsClass);

            WhereCriteria whereClassIds = new WhereCriteria();
            whereClassIds.Add (new ECInstanceIdExpression (new string[]{instanceId.ToString ()}));

            RelatedCriterion relatedCriterion = new RelatedCriterion (relatedClassSpec, whereClassIds);
            WhereCriteria whereCriteria = new WhereCriteria();
            whereCriteria.Add (relatedCriterion);

            ECQuery ecQuery = GetDocumentQuery (whereCriteria, fields, researchRelatedClasses);
            PropertyOnlySelectCriteria strCrit = new PropertyOnlySelectCriteria ();
            strCrit.SelectAllProperties = true;
            // Adds the related component, with all of its relationship's properties, to each
            // returned document. The related instance list is created first when the document
            // query has none, so the Add cannot hit a null list.
            RelatedInstanceSelectCriteria relatedInstance = new RelatedInstanceSelectCriteria (relatedClassSpec, false);
            relatedInstance.RelationshipInstanceSelectClause = strCrit;
            if (null == ecQuery.SelectClause.SelectedRelatedInstances)
                ecQuery.SelectClause.SelectedRelatedInstances = new List <RelatedInstanceSelectCriteria>();
            ecQuery.SelectClause.SelectedRelatedInstances.Add (relatedInstance);
            
            cg.Queries.Add (ecQuery);

            // Named searches come from ODSApi, and the related documents tab is created only when
            // at least one search is returned.
            System.Collections.ArrayList relatedDocs = ODSApi.GetRelatedDocuments (ecConnection, classId, instanceId);
            if (null != relatedDocs && relatedDocs.Count != 0)
                {
                ContentGroup cgRelated = new ContentGroup();
                cgRelated.Label = LocalizedStrings.RelatedDocuments;
		        cgRelated.DisplayType = PresentationConstants.DISPLAYTYPE_VERTICALFLOW;
                cgRelated.ContentGroups = new List<ContentGroup>();
                cgTabset.ContentGroups.Add (cgRelated);

                // first generate the combo for all the named searches
                ContentGroup cgNamedSearches = new ContentGroup ();
                cgNamedSearches.Name = "RelatedDocuments";
                cgNamedSearches.Label = LocalizedStrings.Searches;
                cgNamedSearches.DisplayType = PresentationConstants.DISPLAYTYPE_COMBOBOX;
		        cgNamedSearches.ContentGroups = new List<ContentGroup>();
                cgRelated.ContentGroups.Add (cgNamedSearches);

                for (int index2 = 0; index2 < relatedDocs.Count; ++index2)
                    {
                    // Each named search becomes one combo entry listing the document ids it
                    // returns. The group name is RelatedDocuments_ followed by the search name, so
                    // two searches with the same name get the same group name.
                    OdsRelatedDocuments docInfo = relatedDocs [index2] as OdsRelatedDocuments;
                    ContentGroup cgDocs = new ContentGroup();
                    cgNamedSearches.ContentGroups.Add (cgDocs);
                    cgDocs.DisplayType = PresentationConstants.DISPLAYTYPE_FLEXIBLELIST;
                    cgDocs.Name = "RelatedDocuments_" + docInfo.strName;
                    cgDocs.Label = docInfo.strName;
                    cgDocs.FieldDisplayInfos = fields;
                    cgDocs.Queries = new List<ECQuery>();
                    WhereCriteria where = new WhereCriteria();
                    where.Add (new ECInstanceIdExpression (docInfo.documentIds));
                    ECQuery query = GetDocumentQuery (where, fields, researchRelatedClasses);
                    cgDocs.Queries.Add (query);
                    }
                }

            return cgProphost;
            }

        /// <summary>
        /// Builds a property pane for one instance: a query on the component's dynamic class that
        /// selects all properties for that instance id. Only the first class of the query feeds
        /// AddComponentFields, and the field list is assigned only inside that loop, so a query
        /// with no classes leaves FieldDisplayInfos as this method found it.
        /// </summary>
        private ContentGroup GetComponentProperties (RepositoryConnection connection, IECSchema dynSchema, int classId, int instanceId, string label, string name)
            {
            string className = ODSApi.GetOdsClassECName(connection, classId);
            ECQuery ecQuery = QueryHelper.CreateQuery(dynSchema, new string[]{className});
            ecQuery.SelectClause.SelectAllProperties = true;
            ECQueryHelper.WhereExpressions (ecQuery, new ECInstanceIdExpression (new string[]{instanceId.ToString ()}));

            ContentGroup cgProperties = new ContentGroup ();
            cgProperties.DisplayType = PresentationConstants.DISPLAYTYPE_PROPERTYPANE;
            cgProperties.Name = name;
            cgProperties.Label = label;
            cgProperties.Queries = new List<ECQuery>();
            cgProperties.Queries.Add (ecQuery);

            // The category gets priority 400000 and is passed to AddComponentFields together with
            // the fields of the first class.
            IECInstance category = ECPropertyPane.CreateCategory ("Component", label, null, 400000, true);

            foreach (IECClass ecClass in ecQuery.Classes)
                {
                cgProperties.FieldDisplayInfos = new List<FieldDisplayInfo>();
                AddComponentFields (connection, cgProperties.FieldDisplayInfos, dynSchema, ecClass, category, true);
                break;
                }

            return cgProperties;
            }

        /// <summary>
        /// Builds one flexible-list grid per component class named in the view's categories. Each
        /// grid has a Name column, a hidden image moniker column, the class's component fields and
        /// a navigation node field. Empty categories throw.
        /// </summary>
        private ContentGroup GetComponentsGridView (RepositoryConnection connection, OdsCustomView customView, int index)
            {
            if (null == customView.categories || customView.categories.Length == 0)
                throw Bentley.Exceptions.ThrowingPolicy.Apply (new Bentley.Exceptions.ProgrammerException ("Categories cannot be empty."));

            var persistenceService = PersistenceServiceFactory.GetService();
            var schemaContext = persistenceService.GetSchemaContext(connection);
            // get the Bentley_DMS_Dynamic schema
            IECSchema dynSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0, Bentley.ECObjects.Schema.SchemaMatchType.LatestCompatible, null, schemaContext);

            // Groups instance ids by class so that each class gets one query. For example,
            // categories (class 5, instance 10), (5, 11) and (7, 3) give 5 → ["10","11"] and 7 →
            // ["3"], which makes two grids.
            Dictionary<int,List<string>> classMap = new Dictionary<int, List<string>> ();
            foreach (InstanceCatEntry category in customView.categories)
                {
                if (false == classMap.ContainsKey (category.classId))
                    classMap.Add (category.classId, new List<string>());
                classMap[category.classId].Add (category.instanceId.ToString());
                }

            List<ContentGroup> contentGroups = new List<ContentGroup> ();
            foreach (KeyValuePair<int,List<string>> kvp in classMap)
                {
                string className = ODSApi.GetOdsClassECName(connection, kvp.Key);
                // Classes that ODSApi cannot name are skipped, so they produce no grid.
                if (string.IsNullOrEmpty (className))
                    continue;

                IECClass odsClass = dynSchema.GetClass(className);
                List <Bentley.EC.Presentation.View.FieldDisplayInfo> fieldList = new List<Bentley.EC.Presentation.View.FieldDisplayInfo>();

                Bentley.EC.Presentation.View.FieldDisplayInfo fieldInfo = new Bentley.EC.Presentation.View.FieldDisplayInfo();
                fieldInfo.Name = "Name";
                fieldInfo.Label = "Name";
                fieldInfo.PropertyAccessorSyntax = PWElementToDatasetMapper.ACCESSORSYNTAX_ECFORMATSTRING;    // set it to ecFormatting: it is safe enough to say the navigation property is being read
                // The Name column reads the class's ODS display format string through EC
                // formatting, rather than reading one stored property.
                fieldInfo.PropertyAccessor = ODSApi.GetClassECFormatStr (connection, kvp.Key);
                fieldInfo.Visible = true;
                fieldList.Add (fieldInfo);

                Bentley.EC.Presentation.View.FieldDisplayInfo imageField = new Bentley.EC.Presentation.View.FieldDisplayInfo();
                imageField.Name = PWImageProvider.IMAGE_ODS_CLASS_ICON;      // this is a ruless property that is supposed to provide the Image Moniker including the short name
                imageField.Label = imageField.Name;
                imageField.Visible = false;
                imageField.ReadOnly = true;     // if this ruless property is visible, cb complains that it is read-only => so explicitly set this to readonly
                imageField.CustomAttributes[PresentationConstants.FIELDATTRIBUTE_IMAGEMONIKER] = true;
                fieldList.Add (imageField);

                // Component fields follow the name and image fields, and the navigation node field
                // is appended after all of them.
                AddComponentFields (connection, fieldList, dynSchema, odsClass, null, true);
                FieldDisplayInfoHelper.AddNavNodeField (fieldList, null);

                ContentGroup cgGridView = new ContentGroup();
                cgGridView.DisplayType = PresentationConstants.DISPLAYTYPE_FLEXIBLELIST;
                // For a class named X and view index 1 this gives ComponentsList_X_1, so grids
                // from different classes or views get different names.
                cgGridView.Name = "ComponentsList_"+odsClass.Name + "_" + index.ToString();
	            cgGridView.Label = customView.tchLabel;
                cgGridView.FieldDisplayInfos = fieldList;
                cgGridView.Queries = new List<ECQuery>();
                
                // given the list of elements, select properties for all the elements in a flexible list mode
                ECQuery ecQuery = new ECQuery(new IECClass[]{odsClass});
                ecQuery.SelectClause.SelectAllProperties = true;
                ecQuery.WhereClause.Add (new ECInstanceIdExpression (kvp.Value.ToArray()));
                cgGridView.Queries.Add (ecQuery);

                contentGroups.Add (cgGridView);
                }

            // A single grid is returned as it is; several grids are stacked in a vertical flow
            // under the view's label. If every class was skipped, the flow has no children.
            if (contentGroups.Count == 1)
                return contentGroups [0];

            return new ContentGroup()
                {
                Label = customView.tchLabel,
                DisplayType = PresentationConstants.DISPLAYTYPE_VERTICALFLOW,
                ContentGroups = contentGroups,
                };
            }


        /// <summary>
        /// Builds a combo with one property pane per category, in category order, labelled with
        /// each category's name. Empty categories throw after the combo object is created.
        /// </summary>
        private ContentGroup GetComponentsSeparateCategoryView (RepositoryConnection connection, OdsCustomView customView, int index)
            {
            ContentGroup comboDisplay = new ContentGroup ();
            comboDisplay.DisplayType = PresentationConstants.DISPLAYTYPE_COMBOBOX;
            comboDisplay.Label = @"...";

            if (null == customView.categories || customView.categories.Length == 0)
                throw Bentley.Exceptions.ThrowingPolicy.Apply (new Bentley.Exceptions.ProgrammerException ("Categories cannot be empty."));
            comboDisplay.ContentGroups = new List<ContentGroup>(customView.categories.Length);

            var persistenceService = PersistenceServiceFactory.GetService();
            var schemaContext = persistenceService.GetSchemaContext(connection);
            // get the Bentley_DMS_Dynamic schema
            IECSchema dynSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0, Bentley.ECObjects.Schema.SchemaMatchType.LatestCompatible, null, schemaContext);

            for (int index2 = 0; index2 < customView.categories.Length; ++index2)
                {
                InstanceCatEntry category = customView.categories [index2];
                // For example, view index 1 and category index 0 give ComponentsCategory_1_0,
                // which cannot clash with the ComponentsCategory_<index> pattern of
                // GetFullComponentProperties.
                string propertyPanelName = "ComponentsCategory_" + index.ToString() + '_' + index2.ToString ();
                ContentGroup cgProperties = GetComponentProperties (connection, dynSchema, category.classId, category.instanceId, category.categoryName, propertyPanelName);
                comboDisplay.ContentGroups.Add (cgProperties);

                }
            return comboDisplay;
            }


        /// <summary>
        /// Builds one summary list that has only two columns, Name and Value, across all instances
        /// of the view's categories. Unlike the grid view, it adds no image, component or
        /// navigation fields. Empty categories throw.
        /// </summary>
        private ContentGroup GetComponentsSingleCategoryView (RepositoryConnection connection, OdsCustomView customView, int index)
            {
            ContentGroup cgFlexibleSummary = new ContentGroup();
            cgFlexibleSummary.DisplayType = PresentationConstants.DISPLAYTYPE_FLEXIBLELIST;
            cgFlexibleSummary.Name = "ComponentsSummary_"+index.ToString();
	        cgFlexibleSummary.Label = customView.tchLabel;
            cgFlexibleSummary.Queries = new List<ECQuery>();

            if (null == customView.categories || customView.categories.Length == 0)
                throw Bentley.Exceptions.ThrowingPolicy.Apply (new Bentley.Exceptions.ProgrammerException ("Categories cannot be empty."));

            var persistenceService = PersistenceServiceFactory.GetService();
            var schemaContext = persistenceService.GetSchemaContext(connection);
            // get the Bentley_DMS_Dynamic schema
            IECSchema dynSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0, Bentley.ECObjects.Schema.SchemaMatchType.LatestCompatible, null, schemaContext);

            Bentley.EC.Presentation.View.FieldDisplayInfo fieldInfoName = new Bentley.EC.Presentation.View.FieldDisplayInfo();
            fieldInfoName.Name = "Name";
            fieldInfoName.Label = "Name";
            fieldInfoName.PropertyAccessorSyntax = PWElementToDatasetMapper.ACCESSORSYNTAX_ECFORMATSTRING;    // set it to ecFormatting: it is safe enough to say the navigation property is being read
            // Both column accessors come from the custom view's own ODS strings, converted to EC
            // format strings, so the view definition decides what each column shows.
            fieldInfoName.PropertyAccessor = ODSApi.OdsToECFormatString (connection, customView.tchName);
            fieldInfoName.Visible = true;

            Bentley.EC.Presentation.View.FieldDisplayInfo fieldInfoValue = new Bentley.EC.Presentation.View.FieldDisplayInfo();
            fieldInfoValue.Name = "Value";
            fieldInfoValue.Label = "Value";
            fieldInfoValue.PropertyAccessorSyntax = PWElementToDatasetMapper.ACCESSORSYNTAX_ECFORMATSTRING;    // set it to ecFormatting: it is safe enough to say the navigation property is being read
            fieldInfoValue.PropertyAccessor = ODSApi.OdsToECFormatString (connection, customView.tchValue);
            fieldInfoValue.Visible = true;

            cgFlexibleSummary.FieldDisplayInfos = new List<Bentley.EC.Presentation.View.FieldDisplayInfo>();
            cgFlexibleSummary.FieldDisplayInfos.AddRange (new Bentley.EC.Presentation.View.FieldDisplayInfo[]{fieldInfoName, fieldInfoValue});

            // Instance ids are grouped by class in the same way as in GetComponentsGridView.
            Dictionary<int,List<string>> classMap = new Dictionary<int, List<string>> ();
            foreach (InstanceCatEntry category in customView.categories)
                {
                if (false == classMap.ContainsKey (category.classId))
                    classMap.Add (category.classId, new List<string>());
                classMap[category.classId].Add (category.instanceId.ToString());
                }

            // One query per named class is added to the same group, so rows from different classes
            // share the Name and Value columns; classes with no EC name are left out.
            foreach (KeyValuePair<int,List<string>> kvp in classMap)
                {
                string className = ODSApi.GetOdsClassECName(connection, kvp.Key);
                if (string.IsNullOrEmpty (className))
                    continue;

                IECClass odsClass = dynSchema.GetClass(className);

                ECQuery ecQuery = new ECQuery(new IECClass[]{odsClass});
                ecQuery.SelectClause.SelectAllProperties = true;
                ecQuery.WhereClause.Add (new ECInstanceIdExpression (kvp.Value.ToArray()));
                cgFlexibleSummary.Queries.Add (ecQuery);
                }

            return cgFlexibleSummary;
            }

        } // class ComponentViewRetriever


    /// <summary>
    /// Overrides the CB.Presentation provider
    /// </summary>
    class ComponentByElementViewRetriever :ComponentViewRetriever
        {
        /// <summary>
        /// Adds nothing to the base constructor, so the display type stays a flexible list.
        /// </summary>
        public       ComponentByElementViewRetriever (GetViewData viewData) : base(viewData)
            {
            }

        /// <summary>
        /// Replaces the whole view lookup: ODSApi fills the label, class, instance and project ids
        /// from the node key. If it reports failure, no view is returned. Otherwise the full
        /// component property page is built with index 0 and labelled as the default view.
        /// </summary>
        protected override IEnumerable<ContentGroup> GetView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            int classId = 0;
            int instanceId = 0;
            int projectId = 0;
            string label = null;

            if (false == ODSApi.GetOdsInstanceInfo (GetViewData.Connection, navNode.Key, ref label, ref classId, ref instanceId, ref projectId))
                return null;

            var cg = GetFullComponentProperties (classId, instanceId, projectId, label, 0);

            ecView.Label = "Default View";
            ecView.Description = "Default view for displaying Component Properties";
            ecView.Id = "DefaultView";
            return new ContentGroup[]{cg};
            }
        }
    }
