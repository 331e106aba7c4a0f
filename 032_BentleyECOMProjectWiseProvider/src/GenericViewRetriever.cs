/*
 * Builds the content groups for views of ProjectWise navigation nodes: custom links, saved
 * queries, search results and custom folders. GetView and the FlexibleList and Spatial overrides
 * pick a builder from the node key's class name. Each builder loads the Bentley_DMS schema, adds
 * the required fields and the current view's display properties, and then creates one or more
 * ECQuery objects filtered to the node. The class filters passed in (the include and exclude class
 * id arrays) decide which queries are kept. The search builder turns the parsed criteria into
 * where clauses, including related criteria, on a document query and a folder query.
 */
namespace Bentley.ECOM.ProjectWiseProvider
{
    using System;
    using System.Collections.Generic;
    using Bentley.EC.Persistence;
    using Bentley.EC.Persistence.Query;
    using Bentley.EC.Presentation;
    using Bentley.EC.Presentation.Navigation;
    using Bentley.EC.Presentation.View;
    using Bentley.ECObjects.Instance;
    using Bentley.ECObjects.Schema;
    using Bentley.ECSystem.Repository;
    using Bentley.Collections;
    
    using RelatedCriteria = Bentley.EC.Persistence.Query.WhereCriteria;

    /// <summary>
    /// View retriever that passes "FlexibleList" to the base class and overrides its view hooks for
    /// saved query, search, custom folder and custom link nodes.
    /// </summary>
    internal class GenericViewRetriever : BaseViewRetriever
    {
        public GenericViewRetriever(DMSServerExtension.GetViewData viewData)
            : base(viewData, "FlexibleList")
        { }

        #region BaseViewRetriever

        protected override IEnumerable<ContentGroup> GetView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
        {
            Bentley.ECObjects.Instance.ECKey key = navNode.Key;
            // A custom link node gets no queries, only one WebBrowser group; every other class
            // name falls through to the base retriever.
            if (key.ClassName == "DMSCustomLink")
            {
                // Overwrites the label, description and id of the caller's view object before
                // returning.
                ecView.Label = "Custom Link";
                ecView.Description = "This view should contain a web browser directed at a URL that is specified from the content service";
                ecView.Id = "";

                System.Collections.Generic.List<Bentley.EC.Presentation.View.ContentGroup> views = new System.Collections.Generic.List<Bentley.EC.Presentation.View.ContentGroup>();
                Bentley.EC.Presentation.View.ContentGroup contents = new Bentley.EC.Presentation.View.ContentGroup();
                contents.DisplayType = "WebBrowser";
                contents.Name = "Custom Link";
                views.Add(contents);

                return views;
            }
            return base.GetView(ecView, navNode, classIdsIn, classIdsEx);
        }

        protected override IEnumerable<ContentGroup> GetFlexibleListView(ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
        {
            // A null label lets the private overload choose a default label for each node class.
            return GetFlexibleListView(ecView, navNode, classIdsIn, classIdsEx, null, "FlexibleList");
        }

        /// <summary>
        /// Dispatches on the node's class name to one of three builders and wraps the group it
        /// returns in a one-element list. The label argument only overrides the default label when
        /// it is not null, so the Spatial call keeps "Spatial" for every class. An unknown class
        /// name, or a builder that returns null, gives null, and in that case ecView.Label is left
        /// unchanged.
        /// </summary>
        private IEnumerable<ContentGroup> GetFlexibleListView(ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx, string label, string displayType)
        {
            ECKey key = navNode.Key;
            ContentGroup g = null;
            if (key.ClassName == "DMSSavedQuery")
            {
                label = label ?? "Saved Query View";
                g = GetSavedQueryView(GetViewData.Connection, navNode, GetViewData.RequiredFields, classIdsIn, classIdsEx, GetViewData.ContextData, displayType);
            }
            else if (key.ClassName == "DMSSearch")
            {
                label = label ?? "Search Results View";
                g = GetCustomSearchView(GetViewData.Connection, navNode, GetViewData.RequiredFields, classIdsIn, classIdsEx, GetViewData.ContextData, displayType);
            }
            else if (key.ClassName == "DMSCustomFolder")
            {
                label = label ?? "Custom Folder View";
                g = GetCustomFolderView(GetViewData.Connection, navNode, GetViewData.RequiredFields, classIdsIn, classIdsEx, GetViewData.ContextData, displayType);
            }

            if (g != null)
            {
                // The view label is set only once a group exists, so a null result leaves the
                // caller's view as it was.
                ecView.Label = label;
                List<ContentGroup> cgs = new List<ContentGroup>();
                cgs.Add(g);
                return cgs;
            }
            return null;
        }

        protected override IEnumerable<ContentGroup> GetSpatialView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
        {
            // Uses the same builders as the flexible list, but fixes both the label and the
            // display type to "Spatial".
            return GetFlexibleListView(ecView, navNode, classIdsIn, classIdsEx, "Spatial", "Spatial");
        }

        protected override IEnumerable<ContentGroup> GetPropertyPaneView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
        {
            // Returns null instead of any groups for the property pane, whatever the node.
            return null;
        }
        #endregion      // BaseViewRetriever

        #region Views

        /// <summary>
        /// Builds one search results group from criteria encoded in the node's instance id. It
        /// prepares a document query and a folder query, applies the class filters and the parsed
        /// criteria, and folds the folder criteria into the document query through the
        /// DocumentParent relationship. It then adds catch-all Name filters where none exist and
        /// sorts both queries. The folder query goes into the group first. When both queries are
        /// switched off, the group is returned with field infos and no queries.
        /// </summary>
        private ContentGroup GetCustomSearchView(RepositoryConnection connection, NavNode navNode, string[] requiredFields, string[] classIdsIn, string[] classIdsEx, IExtendedParameters contextMap, string displayType)
        {


            ContentGroup c = new ContentGroup();
            c.DisplayType = displayType;
            c.Name = "SearchResultsList";
            c.Label = "Search Results List";
            c.Queries = new List<ECQuery>();

            List<FieldDisplayInfo> infos = new List<FieldDisplayInfo>();

            PersistenceService service = PersistenceServiceFactory.GetService();
            object context = service.GetSchemaContext(connection);
            // Two schemas are loaded: the static one for documents, folders and relationships, and
            // the dynamic one whose classes are looked up by name for environment criteria.
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.LatestReadCompatible, null, context);
            IECSchema dynamicSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS_Dynamic", 1, 0, SchemaMatchType.LatestReadCompatible, null, context);

            IECClass documentClass = schema.GetClass("DMSDocument");
            IECClass folderClass = schema.GetClass("DMSFolder");

            AddRequiredProperties(infos);
            // Passing null instead of the node differs from the custom folder builder, which
            // passes its navNode here.
            FieldDisplayInfoHelper.AddNavNodeField(infos, null);

            WhereCriteria viewCriteria = Utility.GetViewCriteria(schema, navNode.Key);
            DisplayClassPropertyList dcpl = GetViewDisplayInfo(connection, schema, viewCriteria, infos);
            // Records which view the display properties came from, so the same key is set by all
            // three builders.
            c.CustomAttributes["PWViewInstanceId"] = dcpl.CurrentViewId;

            bool shouldSearchDocuments = true;
            bool shouldSearchFolders = true;

            // A class is dropped when the exclude list names it, or when an include list exists
            // and leaves it out. For example, include {"DMSFolder"} with a null exclude list turns
            // documents off and leaves folders on.
            if (classIdsIn != null || classIdsEx != null)
            {
                if ((classIdsEx != null) && (Array.IndexOf(classIdsEx, "DMSDocument") >= 0))
                {
                    shouldSearchDocuments = false;
                }

                if ((classIdsIn != null) && (Array.IndexOf(classIdsIn, "DMSDocument") < 0))
                {
                    shouldSearchDocuments = false;
                }

                if ((classIdsEx != null) && (Array.IndexOf(classIdsEx, "DMSFolder") >= 0))
                {
                    shouldSearchFolders = false;
                }

                if ((classIdsIn != null) && (Array.IndexOf(classIdsIn, "DMSFolder") < 0))
                {
                    shouldSearchFolders = false;
                }
            }


            // Each distinct key appears once in the dictionary. A key is either empty (full text),
            // "ItemType", or "Class#Property" / "Class" naming a class and an optional property.
            Dictionary<string, string> compoundCriteria = Utility.ParseSearchCriteria(navNode.Key.InstanceId);

            ECQuery docQ = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(schema, context, "DMSDocument");
            DisplayClassProperties dcp = dcpl["DMSDocument"];
            if (dcp != null)
            {
                ECQueryHelper.SelectProperties(docQ, dcp.Properties);
            }
            // The selected properties and the related classes come from the current view's display
            // info for DMSDocument. The same steps follow for DMSFolder.
            dcp.AddedRelatedClasses(docQ);

            ECQuery folderQ = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(schema, context, "DMSFolder");
            DisplayClassProperties dcp2 = dcpl["DMSFolder"];
            if (dcp2 != null)
            {
                ECQueryHelper.SelectProperties(folderQ, dcp2.Properties);
            }
            dcp2.AddedRelatedClasses(folderQ);

            String ftr = null;
            // ItemType is a comma list. Without "1" the document query is turned off, and without
            // "2" the folder query is. For example, "2" alone keeps only folders.
            if (compoundCriteria.ContainsKey("ItemType"))
            {
                String[] itemTypes = compoundCriteria["ItemType"].Split(",".ToCharArray());

                if (-1 == Array.IndexOf(itemTypes, "1"))
                {
                    shouldSearchDocuments = false;
                }

                if (-1 == Array.IndexOf(itemTypes, "2"))  // Folder
                {
                    shouldSearchFolders = false;
                }
            }

            // Each criterion adds an And-joined expression either to one of the two queries or to
            // a related criterion under them. Criteria can also switch off document or folder
            // searching.
            foreach (KeyValuePair<string, string> kvp in compoundCriteria)
            {
                string key = kvp.Key;
                string val = kvp.Value;

                if (key == "ItemType")
                {
                    // ItemType was already handled above the loop.
                    continue;
                }

                if (key == string.Empty)
                {
                    // FindWhat any field
                    ftr = val;

                    // Every criterion after the first is joined to the previous one with And; the
                    // same pattern is used for each where clause below.
                    docQ.WhereClause.Add(new Expression(RelationalOperator.MatchesSimpleExpression, "FTR", val));
                    if (docQ.WhereClause.Count > 1)
                    {
                        docQ.WhereClause.SetLogicalOperatorBefore(docQ.WhereClause.Count - 1, LogicalOperator.And);
                    }
                    continue;
                }

                string[] kvpParts = key.Split("#".ToCharArray());
                if (kvpParts.Length < 1)
                {
                    continue;
                }

                // Values with a wildcard character use pattern matching, others an exact match.
                // For example, "ab*" uses MatchesSimpleExpression and "abc" uses Equals.
                RelationalOperator op = (-1 == val.IndexOfAny("*%?_".ToCharArray())
                    ? RelationalOperator.Equals
                    : RelationalOperator.MatchesSimpleExpression);

                Expression exp = null;

                string className = kvpParts[0];

                #region DMSDocument
                if ("DMSDocument" == className)
                {
                    if (kvpParts.Length > 1)
                    {
                        // FileContents and AttributeValue use search-phrase matching whatever
                        // wildcards the value has.
                        bool isAttributeValue = "FileContents" == kvpParts[1]
                            || "AttributeValue" == kvpParts[1];

                        docQ.WhereClause.Add(new Expression(isAttributeValue ? RelationalOperator.MatchesSearchPhrase : op, kvpParts[1], val));
                        if (docQ.WhereClause.Count > 1)
                        {
                            docQ.WhereClause.SetLogicalOperatorBefore(docQ.WhereClause.Count - 1, LogicalOperator.And);
                        }
                        // Any document property criterion limits the search to documents.
                        shouldSearchFolders = false;
                    }
                    continue;
                }
                #endregion

                #region DMSFolder
                if ("DMSFolder" == className)
                {
                    if (kvpParts.Length > 1)
                    {
                        // A DMSFolder criterion only filters folders and leaves documents on. Its
                        // where clause is later folded into the document query.
                        folderQ.WhereClause.Add(new Expression(op, kvpParts[1], val));
                        if (folderQ.WhereClause.Count > 1)
                        {
                            folderQ.WhereClause.SetLogicalOperatorBefore(folderQ.WhereClause.Count - 1, LogicalOperator.And);
                        }
                    }
                    continue;
                }
                #endregion

                string relClass = null;
                string relFolderClass = null;
                IECSchema relSchema = schema;
                RelatedInstanceDirection dir = RelatedInstanceDirection.Forward;

                #region Related specific
                // Maps the criterion class to the relationship that reaches it from documents,
                // from folders, or both. A null entry means that side cannot be filtered by this
                // class.
                if ("DMSApplication" == className)
                {
                    relClass = "DocumentApplication";
                }
                else if ("DMSWorkflow" == className)
                {
                    relFolderClass = "FolderWorkflow";
                    relClass = "DocumentWorkflow";
                }
                else if ("DMSState" == className)
                {
                    relClass = "DocumentState";
                }
                else if ("DMSEnvironmentInfo" == className)    // EnvironmentID is encoded class name
                {
                    // A value of "0" is kept unchanged. Otherwise the value names a dynamic class,
                    // and for classes derived from DMSEnvironment it is replaced with the
                    // EnvironmentID from the DMS_ENVDEF custom attribute.
                    if ("0" != val) // Not no-environment
                    {
                        IECClass envBase = schema.GetClass("DMSEnvironment");
                        IECClass env = dynamicSchema.GetClass(val);
                        if (env.Is(envBase))
                        {
                            IECInstance envProperties = env.GetCustomAttributes("DMS_ENVDEF");
                            val = envProperties["EnvironmentID"].StringValue;
                        }
                    }
                    relFolderClass = "FolderEnvironment";
                }
                else if (null != dynamicSchema.GetClass(className))
                {
                    // Any other class found in the dynamic schema is an environment class reached
                    // from documents. Its field names are converted to property names before use.
                    relClass = "DocumentEnvironment";
                    relSchema = dynamicSchema;

                    if (kvpParts.Length > 1)
                    {
                        kvpParts[1] = Utility.ConvertAttributeFieldNameToPropertyName(kvpParts[1]);
                    }
                }
                #endregion

                // Class names the code does not recognize are skipped without error.
                if (null == relClass && null == relFolderClass)
                {
                    continue;
                }

                if (kvpParts.Length > 1)
                {
                    // "Class#Property" compares that property of the related instance. A bare
                    // "Class" key matches the related instance by id instead.
                    exp = new Expression(op, kvpParts[1], val);
                }
                else
                {
                    // A bare key with value "0" is skipped, except for the FolderEnvironment
                    // relation, where "0" still becomes an id criterion.
                    if ((null == relFolderClass || !relFolderClass.Equals("FolderEnvironment")) && val == "0")
                    {
                        continue;
                    }

                    exp = new ECInstanceIdExpression(new string[] { val });
                }

                RelatedCriterion rexp = null;
                if (shouldSearchDocuments)
                {
                    if (null != relClass)
                    {
                        // Values for the same relationship and class build up in one related
                        // criterion, joined with And, instead of adding a new one each time.
                        rexp = FindRelatedCriterion(schema, relSchema, docQ.WhereClause, relClass, dir, className);
                        rexp.RelatedWhereCriteria.Add(exp);
                        if (rexp.RelatedWhereCriteria.Count > 1)
                        {
                            rexp.RelatedWhereCriteria.SetLogicalOperatorBefore(rexp.RelatedWhereCriteria.Count - 1, LogicalOperator.And);
                        }
                    }
                }

                if (null == relFolderClass)
                {
                    // only search folders if there is a corresponding folder relationship
                    shouldSearchFolders = false;
                }

                if (null != relFolderClass)
                {
                    // Folder-side related criteria are added even when folder searching is off,
                    // because they are later folded into the document query through
                    // DocumentParent.
                    rexp = FindRelatedCriterion(schema, relSchema, folderQ.WhereClause, relFolderClass, dir, className);
                    rexp.RelatedWhereCriteria.Add(exp);
                    if (rexp.RelatedWhereCriteria.Count > 1)
                    {
                        rexp.RelatedWhereCriteria.SetLogicalOperatorBefore(rexp.RelatedWhereCriteria.Count - 1, LogicalOperator.And);
                    }
                }
            }

            c.FieldDisplayInfos = infos;

            if (!shouldSearchDocuments && !shouldSearchFolders)
            {
                return c;
            }

            // Folder criteria become a DocumentParent related criterion on the document query,
            // which limits documents to matching parent folders. SearchSubFolders is copied onto
            // the document query as a plain expression, and FolderWorkflow criteria are left out.
            if (folderQ.WhereClause.Count > 0)
            {
                QueryRelatedClassSpecifier rcs = new QueryRelatedClassSpecifier(schema, context, "DocumentParent", RelatedInstanceDirection.Forward, "DMSFolder");
                WhereCriteria foldercrit = new WhereCriteria();

                for (int ii = 0; ii < folderQ.WhereClause.Count; ii++)
                {
                    Expression exp;
                    if ((exp = folderQ.WhereClause[ii] as Expression) != null && ((exp.LeftSide as string) == "SearchSubFolders"))
                    {
                        docQ.WhereClause.Add(new Expression(RelationalOperator.Equals, "SearchSubFolders", exp.RightSideString));
                    }
                    else if ((folderQ.WhereClause[ii] is RelatedCriterion) && (((RelatedCriterion)(folderQ.WhereClause[ii])).RelatedClassSpecifier.RelationshipClass.Name == "FolderWorkflow"))
                    {
                        continue;
                    }
                    else
                    {
                        foldercrit.Add(folderQ.WhereClause[ii]);
                    }
                }

                RelatedCriterion rc = new RelatedCriterion(rcs, foldercrit);

                docQ.WhereClause.Add(rc);
            }

            if (docQ.WhereClause.Count == 0)
            {
                // With no criteria at all, documents are matched by Name against "*".
                docQ.WhereClause.Add(new Expression(RelationalOperator.MatchesSimpleExpression, "Name", "*"));
            }

            // Replaces the document query with the sorted one that CreateSortedQuery builds from
            // the document class and the field infos.
            docQ = CreateSortedQuery(docQ, documentClass, infos);

            // Return folder query first.   The row count limit is only an issue in Web at this point,
            //  presenting folders first will maximize the probability that we actually get a folder
            //  to navigate to
            //
            //If you need the row limit to not be per class, but rather total, this is where to adjust.
            if (ftr != null)
            {
                // The full-text term reaches the folder query only here, after the folder criteria
                // were folded into the document query. It therefore filters folders directly and
                // does not filter the DocumentParent criterion.
                folderQ.WhereClause.Add(new Expression(RelationalOperator.MatchesSimpleExpression, "FTR", ftr));
                if (folderQ.WhereClause.Count > 1)
                {
                    folderQ.WhereClause.SetLogicalOperatorBefore(folderQ.WhereClause.Count - 1, LogicalOperator.And);
                }
            }
            else
            {
                // Without a full-text term, an empty where clause on either query gets the Name
                // "*" catch-all.
                if (shouldSearchDocuments && docQ.WhereClause.Count == 0)
                {
                    docQ.WhereClause.Add(new Expression(RelationalOperator.MatchesSimpleExpression, "Name", "*"));
                }

                if (shouldSearchFolders && folderQ.WhereClause.Count == 0)
                {
                    folderQ.WhereClause.Add(new Expression(RelationalOperator.MatchesSimpleExpression, "Name", "*"));
                }
            }
            // The folder query is sorted just like the document query was.
            folderQ = CreateSortedQuery(folderQ, folderClass, infos);


            if (shouldSearchFolders)
            {
                c.Queries.Add(folderQ);
            }

            if (shouldSearchDocuments)
            {
                c.Queries.Add(docQ);
            }

            return c;
        }

        /// <summary>
        /// Returns the RelatedCriterion under parentCriteria that uses the given relationship and
        /// related class name, and creates and appends an empty one when none exists. The
        /// relationship is resolved in the static schema and the related class in the schema
        /// argument, which is the dynamic one for environment classes. The relationship match
        /// compares class object references.
        /// </summary>
        private RelatedCriterion FindRelatedCriterion(IECSchema staticSchema, IECSchema schema, WhereCriteria parentCriteria, string relationshipClassToFind, RelatedInstanceDirection direction, string className)
        {
            IECRelationshipClass relCls = staticSchema.GetClass(relationshipClassToFind) as IECRelationshipClass;
            for (int i = 0; i < parentCriteria.Count; ++i)
            {
                RelatedCriterion r = parentCriteria[i] as RelatedCriterion;

                // Matching on both the relationship and the related class lets one relationship,
                // such as DocumentEnvironment, hold a separate criterion for each environment
                // class.
                if ((r != null) && (r.RelatedClassSpecifier.RelationshipClass == relCls) && (r.RelatedClassSpecifier.RelatedClass.Name == className))
                {
                    return r;
                }
            }

            IECClass relClass = schema.GetClass(className);
            QueryRelatedClassSpecifier qrcs = new QueryRelatedClassSpecifier(relCls, direction, relClass);
            RelatedCriterion rc = new RelatedCriterion(qrcs, new WhereCriteria());
            // The new criterion is added to the parent before it is returned, so expressions the
            // caller adds to it are already part of the query.
            parentCriteria.Add(rc);

            return rc;
        }

        /// <summary>
        /// returns the contents of the custom folder given by the navigation node
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="navNode"></param>
        /// <param name="requiredFields"></param>
        /// <param name="classIdsIn"></param>
        /// <param name="classIdsEx"></param>
        /// <param name="contextMap"></param>
        /// <param name="displayType"></param>
        /// <returns></returns>
        private ContentGroup GetCustomFolderView(RepositoryConnection connection, NavNode navNode, string[] requiredFields, string[] classIdsIn, string[] classIdsEx, IExtendedParameters contextMap, string displayType)
        {
            // The node id is the custom folder id with a two-character prefix whose first letter
            // marks global folders. For example, "G:42" gives FolderID "42" and IsGlobal "True".
            // By the code's own comments, "-1" and the "G:-1" / "P:-1" ids stand for no custom
            // folders.
            ContentGroup c = new ContentGroup();
            c.DisplayType = displayType;
            c.Name = "CustomFolderContentsList";
            c.Label = "Custom Folder Contents List";
            c.Queries = new List<ECQuery>();

            List<FieldDisplayInfo> infos = new List<FieldDisplayInfo>();

            PersistenceService service = PersistenceServiceFactory.GetService();
            object context = service.GetSchemaContext(connection);
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.LatestReadCompatible, null, context);

            AddRequiredProperties(infos);
            // Unlike the search builder, this one passes the node itself to the nav node field
            // helper.
            FieldDisplayInfoHelper.AddNavNodeField(infos, navNode);

            WhereCriteria viewCriteria = Utility.GetViewCriteria(schema, navNode.Key);
            DisplayClassPropertyList dcpl = GetViewDisplayInfo(connection, schema, viewCriteria, infos);
            c.CustomAttributes["PWViewInstanceId"] = dcpl.CurrentViewId;
           
            if (classIdsIn == null)
            {
                // With no include list, all four custom folder content classes are queried, each
                // minus any named in the exclude list.
                classIdsIn = new string[] { "DMSCustomFolder", "DMSFolder", "DMSDocument", "DMSCustomLink" };
            }
            foreach (string classId in classIdsIn)
            {
                if (classIdsEx == null || Array.IndexOf(classIdsEx, classId) < 0)
                {
                    // An id of "-1" skips every class, so the group ends with no queries.
                    if ("-1" == navNode.Key.InstanceId) // No folders if there are no custom folders
                    {
                        continue;
                    }
                    ECQuery q = null;
                    if (classId == "DMSCustomFolder")
                    {
                        q = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(schema, context, "DMSCustomFolder");
                        Bentley.EC.Persistence.Query.QueryHelper.SelectProperties(q, new string[] { "Name", "Description", "HasSubFolders", "HasItems", "IsGlobal", "ParentID" });
                        // Child custom folders are matched by ParentID equal to the whole node id,
                        // prefix included, not the stripped FolderID.
                        Bentley.EC.Persistence.Query.QueryHelper.WherePropertyExpressions(q, new object[] { "ParentID", RelationalOperator.Equals, navNode.Key.InstanceId.ToString() });
                    }
                    else if ("G:-1" != navNode.Key.InstanceId && "P:-1" != navNode.Key.InstanceId)// No documents if there are no custom folders
                    {
                        if (classId == "DMSDocument")
                        {
                            q = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(schema, context, "DMSDocument");

                            DisplayClassProperties dcp = dcpl["DMSDocument"];
                            if (dcp != null)
                            {
                                ECQueryHelper.SelectProperties(q, dcp.Properties);
                            }
                            dcp.AddedRelatedClasses(q);

                            // The custom folder filter is added only when the view selected some
                            // properties. Otherwise the query is added as created.
                            if (q.SelectClause.SelectedProperties.Count > 0)
                            {
                                String value = navNode.Key.InstanceId.ToString();
                                if (value == null || value.Length <= 0)
                                {
                                    continue;
                                }
                                // Documents are reached backward through CustomFolderDocuments
                                // from the custom folder, matched on both FolderID and the
                                // IsGlobal flag from the id prefix.
                                Bentley.EC.Persistence.Query.QueryHelper.WhereRelatedAccessorPropertyExpressions(q, schema, RelatedClassSpecifier.FormatString("CustomFolderDocuments", RelatedInstanceDirection.Backward, "DMSCustomFolder"),
                                    new object[] { "FolderID", RelationalOperator.Equals, value.Substring(2),
                                        LogicalOperator.And, "IsGlobal", RelationalOperator.Equals, value.StartsWith("G").ToString()});
                            }
                        }
                        else if (classId == "DMSFolder")
                        {
                            q = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(schema, context, "DMSFolder");
                            IECClass folderClass = schema.GetClass("DMSFolder");
                            DisplayClassProperties dcp = dcpl["DMSFolder"];
                            if (dcp != null)
                            {
                                ECQueryHelper.SelectProperties(q, dcp.Properties);
                            }
                            dcp.AddedRelatedClasses(q);

                            if (q.SelectClause.SelectedProperties.Count > 0)
                            {
                                String value = navNode.Key.InstanceId.ToString();
                                if (value == null || value.Length <= 0)
                                {
                                    continue;
                                }
                                // Folders are reached the same way, through CustomFolderFolders.
                                Bentley.EC.Persistence.Query.QueryHelper.WhereRelatedAccessorPropertyExpressions(q, schema, RelatedClassSpecifier.FormatString("CustomFolderFolders", RelatedInstanceDirection.Backward, "DMSCustomFolder"),
                                    new object[] { "FolderID", RelationalOperator.Equals, value.Substring(2),
                                        LogicalOperator.And, "IsGlobal", RelationalOperator.Equals, value.StartsWith("G").ToString()});

                            }
                        }
                        else if (classId == "DMSCustomLink")
                        {
                            q = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(schema, context, "DMSCustomLink");
                            // Links select only Name and URL and are always filtered through
                            // CustomFolderURLs, with no view display info.
                            Bentley.EC.Persistence.Query.QueryHelper.SelectProperties(q, new string[] { "Name", "URL" });
                            String value = navNode.Key.InstanceId.ToString();
                            if (value == null || value.Length <= 0)
                            {
                                continue;
                            }
                            Bentley.EC.Persistence.Query.QueryHelper.WhereRelatedAccessorPropertyExpressions(q, schema, RelatedClassSpecifier.FormatString("CustomFolderURLs", RelatedInstanceDirection.Backward, "DMSCustomFolder"),
                                new object[] { "FolderID", RelationalOperator.Equals, value.Substring(2),
                                    LogicalOperator.And, "IsGlobal", RelationalOperator.Equals, value.StartsWith("G").ToString()});
                        }
                    }

                    // A class with no matching branch (an unknown class, or a non-custom-folder
                    // class under a "G:-1" or "P:-1" node) leaves q null and adds no query.
                    if (q != null)
                        c.Queries.Add(q);
                }
            }
            c.FieldDisplayInfos = infos;
            return c;
        }

        /// <summary>
        /// Builds one group with a single query for the saved query's target class, linked backward
        /// to the saved query node by its instance id. It returns null for the root node, for the
        /// "G" and "P" group nodes, when the target class cannot be found, and when the class
        /// filters exclude the target.
        /// </summary>
        private ContentGroup GetSavedQueryView(RepositoryConnection connection, NavNode navNode, string[] requiredFields, string[] classIdsIn, string[] classIdsEx, IExtendedParameters contextMap, string displayType)
        {
            const string multiPrefix = "://";
            int multiPos = navNode.Key.InstanceId.IndexOf(multiPrefix);
            string type = navNode.Key.InstanceId;
            if (multiPos >= 0)
            {
                type = navNode.Key.InstanceId.Substring(0, multiPos);
            }

            if (type == "DMSSavedQueryRoot" || type == "G" || type == "P")
                return null;

            ContentGroup c = new ContentGroup();
            c.DisplayType = displayType;
            c.Name = "SavedQueryResultsList";
            c.Label = "Saved Query Results List";
            c.Queries = new List<ECQuery>();

            List<FieldDisplayInfo> infos = new List<FieldDisplayInfo>();


            PersistenceService service = PersistenceServiceFactory.GetService();
            object context = service.GetSchemaContext(connection);
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.LatestReadCompatible, null, context);

            AddRequiredProperties(infos);

            WhereCriteria viewCriteria = Utility.GetViewCriteria(schema, navNode.Key);
            DisplayClassPropertyList dcpl = GetViewDisplayInfo(connection, schema, viewCriteria, infos);
            c.CustomAttributes["PWViewInstanceId"] = dcpl.CurrentViewId;

            // The target class comes from the saved query in the repository and decides both the
            // queried class and the relationship used to link to the saved query.
            String targetClass = DMSServerExtension.DMSQueryExecutor.GetSavedQueryTargetClass(connection, navNode.Key.InstanceId);
            if (targetClass == null)
            {
                return null;
            }

            // Same include and exclude rule as the search view, applied to the single target
            // class. Here an excluded class returns null instead of an empty group.
            if (classIdsIn != null || classIdsEx != null)
            {
                if ((classIdsEx != null) && (Array.IndexOf(classIdsEx, targetClass) >= 0))
                {
                    return null;
                }

                if ((classIdsIn != null) && (Array.IndexOf(classIdsIn, targetClass) < 0))
                {
                    return null;
                }
            }

            ECQuery q = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery(schema, context, targetClass);

            DisplayClassProperties dcp = dcpl[targetClass];
            if (dcp != null)
            {
                ECQueryHelper.SelectProperties(q, dcp.Properties);
            }
            dcp.AddedRelatedClasses(q);

            // Document targets use SQueryDocuments and any other target uses SQueryFolders, each
            // filtered to the saved query instance whose id is the full node id.
            ECQueryHelper.WhereRelatedExpressions(q.WhereClause, schema, "DMSDocument" == targetClass ? "SQueryDocuments" : "SQueryFolders", RelatedInstanceDirection.Backward, "DMSSavedQuery",
                new ECInstanceIdExpression(new String[] { navNode.Key.InstanceId.ToString() }));

            c.Queries.Add(q);
            c.FieldDisplayInfos = infos;

            return c;
        }
        #endregion
    }
}
