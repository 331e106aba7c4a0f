/*
 * Turns keys, monikers and parent or child requests of a document repository into navigation tree
 * nodes. Keys of typesystem "pwgui" become static nodes built in memory: the document root, custom
 * folder roots, saved-search roots, search results and ODS roots. Bentley_DMS keys are resolved by
 * building ECQuery objects, running them through a PersistenceService fetched on first use, and
 * turning result rows into NavNodes via CreateNavNodeFromQueryResult and GetNodeForInstance. Work
 * on ODS keys and instances, folder info and subfolder enumeration is passed to the
 * IDmsNavigationProvider given to the constructor. Nodes keep their parent in extended data under
 * ECParentNode and ECParentKey, plus a DefaultKeyLocation hint, and GetParent reads these before
 * doing any lookup. Folder-to-parent keys are cached per data source location in
 * DmsUtility.CachedProjectToParentKeyMap, and the last search id is stored on the connection so a
 * search results root can be offered again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using Bentley.Collections;
using Bentley.ECSystem;
using Bentley.ECSystem.Session;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Repository;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation.Image;
using Bentley.ECSystem.Logging;
using Bentley.ECOM.PWProvider.Common;
using Bentley.ECObjects;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;


namespace Bentley.ECOM.ProjectWiseProvider
    {
    /// <summary>
    /// To support multiple DMS providers, this class is an abstract
    /// ECNavigationProvider that handles all ECKeys with typesystem "pwgui".
    /// </summary>
    public abstract class PWNavigationProvider : NavigationProvider
        {
        /// <summary>
        /// Holds the most recently constructed provider; each constructor call overwrites it, and
        /// GetSingleton returns whatever instance was stored last, or null before any construction.
        /// </summary>
        private static PWNavigationProvider sm_singleton = null;

        /// <summary>
        /// ECPlugin name of the PWProvider.
        /// </summary>
        private const string PROJECTWISE_PROVIDER_NAME = "ProjectWiseNavigationProvider";

        /// <summary>
        /// Icon, representing ODSComponent
        /// </summary>
        public const string ICON_ODS_COMPONENT = @"ODSComponent";
        /// <summary>
        /// Icon, representing the ODSComponent when it is selected
        /// </summary>
        public const string ICON_ODS_COMPONENT_SELECT = @"ODSComponent";
        /// <summary>
        /// Page size used only for the root-level container built in GetRootNodes; child containers
        /// from GetChildren use the caller's pageSize instead.
        /// </summary>
        private const int ROOTFOLDERS_PAGESIZE = 100;

        // Constant used for storing last search criteria id
        private const string LAST_SEARCH_CRITERIA = @"LastPWSearchCriteria";

        // the persistence service
        private static PersistenceService s_osServer = null;

        /// <summary>
        /// Backend used for everything that is not a plain persistence query: ODS nodes by key or
        /// instance, ODS monikers, folder info callbacks and child node enumerators for folders and
        /// ODS nodes.
        /// </summary>
        private IDmsNavigationProvider m_dmsNavigationProvider;

        /// <summary>
        /// Create a new PWNavigationProvider.
        /// </summary>
        public PWNavigationProvider(IDmsNavigationProvider dmsNavigationProvider)
            {
            m_dmsNavigationProvider = dmsNavigationProvider;
            // Publishes this instance for GetSingleton; when more than one provider is
            // constructed, the latest one is what GetSingleton hands out.
            sm_singleton = this;
            }


        /// <summary>
        /// Gets the persistence service singleton.
        /// </summary>
        /// <returns>A persistence service singleton.</returns>
        private static PersistenceService GetPersistenceService()
            {
            // The service is fetched from the factory on first use and the same instance is then
            // reused for every schema-context lookup and query in this class.
            if (null == s_osServer)
            s_osServer = PersistenceServiceFactory.GetService();
            return s_osServer;
            }


        /// <summary>
        /// Returns this navigator object, as a singleton.
        /// NOTE: this is for internal use, to initialize the static field s_singleton.
        /// </summary>
        /// <returns></returns>
        internal static PWNavigationProvider GetSingleton()
            {
            return sm_singleton;
            }



        /// <summary>
        /// Gets the navNode for an instance ECTypedKey.
        /// </summary>
        /// <param name="connection">Specified RepositoryConnection.</param>
        /// <param name="key">Specified ECTypedKey for the instance.</param>
        /// <param name="contextMap">Contextual info about what's to be included/excluded.</param>
        /// <returns>NavNode for the instance</returns>
        public override NavNode GetNodeFromKey(RepositoryConnection connection, ECTypedKey key, IExtendedParameters contextMap)
            {
            // Delegates with a null parent node, so the resulting node gets no ECParentNode and,
            // for folders, its parent key is derived from the repository or the cache instead.
            return this.GetNodeFromKey(connection, null, key, contextMap);
            }



        /// <summary>
        /// Get the TMNavNode for an instance, given the ECkey of the instance. 
        /// If the NavNode with given ECkey is not found, returns null.
        /// </summary>
        /// <param name="connection">connection to be used (not null).</param>
        /// <param name="parentNode">Specified parent NavNode for the instance (could be null).</param>
        /// <param name="key">The ECKey of the instance (not null).</param>
        /// <param name="contextMap">Contextual info about what's to be included/excluded.</param>
        /// <returns>the NavNode. (Could be null).</returns>
        public override NavNode GetNodeFromKey(
            RepositoryConnection connection,
            NavNode parentNode,
            ECTypedKey key,
            IExtendedParameters contextMap)
            {
            Logger.Instance.debug("PWNavProvider - Get Node From Key");

            // Connection and key are required; contextMap and parentNode may both be null and are
            // checked before each use below.
            if (connection == null)
                throw new ArgumentNullException("connection");
            if (key == null)
                throw new ArgumentNullException("key");

            // Light Weight
            if ((contextMap != null) &&
                (contextMap.GetValueAs<bool>("LightWeightNodes", false)))
                {
                // Light-weight mode returns a bare node made only from the key, with no query,
                // label or icon, even before the connection is checked. The LightWeightNodes flag
                // later makes GetParent walk from child to parent through GetNodeFromChildKey, and
                // the node is marked as a default key location.
                NavNode node = new NavNode(key);
                node.ExtendedDataValueSetter["LightWeightNodes"] = true;
                node.ExtendedDataValueSetter["DefaultKeyLocation"] = true;
                return node;
                }

            // A connection not served by this provider's plugin gives null rather than an
            // exception.
            if (!RepositoryHelper.IsConnectionSupported(GetECPluginIdentifier(connection.Session), connection))
                return null;

            // Keys that Utility does not recognise as belonging to this repository also resolve to
            // null.
            if (!Utility.IsProjectWiseKey(key)) return null;

            // DMSCustomFolder and DMSSearch keys may carry an empty instance id; for every other
            // class a null or empty id gives null. The inner if only runs when the class test
            // passes.
            if (key.ClassName != "DMSCustomFolder" && key.ClassName != "DMSSearch")
            if (key.InstanceId == null || key.InstanceId == "") return null;

            // If key is a new document then no need to traverse anywhere.
            if (Utility.IsNewDocumentKey(key) || Utility.IsNewFolderKey(key))
                {
                // New documents or folders that are not stored yet have nothing to look up, so a
                // bare key node flagged as a default location is returned.
                NavNode node = new NavNode(key);
                node.ExtendedDataValueSetter["DefaultKeyLocation"] = true;
                return node;
                }

            // Parent Key might be null in some cases
            ECTypedKey parentKey = null;
            // The parent key comes only from the given parent node; it stays null otherwise and
            // may be filled in later by the folder callback or derived from the query row.
            if (null != parentNode)
                parentKey = parentNode.Key;

            // "pwgui" keys name static nodes built in memory; every other typesystem takes the
            // else branch, which locates the key's schema and queries the repository.
            if (key.TypeSystem == "pwgui")
                {
                if (OdsNodeHelper.IsValidKey(key))
                    {
                    NavNode s = null;
                    // The exact id "OdsRoot" is built locally; any other ODS key is resolved by
                    // the backend, which may return null, and null is passed straight back to the
                    // caller.
                    if (key.InstanceId == "OdsRoot")
                        {
                        s = CreateOdsComponentRootNode(connection, null);
                        }
                    else
                        {
                        s = this.m_dmsNavigationProvider.GetOdsNodeByKey(connection, key, contextMap);
                        }
                    if (null != s)
                        {
                        // Parent data the backend already put on the node is never overwritten;
                        // only missing ECParentNode or ECParentKey entries are filled. With no
                        // parent, the node is flagged as a default key location instead.
                        if (null != parentKey)
                            {
                            if (!s.ExtendedData.ContainsKey("ECParentNode"))
                                s.ExtendedDataValueSetter["ECParentNode"] = parentNode;
                            if (!s.ExtendedData.ContainsKey("ECParentKey"))
                                s.ExtendedDataValueSetter["ECParentKey"] = parentKey;
                            }
                        else
                            {
                            s.ExtendedDataValueSetter["DefaultKeyLocation"] = true;
                            }
                        }
                    return s;
                    }
                else
                    {
                    // Other pwgui keys, such as the folder root, custom folder roots, saved-search
                    // nodes and searches, become static nodes. CreateStaticNavNode returns a node
                    // for any non-null key, so the flag assignment always has a target.
                    NavNode staticRoot = CreateStaticNavNode(key, connection);
                    staticRoot.ExtendedDataValueSetter["DefaultKeyLocation"] = true;
                    return staticRoot;
                    }

                }
            else
                {
                // The schema is located at version 1.0 with LatestCompatible matching in the
                // connection's schema context; it is used to build the query and to name parent
                // keys.
                object schemaContext = GetPersistenceService().GetSchemaContext(connection);
                IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema(key.SchemaName, 1, 0, SchemaMatchType.LatestCompatible, null, schemaContext);

                // DMSFolder keys normally skip the generic query and ask the backend for folder
                // info. A NonContainerNodesExclude entry in the context forces the query path
                // below, which also selects DocumentCount through AddFolderProperties.
                if (key.SchemaName == "Bentley_DMS" && key.ClassName == "DMSFolder")
                    {
                    bool doLegacyQuery = false;
                    // This is out of band communication that we need to do queries for sub folders...
                    if (contextMap != null && contextMap.ContainsKey("NonContainerNodesExclude"))
                        {
                        doLegacyQuery = true;
                        }
                    if (!doLegacyQuery)
                        {
                        // Folder instance ids are parsed as integers here, so a non-numeric id
                        // makes int.Parse throw before any backend call.
                        int instanceId = int.Parse(key.InstanceId);
                        NavNode folderNode = null;
                        // GetFolderInfo reports the folder through the callback; if the callback
                        // never runs, folderNode stays null and null is returned. The callback
                        // builds the node with CreateFolderNavNode and then sets parent data,
                        // label and description.
                        this.m_dmsNavigationProvider.GetFolderInfo(connection, key, contextMap, instanceId,
                            delegate(int proNo, int parentNo, bool isRichProject, bool hasChildren, string name, string description)
                            {
                                // A parent key taken from parentNode wins; the callback derives
                                // one only when the caller gave none. A parentNo of 0 maps to the
                                // static root pwgui/DMSFolder/-1, and for example parentNo 42
                                // gives a Bentley_DMS DMSFolder key with id "42".
                                if (parentKey == null)
                                    {
                                    if (parentNo == 0 )
                                        parentKey = new ECTypedKey("pwgui", "DMSFolder", "-1");
                                    else
                                        parentKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey(key.SchemaName, "DMSFolder", parentNo.ToString());
                                    }
                                folderNode = PWNavigationProvider.CreateFolderNavNode(schema, proNo.ToString(), isRichProject, hasChildren);
                                PWNavigationProvider.SetCommonNavNodeProperties(folderNode, connection, parentNode, parentKey, name, description);
                                });
                        if (null != folderNode)
                            {
                            // The location hint is applied only to a node the callback actually
                            // built; with a null parentNode it marks the folder as a default key
                            // location.
                            PWNavigationProvider.SupplyLocationHint(folderNode, parentNode);
                            }
                        return folderNode;
                        }
                    }


                // Hit the database
                ECQuery query = QueryHelper.CreateQuery(schema, new string[] { key.ClassName });
                // Each known Bentley_DMS class selects just the properties GetNodeForInstance
                // reads for icons, labels and child flags, and filters on the single instance id
                // from the key.
                if (key.SchemaName == "Bentley_DMS" && key.ClassName == "DMSFolder")
                    {
                    AddFolderProperties(query, contextMap);
                    ECQueryHelper.WhereExpressions(query,
                        new ECInstanceIdExpression(new string[] { key.InstanceId } ));
                    }
                else if (key.SchemaName == "Bentley_DMS" && key.ClassName == "DMSDocument")
                    {
                    // Documents also need the related DMSApplication instance through
                    // DocumentApplication, because GetNodeForInstance folds that application's id
                    // into the icon key.
                    QueryHelper.SelectProperties(query,
                        "DocGuid", "Name", "Description"
                        , "IsRefMaster", "IsSateliteMaster", "IsRedlineMaster"
                        , "ProjGuid", "SetType", "ItemType"
                        , "FileName" );
                    ECQueryHelper.WhereExpressions(query,
                        new ECInstanceIdExpression(new string[] { key.InstanceId } ));
                    QueryHelper.SelectRelatedProperties(query,
                        "DocumentApplication", RelatedInstanceDirection.Forward,
                        "DMSApplication");
                    }
                else if (key.SchemaName == "Bentley_DMS" && key.ClassName == "DMSSavedQuery")
                    {
                    QueryHelper.SelectProperties(query,
                        "Name", "Description", "HasSubItems"
                        , "HasCriteria", "IsGlobal", "ProjectID");
                    ECQueryHelper.WhereExpressions(query,
                        new ECInstanceIdExpression(new string[] { key.InstanceId } ));
                    }
                else if (key.SchemaName == "Bentley_DMS" && key.ClassName == "DMSCustomFolder")
                    {
                    QueryHelper.SelectProperties(query,
                        "FolderID", "Name", "Description"
                        , "HasSubFolders", "HasItems", "IsGlobal");
                    ECQueryHelper.WhereExpressions(query,
                        new ECInstanceIdExpression(new string[] { key.InstanceId } ));
                    }
                else if (key.SchemaName == "Bentley_DMS" && key.ClassName == "DMSCustomLink")
                    {
                    QueryHelper.SelectProperties(query,
                        "URL", "Name");
                    ECQueryHelper.WhereExpressions(query,
                        new ECInstanceIdExpression(new string[] { key.InstanceId }));
                    }
                else
                    {
                    // Other classes select all properties; GetNodeForInstance only builds nodes
                    // for the Bentley_DMS classes it has branches for and for the dynamic ODS
                    // schema, and returns null for the rest.
                    query.SelectClause.SelectAllProperties = true;
                    query.WhereClause.Add(new ECInstanceIdExpression(new string[] { key.InstanceId }));
                    }

                // Only the first row of the results is turned into a node.
                QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, -1);
                // The using block disposes the results on both returns, including the early return
                // when nothing matched.
                using (results)
                    {
                    // No query results, bail
                    if ((null == results) || (results.Count == 0))
                        {
                        return null;
                        }

                    // Got Results, Add the Node to NodeEnumerator
                    NavNode returnNode = this.CreateNavNodeFromQueryResult(connection, results[0], contextMap, schema, parentKey);
                    // As in the ODS branch, parent data the node already carries is kept and only
                    // missing entries are filled from the caller's parent.
                    if ((null != returnNode) && (null != parentNode))
                        {
                        if (!returnNode.ExtendedData.ContainsKey("ECParentNode"))
                            returnNode.ExtendedDataValueSetter["ECParentNode"] = parentNode;
                        if (!returnNode.ExtendedData.ContainsKey("ECParentKey"))
                            returnNode.ExtendedDataValueSetter["ECParentKey"] = parentKey;
                        }
                    // With no parentNode the node becomes a default key location; with a parent,
                    // the hint depends on the parent's own DefaultKeyLocation flag and the classes
                    // involved.
                    SupplyLocationHint(returnNode, parentNode);

                    return returnNode;
                    }
                }
            }

        /// <summary>
        /// Finds the parent of the node named by childKey without being given that node; GetParent
        /// uses it for light-weight nodes. Folders and documents reach their parent through a
        /// related-instance query or, in light-weight mode, through the cache or the document id.
        /// Other keys are first resolved to a full node, and that node's parent is then found
        /// through GetParent.
        /// </summary>
        private NavNode GetNodeFromChildKey(
            RepositoryConnection connection,
            ECTypedKey childKey,
            IExtendedParameters contextMap)
            {
            Logger.Instance.debug("PWNavProvider - Get Node From Child Key");

            if (connection == null)
                throw new ArgumentNullException("connection");
            if (childKey == null)
                throw new ArgumentNullException("childKey");

            // Only DMSCustomFolder keys may have an empty id here; unlike GetNodeFromKey, a
            // DMSSearch key with an empty id gives null.
            if (childKey.ClassName != "DMSCustomFolder")
                if (childKey.InstanceId == null || childKey.InstanceId == "") return null;

            // If key is a new document/folder then no need to traverse anywhere.
            if (Utility.IsNewDocumentKey(childKey) || Utility.IsNewFolderKey(childKey))
                return null;


            // For pwgui keys the child node is rebuilt first, and the parent then comes from the
            // parent data that node carries.
            if (childKey.TypeSystem == "pwgui")
                {
                NavNode node = null;

                if (OdsNodeHelper.IsValidKey(childKey))
                    {
                    if (childKey.InstanceId == "OdsRoot")
                        {
                        node = CreateOdsComponentRootNode(connection, null);
                        }
                    else
                        {
                        // LightWeightNodes is removed from a copy of the context, so the backend
                        // does not return a bare node; the caller's map is left unchanged.
                        IExtendedParameters newcontextMap = null;
                        if (contextMap != null)
                            {
                            newcontextMap = ExtendedParameters.Create();
                            foreach (KeyValuePair<string, object> pair in contextMap)
                                {
                                if (pair.Key != "LightWeightNodes")
                                    newcontextMap.Add(pair);
                                }
                            }
                        node = this.m_dmsNavigationProvider.GetOdsNodeByKey(connection, childKey, newcontextMap);
                        }
                    }
                else
                    {
                    // Static nodes carry an ECParentKey when CreateStaticNavNode sets one, for
                    // example global and personal saved-search lists, and GetParent resolves that
                    // key.
                    node = CreateStaticNavNode(childKey, connection);
                    }

                if (null == node) return null;
                // GetParent receives the caller's original context, not the copy without
                // LightWeightNodes.
                return GetParent(connection, node, contextMap);
                }
            else
                {
                object schemaContext = GetPersistenceService().GetSchemaContext(connection);
                IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema(childKey.SchemaName, 1, 0, SchemaMatchType.LatestCompatible, null, schemaContext);

                ECQuery query = null;
                // The single-id filter is shared by the folder and document branches, which match
                // it on the child side of the relationship.
                ECInstanceIdExpression ecqinstidexpr = new ECInstanceIdExpression(new string[] { childKey.InstanceId });

                // If child node is a sub-folder, return parent immediately.
                if (childKey.SchemaName == "Bentley_DMS" && childKey.ClassName == "DMSFolder")
                    {
                    // Use from-child-to-parent approach only when light-weight off
                    if ((contextMap != null) && contextMap.GetValueAs<bool>("LightWeightNodes", false))
                        {
                        // In light-weight mode, a cached parent key for this folder id and data
                        // source location answers without a query. A cached null entry gives null,
                        // and a found key gives a bare light-weight parent node.
                        int folderInstanceId = int.Parse(childKey.InstanceId);
                        ECTypedKey cachedParentKey;
                        if (DmsUtility.CachedProjectToParentKeyMap.TryGetValue(folderInstanceId, connection.RepositoryIdentifier.Location, out cachedParentKey))
                            {
                            // cached!!
                            if (cachedParentKey == null) return null;
                            NavNode parent = new NavNode(cachedParentKey);
                            parent.ExtendedDataValueSetter["LightWeightNodes"] = true;
                            return parent;
                            }
                        }
                    // Go to related parent
                    query = QueryHelper.CreateQuery(schema, new string[] { "DMSFolder" });
                    this.AddFolderProperties(query, contextMap);
                    // FolderParent is followed backward from the child folder to find its
                    // containing DMSFolder, which is queried with the usual folder properties.
                    ECQueryHelper.WhereRelatedExpressions(query.WhereClause, schema, 
                        schemaContext, "FolderParent", 
                        RelatedInstanceDirection.Backward, 
                        childKey.ClassName, ecqinstidexpr);
                    }
                else if (childKey.SchemaName == "Bentley_DMS" && childKey.ClassName == "DMSDocument")
                    {
                    // Use from-child-to-parent approach only when light-weight off
                    if ((contextMap != null) && contextMap.GetValueAs<bool>("LightWeightNodes", false))
                        {
                        // Light-weight documents get their parent folder id directly from the
                        // document's instance id through DmsUtilities.GetDocumentParentInstanceId,
                        // with no query, and the parent is returned as a bare light-weight node.
                        ECTypedKey parentKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey(schema.Name, "DMSFolder", DmsUtilities.GetDocumentParentInstanceId(childKey.InstanceId));
                        NavNode parent = new NavNode(parentKey);
                        parent.ExtendedDataValueSetter["LightWeightNodes"] = true;
                        return parent;
                        }
                    query = QueryHelper.CreateQuery(schema, new string[] { "DMSFolder" });
                    this.AddFolderProperties(query, contextMap);
                    // DocumentParent is followed backward from the document to its folder.
                    ECQueryHelper.WhereRelatedExpressions(query.WhereClause, schema,
                        schemaContext, "DocumentParent", 
                        RelatedInstanceDirection.Backward,
                        childKey.ClassName, ecqinstidexpr);
                    }
                else
                    {
                    // Hit the database
                    IExtendedParameters newcontextMap = null;
                    // Other classes are fully resolved first. LightWeightNodes is removed because
                    // GetNodeFromKey would otherwise return a bare light-weight node, and
                    // GetParent would send that node straight back here.
                    if (contextMap != null)
                        {
                        newcontextMap = ExtendedParameters.Create();
                        foreach (KeyValuePair<string, object> pair in contextMap)
                            {
                            if (pair.Key != "LightWeightNodes")
                                newcontextMap.Add(pair);
                            }
                        }
                    NavNode node = this.GetNodeFromKey(connection, null, childKey, newcontextMap);
                    if (null == node) return null;
                    return GetParent(connection, node, newcontextMap);
                    }

                QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, -1);
                using (results)
                    {
                    NavNode node = null;

                    // No query results, bail
                    if ((null == results) || (results.Count == 0))
                        {
                        // Most probable reason of the query returning null is failure of a any
                        // call to locate an object using its instanceId (no real object found).
                        // To handle this case, we return the DMSFolder of instanceId -1,
                        // otherwise navigator will do a recursive call to retrieve parent key of this child node
                        if (childKey.SchemaName == "Bentley_DMS"
                        && childKey.ClassName == "DMSFolder")
                            {
                            node = new NavNode("pwgui", "DMSFolder", "-1");
                            }
                        else
                            {
                            return null;
                            }
                        }
                    else
                        {
                        // No parent key is passed, so the parent folder's own parent is derived
                        // from its row or the cache in turn.
                        node = this.CreateNavNodeFromQueryResult(connection, results[0], contextMap, schema, null);
                        }

                    if (childKey.SchemaName == "Bentley_DMS"
                    && childKey.ClassName == "DMSFolder")
                        {
                        // Every folder lookup that reaches this point stores the parent key it
                        // found, including the root fallback. A later light-weight lookup of the
                        // same folder and data source is then answered from the cache above.
                        int folderInstanceId = int.Parse(childKey.InstanceId);
                        DmsUtility.CachedProjectToParentKeyMap.Add(folderInstanceId, connection.RepositoryIdentifier.Location, null == node ? null : node.Key);
                        }

                    return node;
                    }
                }
            }




        /// <summary>
        /// Get the NavNode for an instance, given an ECMoniker of the instance. 
        /// If the NavNode with given ECkey is not found, returns null.
        /// </summary>
        /// <param name="connection">connection to be used (not null).</param>
        /// <param name="moniker">an ECMoniker for the instance (not null).</param>
        /// <param name="contextMap">Contextual info about what's to be included/excluded.</param>
        /// <returns>the corresponding NavNode. (Could be null).</returns>
        public override NavNode GetNodeByMoniker(RepositoryConnection connection, string moniker, IExtendedParameters contextMap)
            {
            Logger.Instance.debug("PWNavProvider - GetNodeByMoniker");

            if (connection == null)
                throw new ArgumentNullException("connection");
            if (moniker == null)
                throw new ArgumentNullException("moniker");

            if (!RepositoryHelper.IsConnectionSupported(GetECPluginIdentifier(connection.Session), connection))
                return null;

            // A moniker is resolved in two steps. The DMSMoniker row whose URI equals the moniker
            // supplies an object type and ids, and a second query for that type fetches the real
            // instance.
            object schemaContext = GetPersistenceService().GetSchemaContext(connection);
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.LatestCompatible, null, schemaContext);

            ECQuery query = QueryHelper.CreateQuery(schema, schemaContext, new string[] { "DMSMoniker" });
            QueryHelper.SelectProperties(query, new string[] { "ObjectID", 
                                                        "ObjectID1", 
                                                        "ObjectID2", 
                                                        "ObjectGuid", 
                                                        "ObjectType"} );
            QueryHelper.WherePropertyExpressions(query,
                "URI",
                RelationalOperator.EQ, moniker);

            NavNode navNode = null;

            // When no moniker row matches, navNode stays null and null is returned.
            QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, -1);

            if ((null != results) && results.Count > 0)
                {
                IECInstance firstInstance = results[0];
                // Only the first moniker row is used; it is kept as firstInstance and its values
                // are read after the results object is disposed.
                results.Dispose();
                // A moniker row with a null ObjectType resolves to null.
                if (firstInstance["ObjectType"].IsNull)
                    return null;

                string objectType = firstInstance["ObjectType"].StringValue;

                // retrieving Objects based on Object Type
                if (objectType == "DMSDocument" )
                    {
                    // Document
                    query = QueryHelper.CreateQuery(schema, schemaContext, new string[] { "DMSDocument" });
                    // Documents are matched by DocGuid against the moniker's ObjectGuid, and only
                    // Description and Name are selected for the node.
                    QueryHelper.WherePropertyExpressions(query, "DocGuid",
                        RelationalOperator.EQ,
                        firstInstance["ObjectGuid"].StringValue);
                    QueryHelper.SelectProperties(query, "Description", "Name");
                    results = GetPersistenceService().ExecuteQuery(connection, query, -1);

                    }
                else if (objectType == "DMSFolder" )
                    {
                    // A folder ObjectGuid equal to Guid.Empty formatted with "D" is answered with
                    // the static root folder node, without a second query.
                    if (firstInstance["ObjectGuid"].StringValue == Guid.Empty.ToString("D"))
                        {
                        // Root folder
                        return new NavNode("pwgui", "DMSFolder", "-1");
                        }
                    else
                        {
                        // Folder, 
                        query = QueryHelper.CreateQuery(schema, schemaContext, new string[] { "DMSFolder" });
                        // Other folders are matched by their Guid property and selected with the
                        // usual folder properties.
                        QueryHelper.WherePropertyExpressions(query, "Guid",
                            RelationalOperator.EQ,
                            firstInstance["ObjectGuid"].StringValue);
                        this.AddFolderProperties(query, contextMap);
                        results = GetPersistenceService().ExecuteQuery(connection, query, -1);
                        }
                    }
                else if (objectType == "DMSSavedQuery")
                    {
                    // A saved query with an ObjectID is fetched by that instance id. A null
                    // ObjectID becomes -1, and the moniker then names one of the static
                    // saved-search nodes, chosen from ObjectID1 and ObjectID2.
                    int instanceId = firstInstance["ObjectID"].IsNull ? -1 : firstInstance["ObjectID"].IntValue;
                    if (-1 == instanceId)
                        {
                        int id1 = firstInstance["ObjectID1"].IsNull ? 0 :  firstInstance["ObjectID1"].IntValue;
                        int id2 = firstInstance["ObjectID2"].IsNull ? -1 : firstInstance["ObjectID2"].IntValue;
                        if (-1 == id2)
                        {
                            return new NavNode("pwgui", "DMSSavedQuery", string.Format("{0}://{1}", "DMSSavedQueryRoot", id1));
                        }
                        else if (0 == id2)
                        {
                            return new NavNode("pwgui", "DMSSavedQuery", string.Format("{0}://{1}", "G", id1));
                        }
                        else
                        {
                            return new NavNode("pwgui", "DMSSavedQuery", string.Format("{0}://{1}", "P", id1));
                        }
                    }

                    query = QueryHelper.CreateQuery(schema, schemaContext, new string[] { "DMSSavedQuery" });
                    QueryHelper.SelectProperties(query, schemaContext, "HasSubItems", "Name"
                            , "HasCriteria", "IsGlobal", "Description"
                            , "ProjectID");
                    ECQueryHelper.WhereExpressions(query, new ECInstanceIdExpression(new string[] { instanceId.ToString() }));
                    results = GetPersistenceService().ExecuteQuery(connection, query, -1);
                    }
                if (results != null)
                    {
                        if (results.Count > 0)
                        {
                            IECInstance instance = results[0];
                            results.Dispose();
                            // The node is built from the first row of the second query with no
                            // parent key, so its parent is derived from the row's class, for
                            // example from ProjectID and IsGlobal for a saved query.
                            navNode = this.CreateNavNodeFromQueryResult(connection, instance, contextMap, schema, null);
                        }
                        else
                        {
                            results.Dispose();
                        }
                    }
                }
            return navNode;
            }


        /// <summary>
        /// Get the moniker of the NavNode, which may be later used to get a NavNode 
        /// by GetNodeByMoniker call. Moniker is supported to full extent for this provider.
        /// </summary>
        /// <param name="connection">connection to be used (not null).</param>
        /// <param name="navNode">NavNode, to be converted into moniker (not null).</param>
        /// <param name="contextMap">Contextual info, passed on for component nodes.</param>
        /// <returns>resulting moniker. (could be null).</returns>
        public override string GetMonikerByNode(RepositoryConnection connection, NavNode navNode, IExtendedParameters contextMap)
            {
            Logger.Instance.debug("PWNavProvider - GetMonikerByNode");

            if (connection == null)
                throw new ArgumentNullException("connection");
            if (navNode == null)
                throw new ArgumentNullException("navNode");

            // Keys not recognised as belonging to this repository have no moniker and give null
            // before any connection check.
            if (!Utility.IsProjectWiseKey(navNode.Key)) return null;

            if (!RepositoryHelper.IsConnectionSupported(GetECPluginIdentifier(connection.Session), connection))
                return null;

            object schemaContext = GetPersistenceService().GetSchemaContext(connection);
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.LatestCompatible, null, schemaContext);

            // The moniker is read back as the URI of the DMSMoniker row related to the node's
            // instance.
            ECQuery query = QueryHelper.CreateQuery(schema, schemaContext, new string[] { "DMSMoniker" });
            QueryHelper.SelectProperties(query, "URI");

            string navClassName = null;
            string navNodeClassName = null;

            // Folders, documents and saved queries each have their own moniker relationship class.
            // ODS keys are passed to the backend, and every other class gives null.
            if ( navNode.Key.ClassName == "DMSFolder" )
            {
                // Folder
                navClassName = "MonikerFolder";
                navNodeClassName = "DMSFolder";
            }
            else if ( navNode.Key.ClassName == "DMSDocument" )
            {
                // Document
                navClassName = "MonikerDocument";
                navNodeClassName = "DMSDocument";
            }
            else if ( navNode.Key.ClassName == "DMSSavedQuery")
            {
                // Saved Query
                navClassName = "MonikerSavedQuery";
                navNodeClassName = "DMSSavedQuery";
            }
            else
            {
                if (OdsNodeHelper.IsValidKey(navNode.Key))
                    return this.m_dmsNavigationProvider.GetOdsMonikerByNode(connection, navNode, contextMap);
                return null;
            }

            // The relationship is followed forward with the node's class as the related class,
            // filtered by the node's instance id.
            ECQueryHelper.WhereRelatedExpressions(query.WhereClause,
                schema, schemaContext, navClassName,
                RelatedInstanceDirection.Forward, navNodeClassName,
                new ECInstanceIdExpression(new string[] { navNode.Key.InstanceId }) );

            string returnVal = null;

            QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, -1);
            // Without a matching moniker row the method returns null; otherwise the first row's
            // URI is returned.
            if ((null != results) && (results.Count > 0))
                {
                IECInstance instance = results[0];
                returnVal = instance.GetAsString("URI");
                // Dispose!!
                results.Dispose();
                }

            return returnVal;
        }




        /// <summary>
        /// Give the first page of root-level enumerator.
        /// If the connection is not supported, will return null.
        /// </summary>
        /// <param name="connection">Connection to use (must not be null).</param>
        /// <param name="contextMap">Contextual info about what's to be included/excluded?</param>
        /// <returns>NavNodeEnumerator - An instance of NavNodeEnumerator object.</returns>
        public override PageableContainer<NavNode> GetRootNodes(RepositoryConnection connection, IExtendedParameters contextMap)
        {
            if (connection == null)
                throw new ArgumentNullException("connection");

            if (!RepositoryHelper.IsConnectionSupported(GetECPluginIdentifier(connection.Session), connection))
                return null;

            System.Collections.Generic.List<NavNode> nodeContainer = new System.Collections.Generic.List<NavNode>();

            // If Dynamic Paths are In Use the Client Will Specify this
            string[] rootPaths = contextMap == null ? null : contextMap.GetValueAs<string[]>("RootPath", null);
            // Optionall include / exclude Class Ids
            // For HyperLink Provider exclude ODSComponent 
            string[] includeClassIds = null;
            // The optional include and exclude lists filter the static roots by class id through
            // ShouldIncludeClass. For example, an exclude list naming ODSClass hides the ODS root.
            string[] excludeClassIds = null;
            if (contextMap != null)
                {
                includeClassIds = contextMap.GetValueAs<string[]>("ObjectClassInclude", null);
                excludeClassIds = contextMap.GetValueAs<string[]>("ObjectClassExclude", null);
                }

            // eval records whether any non-null root path was handled; the full set of default
            // static roots is added only when none was.
            bool eval = false;
            // Do for Paths ONLY if we are NOT using Static Roots (from .ini -OR- REG)
            if (rootPaths != null)
            {
                try
                {

                    // For each path, CreateStaticRootNodes adds the static root the path names,
                    // plus the last search results node when DMSSearch passes the filters.
                    // CreateDynamicRootNode then adds the folder the path points at, if any.
                    foreach (string path in rootPaths)
                    {
                        if (path != null)
                        {
                            // Create Static Root Nodes
                            CreateStaticRootNodes(connection, ref nodeContainer, path, includeClassIds, excludeClassIds);

                            // Get the Node from the NavNode
                            NavNode dynamicRootNode = CreateDynamicRootNode(connection, path, contextMap);
                            if (null != dynamicRootNode)
                            {
                                // The dynamic folder is added after that path's static roots, so
                                // node order follows the order of the paths.
                                nodeContainer.Add(dynamicRootNode); // We have got the root folder
                            }
                            eval = true;
                            
                        }
                    }
                    
                }
                catch (System.Exception e)
                {
                    // An exception ends the loop for the remaining paths. It is written to the
                    // console and logged, and nodes added before the failure are kept; if no path
                    // had been handled yet, the default roots are used below.
                    Console.WriteLine(e.ToString());
                    LoggerManager.LogErrorAndAssert(Logger.Instance, e);
                }
            }

            // If We didn't Specify a Dynamic Path
            if (!eval)
            {
                // With no usable path, all default static roots are offered, still subject to user
                // and data source settings and to the class filters.
                CreateStaticRootNodes(connection, ref nodeContainer, null, includeClassIds, excludeClassIds);
            }
            // The list is wrapped as a forward-only pageable container with ROOTFOLDERS_PAGESIZE
            // entries per page.
            return new PageableContainer<NavNode>(connection, nodeContainer.Count, ROOTFOLDERS_PAGESIZE, new ForwardCursorDataSupplier<NavNode>(nodeContainer));
        }

        /// <summary>
        /// Finds the folder that a root path points at, or null. The path's first segment must be
        /// DMSFolder; the rest is matched against the folder NamePath, or DescPath when
        /// descriptions are shown.
        /// </summary>
        private NavNode CreateDynamicRootNode(RepositoryConnection connection, string rootPath, IExtendedParameters contextMap)
            {
            // We are Connected, Define the Schemas and Create the QUERY
            object schemaContext = GetPersistenceService().GetSchemaContext(connection);
            // Here the schema must match version 1.0 exactly, unlike the LatestCompatible lookups
            // in the key methods.
            IECSchema staticSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, schemaContext);
            ECQuery query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSFolder" });
            
            AddFolderProperties(query, contextMap);

            string rootNode = null;
            // The search for a backslash starts at index 1, so a leading backslash is skipped. For
            // example, in \DMSFolder\Projects\A the next backslash is at index 10, so rootNode is
            // \DMSFolder before trimming.
            if (rootPath.IndexOf("\\", 1) > 0)
                rootNode = rootPath.Substring(0, rootPath.IndexOf("\\", 1));
            else
                rootNode = rootPath;

            // Check if Root String contains \ in it then remove it form the string.
            if (rootNode.StartsWith("\\"))
                rootNode = rootNode.Remove(0, 1);

            // For that example the folder path is Projects\A. A path with no backslash after index
            // 0 makes IndexOf return -1, so the whole path is used.
            string rootFolderNodePath = rootPath.Substring(rootPath.IndexOf("\\", 1)+1);

            // Any other first segment gives null. This includes the static root names such as
            // Bentley.ECOM.ProjectWiseProvider.DMSFolder, which contain no backslash and so never
            // equal DMSFolder.
            if ("DMSFolder" == rootNode)
            {
                bool descEnable = false;
                // Without user settings, folders are matched by NamePath.
                UserSettings userSettings = UserSettings.GetInstance(connection);
                if (null != userSettings)
                {
                    descEnable = userSettings.ShowDisplayDescription;
                }
                Expression expr=null;
                if (descEnable)
                {
                    expr = new Expression(RelationalOperator.EQ, "DescPath", rootFolderNodePath);
                }
                else
                {
                    expr =new Expression(RelationalOperator.EQ, "NamePath", rootFolderNodePath);
                }
                ECQueryHelper.WhereExpressions(query, expr);

                // At most one result is requested, and it becomes the node with no parent key, so
                // its parent is derived from the row.
                QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, 1);
                using (results)
                {
                    // No query results, bail
                    if ((null == results) || (results.Count == 0)) { return null; }
                    return this.CreateNavNodeFromQueryResult(connection, results[0], contextMap, staticSchema, null);
                }
            }


            return null;
            }


        
        /// <summary>
        /// Get the children of an instance, using the NavNode of this instance.
        /// If the connection is not supported, will return null.
        /// </summary>
        /// <param name="connection">connection to the repository (not null).</param>
        /// <param name="ecNavNode">NavNode (not null).</param>
        /// <param name="pageSize">pagesize.</param>
        /// <param name="contextMap">Contextual info about what's to be included/excluded.</param>
        /// <returns>enumerator of NavNodes with children instances. (Could be null).</returns>
        public override PageableContainer<NavNode> GetChildren(RepositoryConnection connection, NavNode ecNavNode, int pageSize, IExtendedParameters contextMap)
            {
            Logger.Instance.trace("PWNavProvider - GetChildNodeEnum - Enter");
            if (connection == null)
                throw new ArgumentNullException("connection");
            if (ecNavNode == null)
                throw new ArgumentNullException("ecNavNode");

            // Children are only listed for keys recognised as belonging to this repository; others
            // give null.
            if (!Utility.IsProjectWiseKey(ecNavNode.Key)) return null;

            if (!RepositoryHelper.IsConnectionSupported(GetECPluginIdentifier(connection.Session), connection))
                return null;

            // Just to retain compat for now.
            DatasourceSettings userSettings = DatasourceSettings.GetInstance(connection);

            System.Collections.Generic.List<NavNode> nodeContainer = new System.Collections.Generic.List<NavNode>();
            if (null == ecNavNode)
                {
                return GetRootNodes( connection, contextMap );
                }
            else if (ecNavNode.Key.ClassName == "DMSFolder")
                {
                Logger.Instance.debug("PWNavProvider - GetChildNodeEnum - GetDMSFolderChildNodes");
                // Folders, the static root -1 included, are expanded by GetDMSFolderChildNodes.
                nodeContainer = GetDMSFolderChildNodes(connection, ecNavNode, pageSize, contextMap);
                }
            else if (ecNavNode.Key.ClassName == "DMSCustomFolder")
                {
                // The custom folder root -1 expands into the global G:-1 and personal P:-1 roots.
                // The global one is shown when there are no user settings or when
                // SeeGlobalCustomFolders is on.
                if (ecNavNode.Key.InstanceId == "-1")
                    {
                    UserSettings settings = UserSettings.GetInstance(connection);
                    // settings will be default to TRUE if un-updated (as designed)

                    // first add a root node of type root
                    if (settings == null || settings.SeeGlobalCustomFolders)
                        {
	                    NavNode global = CreateStaticNavNode(new ECTypedKey("pwgui", 
                            "DMSCustomFolder",
                            "G:-1") , connection);
                        nodeContainer.Add(global);
                        }

	                NavNode non_global = CreateStaticNavNode(new ECTypedKey("pwgui", 
                        "DMSCustomFolder",
                        "P:-1") , connection);
	                nodeContainer.Add(non_global);
                    }
                else
                    {
                    Logger.Instance.debug("PWNavProvider - GetChildNodeEnum - GetDMSCustomFolderChildNodes");
                    nodeContainer = GetDMSCustomFolderChildNodes(connection, ecNavNode, pageSize, contextMap);
                    }
                }
            else if (ecNavNode.Key.ClassName == "DMSSavedQuery")
                {
                Logger.Instance.debug("PWNavProvider - GetChildNodeEnum - SavedQuery");
                string instance = ecNavNode.Key.InstanceId;
                int index = instance.IndexOf("://");
                if(index>0) 
                    instance = instance.Substring(0, index); 
                if (instance == "DMSSavedQueryRoot") 
                    {
                    // A saved-search root expands into its global and personal list nodes.
                    nodeContainer = CreateSavedSearchStaticRootNodes(ecNavNode, connection);
                    }
                else if (instance == "-1" || instance == "G" || instance == "P")
                    { 
                    // The global, personal or -1 list nodes expand into the top-level saved
                    // queries.
                    nodeContainer = GetSavedSearchRootNodes(connection, ecNavNode, contextMap);
                    } 
                else 
                    { 
                    // A real saved query id expands into its sub-items through the SQueryParent
                    // relationship.
                    nodeContainer = GetSavedSearchChildNodes(connection, ecNavNode, pageSize, contextMap);
                    }

                }
            else if (OdsNodeHelper.IsValidKey(ecNavNode.Key))
                {
                Logger.Instance.debug("PWNavProvider - GetChildNodeEnum - ODSComponents");

                // ODS keys are expanded by an enumerator from the backend, which receives this
                // provider as well as the page size.
                IChildNodeEnumerator folderEnumerator = this.m_dmsNavigationProvider.GetChildNodeEnumerator(connection, ecNavNode, contextMap);
                nodeContainer = folderEnumerator.GetODSNodeChildNodes(pageSize, this);
                }

            Logger.Instance.trace("PWNavProvider - GetChildNodeEnum - Returning ENUM");
            // Each child without a parent node gets the expanded node, so a later GetParent on it
            // returns at once. A key of any other class leaves the list empty, giving an empty
            // container.
            foreach(NavNode node in nodeContainer)
                {
                if (!node.ExtendedData.ContainsKey("ECParentNode"))
                    node.ExtendedDataValueSetter["ECParentNode"] = ecNavNode;
                }
            return new PageableContainer<NavNode>(connection, nodeContainer.Count,
                pageSize, new ForwardCursorDataSupplier<NavNode>(nodeContainer));
            }



        /// <summary>
        /// Gets the parent of a NavNode object.
        /// </summary>
        /// <param name="connection">Specified RepositoryConnection.</param>
        /// <param name="ecNavNode">Specified NavNode.</param>
        /// <param name="contextData">Context info for what's to be included/excluded.</param>
        /// <returns>NavNode which holds the parent.</returns>
        public override NavNode GetParent(
            RepositoryConnection connection,
            NavNode ecNavNode,
            IExtendedParameters contextData)
        {
            Logger.Instance.trace("PWNavProvider - GetParent - Enter");
            if (connection == null)
                throw new ArgumentNullException("connection");
            if (ecNavNode == null)
                throw new ArgumentNullException("ecNavNode");

            // Parent lookup is limited to keys recognised as belonging to this repository and to
            // connections this provider supports; otherwise it gives null.
            if (!Utility.IsProjectWiseKey(ecNavNode.Key)) return null;

            if (!RepositoryHelper.IsConnectionSupported(GetECPluginIdentifier(connection.Session), connection))
                return null;

            //--
            // For Root Handling and Performance reasons, see if one of the dynamic
            // paths is the ECNavNode itself.
            //
            // If this can be determined, quit the function before going
            // down the path of looking for the parent through the database.
            //
            string[] rootPaths = contextData == null ? null : contextData.GetValueAs<string[]>("RootPath", null);
            // When RootPath is present, each path's folder key is computed once and stored back in
            // the caller's context under RootPathNodeKeys, so later calls with the same context
            // reuse it. A node whose key equals one of these keys gets a null parent, so the root
            // path acts as the top of the tree.
            if (rootPaths != null) 
                {
                // Use RootPathNodeKeys to cache the computed keys from root paths,
                // so the root path doesn't get called for each "GetParent" call
                System.Collections.Generic.Dictionary<string, ECTypedKey> mappedRootPathNodeKeys;
                if (contextData.ContainsKey("RootPathNodeKeys"))
                    {
                    // The stored value has to be the dictionary created below; any other type
                    // stored under that name makes this cast throw.
                    mappedRootPathNodeKeys = (System.Collections.Generic.Dictionary<string, ECTypedKey>)contextData["RootPathNodeKeys"];
                    }
                else
                    {
                    mappedRootPathNodeKeys = new System.Collections.Generic.Dictionary<string, ECTypedKey>(rootPaths.Length);
                    contextData.Add("RootPathNodeKeys", mappedRootPathNodeKeys);
                    }

                foreach (string path in rootPaths)
                    {
                    // A path that resolves to no folder is not stored, so it is queried again on
                    // every call.
                    if (!mappedRootPathNodeKeys.ContainsKey(path))
                        {
                        NavNode dynamicRootNode = CreateDynamicRootNode(connection, path, contextData);
                        if (null != dynamicRootNode)
                            mappedRootPathNodeKeys[path] = dynamicRootNode.Key;
                        }
                    }
                foreach (ECTypedKey pathKey in mappedRootPathNodeKeys.Values)
                    {
                    if (pathKey.Equals(ecNavNode.Key))
                        return null;
                    }
                }
            //
            // -----

            // Is the parent precalculated?
            NavNode potentialParent = ecNavNode.ExtendedData.GetValueAs<NavNode>("ECParentNode", null);
            // A parent node already stored by GetChilden, GetNodeFromKey or
            // SetCommonNavNodeProperties is returned without any repository access.
            if (null != potentialParent)
                return potentialParent;

            // Is the parent already known, but not cached in the node?
            ECTypedKey possibleParentKey = ecNavNode.ExtendedData.GetValueAs<ECTypedKey>("ECParentKey", null);
            if (null != possibleParentKey)
                {
                // A known parent key is resolved through the key lookup and the result is stored
                // on the node. A null result is stored too, but because ECParentKey remains, the
                // lookup runs again on the next call.
                potentialParent = GetNodeFromKey(connection, possibleParentKey, contextData);
                ecNavNode.ExtendedDataValueSetter["ECParentNode"] = potentialParent;
                return potentialParent;
                }

            // We have to compute the parent the hard way
            if (ecNavNode.ExtendedData != null && ecNavNode.ExtendedData.GetValueAs<bool>("LightWeightNodes", false))
                {
                // Only light-weight nodes are resolved from their child key. A full node with no
                // stored parent data falls through to null and is treated as having no parent.
                potentialParent = GetNodeFromChildKey(connection, ecNavNode.Key, contextData);
                // When light weight mode is on, from-child-to-parent is more efficient approach to get parent 
                // for folders that belong to some folders, because initial node may not be supplied with enough info 
                // (typically, when created through GetNodeFromKey call)
                // In this case we want to "DocumentLocationHint" items to be properly hinted
                if (null != potentialParent)
                    potentialParent.ExtendedDataValueSetter["DefaultKeyLocation"] = true;
                // The parent, or null, is stored so the next GetParent on this node can return it
                // directly when it is non-null.
                ecNavNode.ExtendedDataValueSetter["ECParentNode"] = potentialParent;
                return potentialParent;
                }

            return null;
        }



        /// <summary>
        /// This returns the ECPluginIdentifier for ProjectWise.
        /// </summary>
        /// <param name="ecSession">The ECSession to find the ECPluginIdentifier for.</param>
        /// <returns>NULL if no DMS plugin is currently loaded, otherwise returns the ECPluginIdentifier for ProjectWise.</returns>
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession ecSession)
        {
            // The plugin identifier comes from Utility; IsConnectionSupported compares it with
            // each connection in the public methods.
            return Utility.GetECPluginIdentifier(ecSession);
        }






        /// <summary>
        /// Creates an NavNode from a query result row
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="row"></param>
        /// <param name="contextMap"></param>
        /// <param name="schema"></param>
        /// <param name="parentKey"></param>
        /// <returns></returns>
        private NavNode CreateNavNodeFromQueryResult(
            RepositoryConnection connection,
            IECInstance row,
            IExtendedParameters contextMap,
            IECSchema schema,
            ECTypedKey parentKey)
        {
            // When no parent key is given, it is derived per class. Folders use the row's
            // PARENTID, or else the cache or the backend's folder info; documents use their
            // instance id; saved queries use ProjectID and IsGlobal. Other classes keep a null
            // parent key.
            if (parentKey == null)
                {
                // The static root folder -1 has no parent, so it skips the derivation.
                if (row.ClassDefinition.Name == "DMSFolder" && row.InstanceId != "-1")
                    {
                    if (row.ExtendedData.ContainsKey("PARENTID"))
                        {
                        // PARENTID is unboxed as an int, and a parent id of 0 maps to the static
                        // root folder instead of a Bentley_DMS key.
                        int parentId = (int)row.ExtendedData["PARENTID"];
                        if (0 != parentId)
                            {
                            // The object has a valid instance id and valid ECClass so the call
                            // to create an ECKey for it should never fail if the instance
                            // actually exists on the catalog.
                            parentKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey( schema.Name, "DMSFolder", parentId.ToString() );
                            }
                        else
                            {
                            parentKey = new ECTypedKey("pwgui", "DMSFolder", "-1");
                            }
                        }
                    else
                        {
                        // Without PARENTID the folder id is parsed as an integer and looked up in
                        // the cache for this data source location.
                        int instanceId = int.Parse(row.InstanceId);
                        string ds = connection.RepositoryIdentifier.Location;
                        if (!DmsUtility.CachedProjectToParentKeyMap.TryGetValue(instanceId, ds, out parentKey))
                            {
                            ECTypedKey folderKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey( schema.Name, "DMSFolder", row.InstanceId);
                            // On a cache miss the backend's folder info supplies the parent
                            // number. As elsewhere, 0 gives the static root and any other value a
                            // Bentley_DMS folder key.
                            this.m_dmsNavigationProvider.GetFolderInfo(connection, folderKey, contextMap, instanceId,
                                delegate(int proNo, int parentNo, bool isRichProject, bool hasChildren, string name, string description)
                                {
                                if (parentNo == 0)
                                    parentKey = new ECTypedKey("pwgui", "DMSFolder", "-1");
                                else
                                    parentKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey(schema.Name, "DMSFolder", parentNo.ToString());
                                });
                            // The derived key is cached so later parent lookups for this folder
                            // and location skip the backend.
                            DmsUtility.CachedProjectToParentKeyMap.Add(instanceId, ds, parentKey);
                            }

                        }

                    // A folder whose parent could not be determined is placed under the static
                    // root.
                    if (null == parentKey)
                        {
                        parentKey = new ECTypedKey("pwgui", "DMSFolder", "-1");
                        }
                    }
                else if( row.ClassDefinition.Name == "DMSDocument")
                    {
                    // Create parent key from known info
                    parentKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey(schema.Name, "DMSFolder", DmsUtilities.GetDocumentParentInstanceId(row.InstanceId));
                    }
                else if( row.ClassDefinition.Name == "DMSSavedQuery")
                    {
                    // Create parent key from known info
                    int projectID = row["ProjectID"].IsNull ? 0 : row["ProjectID"].IntValue;
                    string type = (1 == row["IsGlobal"].IntValue) ? "G" : "P";
                    string instanceID = string.Format("{0}://{1}", type, projectID);
                    parentKey = new ECTypedKey("pwgui", "DMSSavedQuery", instanceID);
                    }
                }
            // No parent node is passed, so the node gets ECParentKey but no ECParentNode from this
            // call.
            return GetNodeForInstance(connection, null, parentKey, row, contextMap);
        }




        /// <summary>
        /// Builds a Bentley_DMS folder node. Rich projects get project icons, always report
        /// children, and are flagged DMSProjectFolder, which GetDMSFolderChildNodes checks before
        /// adding ODS and saved-search roots. Plain folders get folder icons and the child flag
        /// that was passed in.
        /// </summary>
        private static NavNode CreateFolderNavNode(
            IECSchema staticSchema,
            string instanceId,
            bool isRichProject,
            bool hasChildren)
        {
            NavNode node = new NavNode(Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS, staticSchema.Name, "DMSFolder", instanceId);
            if (isRichProject)
                {
                node.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "ProjectClosed");
                node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "ProjectOpen");
                node.HasChildren = true;
                node.ExtendedDataValueSetter["DMSProjectFolder"] = true;
                }
            else
                {
                node.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "FolderClosed");
                node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "FolderOpen");
                node.HasChildren = hasChildren;
                }
            return node;
            }




        /// <summary>
        /// Sets the NavNode propeties common to ECInstances
        /// </summary>
        /// <param name="ecNavNode">The NavNode we are sending back to the caller.</param>
        /// <param name="connection">Connection to the repository.</param>
        /// <param name="parentNode">The Parent Node of the NavNode we are sending back to the caller.</param>
        /// <param name="parentKey">The key of the parent.</param>
        /// <param name="objectName">Name of the object.</param>
        /// <param name="objectDescription">Description of the object.</param>
        private static void SetCommonNavNodeProperties(
            NavNode ecNavNode,
            RepositoryConnection connection,
            NavNode parentNode,
            ECTypedKey parentKey,
            string objectName,
            string objectDescription)
        {
            // The parent key falls back to the parent node's key, so a node given only a parent
            // node still gets ECParentKey.
            if (parentKey == null && parentNode != null)
                parentKey = parentNode.Key;

            if (null != parentKey)
                ecNavNode.ExtendedDataValueSetter["ECParentKey"] = parentKey;
            if (null != parentNode)
                ecNavNode.ExtendedDataValueSetter["ECParentNode"] = parentNode;

            // An existing description or label is kept; only a null or empty one is filled, so
            // calling this twice does not overwrite the first values.
            if ((null == ecNavNode.Description) || (string.Empty == ecNavNode.Description))
                ecNavNode.Description = objectDescription;

            if ((null == ecNavNode.Label) || (string.Empty == ecNavNode.Label))
                {
                // User settings decide whether labels show descriptions; without settings, the
                // name is used.
                UserSettings settings = UserSettings.GetInstance(connection);
                bool showdescription = false;
                if (null != settings)
                    showdescription = settings.ShowDisplayDescription;

                // With ShowDisplayDescription on and a non-empty description, the label is the
                // description. Otherwise it is the name, or an empty string when the name is null
                // or empty.
                if (showdescription && null!=objectDescription && string.Empty!=objectDescription)
                    ecNavNode.Label = objectDescription;
                else
                    ecNavNode.Label = string.IsNullOrEmpty(objectName) ? "" : objectName;
                }

            }


        /// <summary>
        /// NavNodeForInstance maps 'instance' to a 'NavNode'
        /// </summary>
        /// <param name="connection">connection to the DMS repository</param>
        /// <param name="parentNode">parentNode</param>
        /// <param name="instance">instance to map</param>
        /// <returns></returns>
        /// <remarks>Due to optimization, parentNode is not required for navigation, but you may be required
        /// to pass parentNode into function to resolve instances.
        /// <para>The function could fail when instance is null, or instance is of wrong type,
        /// for example: a DMSR instance in non-ODS plugin.
        /// </para>
        /// <para>To check if certain type of instance can go into this function, do a plugin check.</para>
        /// </remarks>
        internal NavNode GetNodeForInstance(
            RepositoryConnection connection,
            NavNode parentNode,
            IECInstance instance)
            {
            // The parent key comes from parentNode and no context is passed, so
            // NonContainerNodesExclude never affects child flags here. The location hint is
            // applied after the node is built.
            NavNode node = GetNodeForInstance(connection, parentNode, null == parentNode ? null : parentNode.Key, instance, null);
            SupplyLocationHint(node, parentNode);
            return node;
            }


        /// <summary>
        /// NavNodeForInstance maps 'instance' to a 'NavNode'
        /// </summary>
        /// <param name="connection">connection to the DMS repository</param>
        /// <param name="parentNode">parentNode</param>
        /// <param name="parentKey">parentKey</param>
        /// <param name="instance">instance to map</param>
        /// <param name="contextMap">Contextual info about what's to be included/excluded.</param>
        /// <returns></returns>
        /// <remarks>
        /// <para>The function could fail when instance is null, or instance is of wrong type,
        /// for example: a DMSR instance in non-ODS plugin.
        /// </para>
        /// <para>To check if certain type of instance can go into this function, do a plugin check.</para>
        /// </remarks>
        private NavNode GetNodeForInstance(
            RepositoryConnection connection,
            NavNode parentNode,
            ECTypedKey parentKey,
            IECInstance instance,
            IExtendedParameters contextMap)
            {
            // Both connection and instance are required; the exception carries no parameter name.
            if (connection == null || instance == null)
                throw new ArgumentNullException();

            bool exclude = false;
            // exclude mirrors the NonContainerNodesExclude context entry, under which folders
            // count documents as children.
            if ((contextMap != null) && (contextMap.ContainsKey("NonContainerNodesExclude")))
                {
                exclude = true;
                }


            NavNode node = null;

            // Instances of the Bentley_DMS_Dynamic schema are returned straight from the backend,
            // so the common label and parent properties below are not applied to them.
            if (instance.ClassDefinition.Schema.Name == "Bentley_DMS_Dynamic")
                {
                //like instance of type odsclass, ododelement
                //ododattribute)
                return this.m_dmsNavigationProvider.GetOdsNodeByInstance(connection, instance, contextMap);
                }
            else if (instance.ClassDefinition.Schema.Name == "Bentley_DMS")
            {
                if (instance.ClassDefinition.Name == "DMSFolder" )
                    {
                    // A Type of 2 marks a rich project, and such a folder always has children.
                    // Otherwise it has children when HasSubFolders is 1, or, under exclude, when
                    // DocumentCount is above 0; DocumentCount is only read when exclude is set,
                    // which is the only case in which AddFolderProperties selects it.
                    bool isRichProject = instance["Type"].IntValue == 2;
                    bool hasChildren = isRichProject
                        || (1 == instance["HasSubFolders"].IntValue)
                        || ( exclude && instance["DocumentCount"].IntValue>0);

                    node = CreateFolderNavNode( instance.ClassDefinition.Schema, instance.InstanceId, isRichProject, hasChildren);
                    }
                else if(instance.ClassDefinition.Name == "DMSDocument" )
                    {
                    // Documents are leaf nodes backed by a file.
                    node = new NavNode( Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS, instance.ClassDefinition.Schema.Name, instance.ClassDefinition.Name,
                        instance.InstanceId);
                    node.HasChildren = false;
                    node.IsFileBacked = true;

                    // SetType and ItemType may be missing or null, and both then read as 0.
                    int setType = instance["SetType"] == null || instance["SetType"].IsNull ? 0 : instance["SetType"].IntValue;
                    int itemType = instance["ItemType"] == null || instance["ItemType"].IsNull ? 0 : instance["ItemType"].IntValue;

                    string imageName = null;
                    // Decide whether to display flat set or not
                    if (setType > 0)
                        {
                            // The first match picks the icon: a set type above 0 gives FlatSet,
                            // then an item type of 13 gives Redline, and otherwise an application
                            // icon is built below.
                            imageName = new global::Bentley.EC.Presentation.Image.ImageKey(PWImageProvider.ICON_GENERIC, "FlatSet").ToString();
                        }
                    else if (13 == itemType)
                        {
                            imageName = new global::Bentley.EC.Presentation.Image.ImageKey(PWImageProvider.ICON_GENERIC, "Redline").ToString();
                        }
                    else
                        {
                        // The three master flags are read in order, and each non-null one
                        // overwrites masterRef, so the last flag present decides. For example,
                        // IsRefMaster 1 and IsRedlineMaster 0 give false.
                        bool masterRef = false;
                        if (instance["IsRefMaster"] != null && 
                            instance["IsRefMaster"].IsNull == false)
                            {
                            masterRef =
                                Convert.ToBoolean( Convert.ToInt32( instance["IsRefMaster"].NativeValue )) ;
                            }
                        if (instance["IsSateliteMaster"] != null &&
                            instance["IsSateliteMaster"].IsNull == false)
                            {
                            masterRef =
                                Convert.ToBoolean(Convert.ToInt32( instance["IsSateliteMaster"].NativeValue));
                            }
                        if (instance["IsRedlineMaster"] != null &&
                            instance["IsRedlineMaster"].IsNull == false)
                            {
                            masterRef =
                                Convert.ToBoolean(Convert.ToInt32( instance["IsRedlineMaster"].NativeValue));
                            }
                            // The master flag only chooses the image type; the icon name comes
                            // from the application id and the file name.
                            string imgName = masterRef ? PWImageProvider.ICON_MASTER_APPLICATION : PWImageProvider.ICON_APPLICATION;

                        IECSchema s = instance.ClassDefinition.Schema;
                        string appId = "0";
                        // The related DMSApplication instances come from the relationship data on
                        // the instance. If several are related, the last one's id is used, and
                        // with none appId stays "0".
                        System.Collections.IEnumerable enumerable =
                            instance.GetRelationshipInstances().
                            GetRelatedInstances(
                            s["DocumentApplication"] as
                            IECRelationshipClass,
                            RelatedInstanceDirection.Forward,
                            s["DMSApplication"] );
                        foreach (IECInstance ecInstance in enumerable)
                        {
                            appId = ecInstance.InstanceId;
                        }
                        // Pick Up the Application Specific Image from the File Path
                        // This is used specifically to check if there is a mismatch between the master app
                        // and the file extension. i.e. A Microstation file with an extension of .MXF
                        string appSpecificExtension = instance["FileName"] == null || instance["FileName"].IsNull ? null : instance["FileName"].StringValue;
                        // With a file name the icon name is appId|FileName, for example
                        // "12|plan.dgn" for application 12; without one it is just the application
                        // id.
                        if (appSpecificExtension != null)
                        {
                            imageName = new global::Bentley.EC.Presentation.Image.ImageKey(imgName,
                                appId + "|" + appSpecificExtension).ToString();
                        }
                        else
                        {
                            imageName = new global::Bentley.EC.Presentation.Image.ImageKey(imgName, appId).ToString();
                        }
                    }


                    // Documents use the same icon collapsed and expanded.
                    node.CollapsedImageID = imageName;
                    node.ExpandedImageID = imageName;
                    }
                else if(instance.ClassDefinition.Name == "DMSSavedQuery" )
                    {
                    node = new NavNode( Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS, instance.ClassDefinition.Schema.Name, instance.ClassDefinition.Name,
                        instance.InstanceId);
                    // Saved queries have children only when HasSubItems is 1.
                    node.HasChildren = (1==instance["HasSubItems"].IntValue)?true:false;
                    // HasCriteria 1 gives the SavedQuery icon; any other value gives the
                    // SavedQueryFolder icon.
                    if (1 == instance["HasCriteria"].IntValue)
                    {
                        node.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQuery");
                        node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQuery");
                    }
                    else
                    {
                        node.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQueryFolder");
                        node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQueryFolder");
                    }
                    }
                else if (instance.ClassDefinition.Name == "DMSCustomFolder" )
                    {
                    node = new NavNode( Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS, instance.ClassDefinition.Schema.Name, instance.ClassDefinition.Name,
                        instance.InstanceId);
                    // A custom folder has children when it has subfolders or items.
                    node.HasChildren = (1 == instance["HasSubFolders"].IntValue
                        || 1 == instance["HasItems"].IntValue) ? true : false;
                    node.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "CustomFolderClosed");
                    node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "CustomFolderClosed");
                    }
                else if (instance.ClassDefinition.Name == "DMSCustomLink" )
                    {
                    node = new NavNode( Bentley.EC.Persistence.Utility.TYPESYSTEM_ECOBJECTS, instance.ClassDefinition.Schema.Name, instance.ClassDefinition.Name,
                            instance.InstanceId );
                    // Custom links are leaves with the URL icon.
                    node.HasChildren = false;
                    node.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "CustomFolderURL");
                    node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "CustomFolderURL");
                    }
            }
            else
            {
                return null;
            }

            if (null == node)
                {
                return null;
                }

            // Description and Name may be absent or null on the instance; either case passes null
            // on, and the label then falls back as described in SetCommonNavNodeProperties.
            IECPropertyValue descriptionValue = instance.FindPropertyValue("Description", true, true, true);
            string objectDescription = (descriptionValue == null || descriptionValue.IsNull) ? null : descriptionValue.StringValue;
            IECPropertyValue nameValue = instance.FindPropertyValue("Name", true, true, true);
            string objectName = (nameValue == null || nameValue.IsNull) ? null : nameValue.StringValue;
            SetCommonNavNodeProperties(node, connection, parentNode, parentKey,
                objectName,
                objectDescription);
            return node;
            }



        private bool ShouldIncludeClass(string[] includeClassIds, string[] excludeClassIds, string classId)
            {
            // A class passes when the include list is null or contains it, and the exclude list is
            // null or does not contain it. For example, include null with exclude {"ODSClass"}
            // rejects only ODSClass.
            return
                ((includeClassIds == null || System.Array.IndexOf<string>(includeClassIds, classId) != -1) &&
                (excludeClassIds == null || System.Array.IndexOf<string>(excludeClassIds, classId) == -1));
            }

        /// <summary>
        /// Adds static root nodes to the list. A null rootPath adds every root, and otherwise only
        /// the root whose full name equals the path. The search results node does not depend on
        /// rootPath and is added whenever DMSSearch passes the filters and a last search exists.
        /// </summary>
        private void CreateStaticRootNodes(RepositoryConnection connection,
            ref System.Collections.Generic.List<NavNode> nodeContainer,
            string rootPath,
            string[] includeClassIds,
            string[] excludeClassIds
            )
        {
            DatasourceSettings datasourceSettings = DatasourceSettings.GetInstance(connection);
            UserSettings userSettings = UserSettings.GetInstance(connection);
            // null means all static root nodes are created.
            bool doThem = false;
            if (rootPath == null)
                doThem = true;

            if (doThem || rootPath == "Bentley.ECOM.ProjectWiseProvider.DMSFolder" )
            {
                if (ShouldIncludeClass(includeClassIds, excludeClassIds, "DMSFolder"))
                {
                    // The document root is shown unless user settings exist and set
                    // HideFolderHierarchy.
                    if (null == userSettings || ! userSettings.HideFolderHierarchy)
                        {
                        NavNode static_folder_node = this.CreateStaticNavNode(
                            new ECTypedKey("pwgui", "DMSFolder", "-1"), connection);
                        nodeContainer.Add(static_folder_node);
                        }
                }
            }

            if (doThem || rootPath == "Bentley.ECOM.ProjectWiseProvider.ODSComponent")
            {
                if (ShouldIncludeClass(includeClassIds, excludeClassIds, "ODSClass"))
                {
                    // The ODS root is filtered under the class id ODSClass and depends on the data
                    // source DisplayComponents setting.
                    if (datasourceSettings.DisplayComponents)
                    {
                        nodeContainer.Add(CreateOdsComponentRootNode(connection, null));
                    }
                }
            }

            if (doThem || rootPath == "Bentley.ECOM.ProjectWiseProvider.DMSCustomFolder")
            {
                if (ShouldIncludeClass(includeClassIds, excludeClassIds, "DMSCustomFolder"))
                {
                    // Custom folders are shown only when user settings exist and turn
                    // ShowCustomFolders on.
                    if (null != userSettings && userSettings.ShowCustomFolders)
                    {
                        NavNode static_folder_node = this.CreateStaticNavNode(new ECTypedKey("pwgui",
                            "DMSCustomFolder", "-1"), 
                            connection);
                        nodeContainer.Add(static_folder_node);
                    }
                }
            }

            if (doThem || rootPath == "Bentley.ECOM.ProjectWiseProvider.DMSSavedQuery")
            {
                if (ShouldIncludeClass(includeClassIds, excludeClassIds, "DMSSavedQuery"))
                {
                    // The saved-search root at this level has no project id, so its instance id is
                    // plain "DMSSavedQueryRoot".
                    nodeContainer.Add(CreateSavedSearchRootNode(connection, null));
                }
            }

            if (ShouldIncludeClass(includeClassIds, excludeClassIds, "DMSSearch"))
            {
                // A search results node appears only after a DMSSearch key has been resolved on
                // this connection, which stores its id there.
                AddSearchResultsNode(connection, ref nodeContainer);
            }
        }

        private System.Collections.Generic.List<NavNode> CreateSavedSearchStaticRootNodes(NavNode navNode, RepositoryConnection connection)
        {
            System.Collections.Generic.List<NavNode> qList = new System.Collections.Generic.List<NavNode>();
            NavNode nodeG = null;
            NavNode nodeP = null;

            string parentNode = null;
            int pos = navNode.Key.InstanceId.IndexOf("://");
            if(pos > 0) 
                {
                    parentNode = navNode.Key.InstanceId.Substring(pos+3);
                }
            if (null != parentNode)
            {
                nodeG = new NavNode("pwgui", "DMSSavedQuery", @"G://" + parentNode);
                nodeP = new NavNode("pwgui", "DMSSavedQuery", @"P://" + parentNode);
            }
            else
            {
                nodeG = new NavNode("pwgui", "DMSSavedQuery", @"G://0");
                nodeP = new NavNode("pwgui", "DMSSavedQuery", @"P://0");
            }

            // only root node have label.
            nodeG.Label = LocalizedStrings.Global_Saved_Searches;
            nodeG.HasChildren = true;
            nodeG.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC,"SavedQueriesGlobal");
            nodeG.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQueriesGlobal");
            // Both lists are non-selectable containers that always report children.
            nodeG.Selectable = false;
            qList.Add(nodeG);

            nodeP.Label = LocalizedStrings.Personal_Saved_Searches;
            nodeP.HasChildren = true;
            nodeP.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQueriesPersonal");
            nodeP.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQueriesPersonal");
            nodeP.Selectable = false;
            qList.Add(nodeP);

            return qList;
        }

        /// <summary>
        /// Lists a folder's children. Subfolders come from the backend enumerator, or from a
        /// FolderParent query when NonContainerNodesExclude is set, and documents are listed only
        /// under that flag. Rich projects and enumerated folders are kept at the front; project
        /// folders also get ODS and saved-search roots at the end.
        /// </summary>
        private System.Collections.Generic.List<NavNode> GetDMSFolderChildNodes(RepositoryConnection connection, NavNode navNode, int pageSize, IExtendedParameters contextMap)
        {
            System.Collections.Generic.List<NavNode> nodeContainer = new System.Collections.Generic.List<NavNode>();
            // Insertion point for nodes that must come first. Each front insert advances it, so
            // front nodes keep their arrival order ahead of all nodes appended later.
            int lastProjectsIndex = 0; // The index at the end of the Rich project list

            // Check For Subfolders and Documents
            IECSchema staticSchema;
            ECQuery query;

            IChildNodeEnumerator folderEnumerator = null;

            string[] objectClassIncludes = null;
            string[] objectClassExcludes = null;

            if (contextMap != null)
            {
                // Only one list is read: when ObjectClassInclude is present, ObjectClassExclude is
                // ignored.
                if (contextMap.ContainsKey("ObjectClassInclude"))
                {
                    objectClassIncludes = contextMap["ObjectClassInclude"] as string[];
                }
                else if (contextMap.ContainsKey("ObjectClassExclude"))
                {
                    objectClassExcludes = contextMap["ObjectClassExclude"] as string[];
                }
            }

            bool exclude = false;
            if ((contextMap != null) && (contextMap.ContainsKey("NonContainerNodesExclude")))
            {
                exclude = true;
            }
            bool addODS = false;
            bool addSavedSearch = false;
            // Without an include list, the classes are DMSFolder, plus DMSDocument under
            // NonContainerNodesExclude. ODS and saved-search roots are added unless the exclude
            // list names ODSFolder or DMSSavedQueryRoot. With an explicit include list, they are
            // added only when that list names them.
            if (null == objectClassIncludes)
                {
                if( exclude)
                    objectClassIncludes = new string[] { "DMSFolder", "DMSDocument" };
                else
                    objectClassIncludes = new string[] { "DMSFolder"};
                if (null == objectClassExcludes
                    || -1== Array.IndexOf<string>(objectClassExcludes, "ODSFolder"))
                    addODS = true;
                if (null == objectClassExcludes
                    || -1 == Array.IndexOf<string>(objectClassExcludes, "DMSSavedQueryRoot"))
                    addSavedSearch = true;
            }

            // Hit the database
            object schemaContext = GetPersistenceService().GetSchemaContext(connection);
            staticSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, schemaContext);
            query = null;

            string ds = connection.RepositoryIdentifier.Location;
            foreach (string type in objectClassIncludes)
                {
                if ( null!= objectClassExcludes
                    && -1!= Array.IndexOf<string>(objectClassExcludes, type))
                    continue;
                
                // ODSFolder and DMSSavedQueryRoot are not queried here; they only switch on the
                // extra roots added after the loop.
                if (type == "ODSFolder")
                    addODS = true;
                else if (type == "DMSSavedQueryRoot")
                    addSavedSearch = true;
                else
                    {
                    string queryRelationship = null;
                    if ("DMSFolder" == type)
                        {
                        // Without NonContainerNodesExclude, subfolders come from the backend
                        // enumerator rather than a query, and the static root -1 is enumerated as
                        // folder id 0.
                        if (!exclude)
                            {
                            int folderId = 0;
                            if ("-1" != navNode.Key.InstanceId)
                                folderId = int.Parse(navNode.Key.InstanceId);
                            // Enumerated subfolders inherit the parent's DefaultKeyLocation flag,
                            // false when it is unset.
                            bool isDefaultLocation = navNode.ExtendedData.GetValueAs<bool>("DefaultKeyLocation", false);
                            // The enumerator is created once and reused by the ODS step below.
                            if (folderEnumerator == null)
                                folderEnumerator = this.m_dmsNavigationProvider.GetChildNodeEnumerator(connection, navNode, contextMap);
                            folderEnumerator.EnumerateSubfolders(
                                folderId, 
                                delegate(int proNo, int parentNo, bool isRichProject, bool hasChildren, string name, string description)
                                    {
                                    NavNode node = PWNavigationProvider.CreateFolderNavNode(staticSchema, proNo.ToString(), isRichProject, hasChildren);
                                    PWNavigationProvider.SetCommonNavNodeProperties(node, connection, navNode, navNode.Key, name, description );
                                    node.ExtendedDataValueSetter["DefaultKeyLocation"] = isDefaultLocation;
                                    // Each enumerated folder is inserted at the front, in
                                    // enumeration order, and its parent is cached for this data
                                    // source, so later parent lookups for it need no backend call.
                                    nodeContainer.Insert(lastProjectsIndex++, node);
                                    DmsUtility.CachedProjectToParentKeyMap.Add(proNo, ds, navNode.Key);
                                    });
                            continue;
                            }
                        else
                            {
                            // Go to related to get subfolders
                            query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSFolder" });
                            queryRelationship = "FolderParent";
                            this.AddFolderProperties(query, contextMap);
                            }
                        }
                    else if (type == "DMSDocument")
                        {
                        // Documents are never listed directly under the static root folder.
                        if ("-1" == navNode.Key.InstanceId)
                        {
                            // The Root Folder Search will Always Return Null
                            continue;
                        }
                        // Go to related to get documents
                        query = QueryHelper.CreateQuery(staticSchema, schemaContext,
                            new string[] { "DMSDocument" });
                        queryRelationship = "DocumentParent";
                        QueryHelper.SelectProperties(query,
                            "DocGuid", "Name", "Description"
                            , "IsRefMaster", "IsSateliteMaster", "IsRedlineMaster"
                            , "ProjGuid", "SetType", "ItemType"
                            , "FileName");
                        QueryHelper.SelectRelatedProperties(query,
                            "DocumentApplication", RelatedInstanceDirection.Forward,
                            "DMSApplication" );
                        }
                    else
                        {
                        continue;
                        }


                    ECInstanceIdExpression expr;
                    // The static root -1 passes an empty id list in place of its own id.
                    if ("-1" != navNode.Key.InstanceId)
                        expr = new ECInstanceIdExpression(new string[] { navNode.Key.InstanceId });
                    else
                        expr = new ECInstanceIdExpression(new string[] { });
                    ECQueryHelper.WhereRelatedExpressions(query.WhereClause, staticSchema, schemaContext,
                        queryRelationship,
                        RelatedInstanceDirection.Forward, "DMSFolder",
                        expr);
                    // The query is wrapped for sorting; a null result skips this class.
                    query = PWViewHelper.CreateSortedQuery(query);

                    if (query != null)
                        {
                        // Rows from every page of the results are turned into nodes.
                        QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, pageSize);

                        using (results)
                            {
                            // No query results, bail
                            if (null == results)
                                continue;

                            foreach (IECInstance instance in results.ElementsInAllPages)
                            {
                                // The parent key is supplied, so no parent derivation or backend
                                // call happens for these rows.
                                NavNode theNode = CreateNavNodeFromQueryResult(connection, instance, contextMap, staticSchema, navNode.Key);
                                if (null != theNode)
                                    {
                                    theNode.ExtendedDataValueSetter["ECParentNode"] = navNode;
                                    // Must Insert at the top
                                    if (theNode.Key.ClassName != "DMSDocument"
                                        && instance["Type"].IntValue == 2)
                                        {
                                        // Folders of Type 2 go to the front after earlier front
                                        // nodes, and their parent is cached. Type is only read for
                                        // non-documents because of the short-circuit.
                                        nodeContainer.Insert(lastProjectsIndex++, theNode);

                                        // Folder node could be resolved to this node, so we cache it
                                        // This is also to eliminate the async query for Rich Project folder on get parent...
                                        DmsUtility.CachedProjectToParentKeyMap.Add(int.Parse(theNode.Key.InstanceId), ds, navNode.Key);
                                        }
                                    else
                                        {
                                        nodeContainer.Add(theNode);
                                        }
                                }
                                }
                            }

                        }
                    }
            }
            // Folders flagged DMSProjectFolder by CreateFolderNavNode also get ODS children and a
            // saved-search root for the project, appended after the folders and documents.
            if ( navNode.ExtendedData.GetValueAs<bool>("DMSProjectFolder", false) )
                {
                DatasourceSettings settings = DatasourceSettings.GetInstance(connection);
                // ODS children need both the data source DisplayComponents setting and addODS.
                if (settings.DisplayComponents)
                    if (addODS)
                        {
                        if (null == folderEnumerator)
                            folderEnumerator = this.m_dmsNavigationProvider.GetChildNodeEnumerator(connection, navNode, contextMap);
                        System.Collections.Generic.List<NavNode> nodeContainerODS = null;
                        nodeContainerODS = folderEnumerator.GetODSNodeChildNodes(pageSize, this);
                        nodeContainer.AddRange(nodeContainerODS);
                        }

                if (addSavedSearch)
                    {
                    nodeContainer.Add(CreateSavedSearchRootNode(connection, navNode));
                    }
                }
            return nodeContainer;
            }

        /// <summary>
        /// Lists a custom folder's children per class. Custom subfolders are matched by ParentID.
        /// Folders, links and documents are matched through relationships on FolderID and IsGlobal,
        /// both taken from the parent's "G:" or "P:" instance id.
        /// </summary>
        private System.Collections.Generic.List<NavNode> GetDMSCustomFolderChildNodes(RepositoryConnection connection, NavNode navNode, int pageSize, IExtendedParameters contextMap)
        {
            System.Collections.Generic.List<NavNode> nodeContainer = new System.Collections.Generic.List<NavNode>();
            ECQuery query = null;
             string[] objectClassIncludes = null;
            string[] objectClassExcludes = null;

            object schemaContext = GetPersistenceService().GetSchemaContext(connection);
            IECSchema staticSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, schemaContext);
            if (contextMap != null)
            {
                // As with normal folders, an include list makes any exclude list be ignored.
                if (contextMap.ContainsKey("ObjectClassInclude"))
                {
                    objectClassIncludes = contextMap["ObjectClassInclude"] as string[];
                }
                else if (contextMap.ContainsKey("ObjectClassExclude"))
                {
                    objectClassExcludes = contextMap["ObjectClassExclude"] as string[];
                }
            }

            //Create constant classes to be either included or excluded
            if (null == objectClassIncludes)
            {
                // The default classes are custom folders, folders and links, plus documents under
                // NonContainerNodesExclude.
                if((contextMap != null) && (contextMap.ContainsKey("NonContainerNodesExclude")))
                    {
                    objectClassIncludes = new string[] { "DMSCustomFolder",
                        "DMSFolder", "DMSCustomLink", "DMSDocument" };
                    }
                else
                    objectClassIncludes = new string[] { "DMSCustomFolder",
                        "DMSFolder", "DMSCustomLink" };
            }

            foreach (string type in objectClassIncludes)
                {
                if (null != objectClassExcludes && -1 != Array.IndexOf<string>(objectClassExcludes, type))
                    continue;

                if (type == "DMSCustomFolder")
                    {
                    // Custom folder is inherit of DMS Folder class, need to hide its properties
                    query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSCustomFolder" });
                    QueryHelper.SelectProperties(query, schemaContext, "Name"
                                                                , "Description"
                                                                , "HasSubFolders"
                                                                , "HasItems"
                                                                , "IsGlobal"
                                                                , "FolderID"
                                                                , "ParentID");
                    // Custom subfolders are matched on ParentID equal to the parent's whole
                    // instance id, for example "G:-1" or "P:17".
                    QueryHelper.WherePropertyExpressions(query, "ParentID", RelationalOperator.EQ, navNode.Key.InstanceId.ToString());
                    }
                else
                    {
                    // The G:-1 and P:-1 roots list only custom folders; folders, links and
                    // documents are skipped for them.
                    if ("G:-1" == navNode.Key.InstanceId || "P:-1" == navNode.Key.InstanceId)
                        continue;

                    if (type == "DMSFolder")
                        {
                        query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSFolder" });
                        this.AddFolderProperties(query, contextMap);
                        // The parent id is split: "G:17" gives FolderID "17", after the
                        // two-character prefix, and IsGlobal "True", while "P:17" gives "17" and
                        // "False".
                        string parentnodestring = navNode.Key.InstanceId.ToString();
                        QueryHelper.WhereRelatedPropertyExpressions(query, staticSchema, schemaContext, "CustomFolderFolders",
                            RelatedInstanceDirection.Backward, "DMSCustomFolder",
                            "FolderID", RelationalOperator.EQ, parentnodestring.Substring(2),
                            LogicalOperator.AND,
                            "IsGlobal", RelationalOperator.EQ, parentnodestring.StartsWith("G").ToString());
                        }
                    else if (type == "DMSCustomLink")
                        {
                        query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSCustomLink" });
                        QueryHelper.SelectProperties(query, schemaContext, "Name", "URL");
                        string parentnodestring = navNode.Key.InstanceId.ToString();
                        QueryHelper.WhereRelatedPropertyExpressions(query, staticSchema, schemaContext, "CustomFolderURLs",
                            RelatedInstanceDirection.Backward, "DMSCustomFolder",
                            "FolderID", RelationalOperator.EQ, parentnodestring.Substring(2),
                            LogicalOperator.AND,
                            "IsGlobal", RelationalOperator.EQ, parentnodestring.StartsWith("G").ToString());
                        }
                    else if(type == "DMSDocument")
                        {
                        query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSDocument" });
                        QueryHelper.SelectProperties(query, schemaContext, "DocGuid", "Name"
                                                                    , "Description", "ProjGuid");
                        string parentnodestring = navNode.Key.InstanceId.ToString();
                        QueryHelper.WhereRelatedPropertyExpressions(query, staticSchema, schemaContext, "CustomFolderDocuments",
                            RelatedInstanceDirection.Backward, "DMSCustomFolder",
                            "FolderID", RelationalOperator.EQ, parentnodestring.Substring(2),
                            LogicalOperator.AND,
                            "IsGlobal", RelationalOperator.EQ, parentnodestring.StartsWith("G").ToString());
                        }
                    }

                    // Each class's query is sorted and run with the caller's page size, and rows
                    // from every page become children.
                    query = PWViewHelper.CreateSortedQuery(query);
                    if(query != null)
                        {
                        QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, pageSize);

                        using (results)
                            {
                            // No query results, bail
                            if (null == results)
                                continue;

                            foreach (IECInstance instance in results.ElementsInAllPages)
                            {
                                // Children get the custom folder's key as ECParentKey, so
                                // CreateNavNodeFromQueryResult derives no parent for them.
                                NavNode theNode = CreateNavNodeFromQueryResult(connection, instance, contextMap, staticSchema, navNode.Key);
                                if (null != theNode)
                                {
                                nodeContainer.Add(theNode);
                                }
                            }
                        }
                    }
            }

            return nodeContainer;
        }

        /// <summary>
        /// Lists the top-level saved queries for a global or personal list node. The query filters
        /// on instance id -1, ANDed with ProjectID when the node's id carries a project, and rows
        /// are then kept or dropped by IsGlobal.
        /// </summary>
        private System.Collections.Generic.List<NavNode> GetSavedSearchRootNodes(RepositoryConnection connection,
            NavNode ecNavNode, IExtendedParameters contextMap)
            {
            object schemaContext = GetPersistenceService().GetSchemaContext(connection);
            IECSchema staticSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, schemaContext);
            System.Collections.Generic.List<NavNode> qList = new System.Collections.Generic.List<NavNode>();
            string[] qtype = null;
            string parentnodestring = null;
            string instanceID = ecNavNode.Key.InstanceId;
            int pos = ecNavNode.Key.InstanceId.IndexOf("://");

            if (pos > 0)
                {
                parentnodestring = ecNavNode.Key.InstanceId.Substring(pos + 3);
                instanceID = ecNavNode.Key.InstanceId.Substring(0, pos);
                }
            if (null != contextMap)
                qtype = contextMap.GetValueAs<string[]>("SavedQueryType", null);

            bool globalquery = false;
            bool privatequery = false;
            // The node's prefix selects one side, and SavedQueryType entries can add the other. If
            // neither side is selected, for example with prefix -1 and no SavedQueryType, both are
            // shown.
            if (instanceID == "G") globalquery = true;
            else if(instanceID == "P") privatequery = true;

            if (null != qtype && qtype.Length>0)
                {
                foreach (string sqt in qtype)
                    {
                    if (sqt == "G") globalquery = true;
                    else if (sqt == "P") privatequery = true;
                    }
                }
            if (!globalquery && !privatequery)
                {
                privatequery = true;
                globalquery = true;
                }

            NavNode node = null;


            ECQuery query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSSavedQuery" });
            ECQueryHelper.WhereExpressions(query, new ECInstanceIdExpression(new string[] { "-1" }));
            if (null != parentnodestring)
                {
                query.WhereClause.Add(new Expression(RelationalOperator.EQ, "ProjectID", parentnodestring));
                // The operator after criterion 0 joins the instance id filter and the ProjectID
                // filter with AND.
                query.WhereClause.SetLogicalOperatorAfter(0, LogicalOperator.AND);
                }
            QueryHelper.SelectProperties(query, schemaContext, "HasSubItems", "Name"
                        , "HasCriteria", "IsGlobal", "Description"
                        , "ProjectID");
            query = PWViewHelper.CreateSortedQuery(query);
            if (query != null)
                {
                QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, -1);

                using (results)
                    {
                    // No query results, bail
                    if (null == results)
                        return qList;

                    foreach (IECInstance instance in results.ElementsInAllPages)
                    {
                        node = null;
                        // With both sides selected every row is kept; otherwise IsGlobal 1 matches
                        // the global side and 0 the personal side.
                        if (((privatequery && globalquery)) || (globalquery && 1 == instance["IsGlobal"].IntValue) || (privatequery && 0 == instance["IsGlobal"].IntValue))
                            node = this.CreateNavNodeFromQueryResult(connection, instance, contextMap, staticSchema, ecNavNode.Key);

                        if (null != node)
                            qList.Add(node);
                    }
                }
            }
            return qList;
            }

        /// <summary>
        /// Lists the sub-items of a real saved query through the SQueryParent relationship,
        /// optionally limited to the project in the node's id suffix.
        /// </summary>
        private System.Collections.Generic.List<NavNode> GetSavedSearchChildNodes(RepositoryConnection connection,
            NavNode navNode, int pageSize, IExtendedParameters contextMap)
            {
            object schemaContext = GetPersistenceService().GetSchemaContext(connection);
            IECSchema staticSchema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, schemaContext);
            System.Collections.Generic.List<NavNode> nodeContainer = new System.Collections.Generic.List<NavNode>();
            string[] qtype = null;
            string parentnodestring = null;
            int pos = navNode.Key.InstanceId.IndexOf("://");

            if (pos>0)
                {
                parentnodestring = navNode.Key.InstanceId.Substring(pos + 3);
                }

            ECQuery query = QueryHelper.CreateQuery(staticSchema, schemaContext, new string[] { "DMSSavedQuery" });

            if (null != contextMap)
                qtype = contextMap.GetValueAs<string[]>("SavedQueryType", null);

            // Both sides start selected here, and a non-empty SavedQueryType narrows them, whereas
            // GetSavedSearchRootNodes starts from the node's prefix and lets SavedQueryType widen
            // it.
            bool globalquery = true;
            bool privatequery = true;

            if (null != qtype && qtype.Length > 0)
            {
                globalquery = privatequery = false;

                foreach (string sqt in qtype)
                {
                    if (sqt == "G") globalquery = true;
                    else if (sqt == "P") privatequery = true;
                }
            }

            RelatedCriterion expr = ECQueryHelper.WhereRelatedExpressions(query.WhereClause, staticSchema, schemaContext, "SQueryParent",
                RelatedInstanceDirection.Forward, "DMSSavedQuery",
                new ECInstanceIdExpression(new string[] { navNode.Key.InstanceId }));
            if (null != parentnodestring)
                {
                // The ProjectID filter goes into the related criteria, not the main where clause,
                // and is ANDed after the first related criterion.
                expr.RelatedWhereCriteria.Add(new Expression(RelationalOperator.EQ, "ProjectID", parentnodestring));
                expr.RelatedWhereCriteria.SetLogicalOperatorAfter(0, LogicalOperator.AND);
                }
            QueryHelper.SelectProperties(query, schemaContext, "HasSubItems", "Name"
                        , "HasCriteria", "IsGlobal", "Description");
            if (query != null)
                {
                // Results are limited by the caller's page size, and rows from every page become
                // children under the same IsGlobal rule.
                QueryResults results = GetPersistenceService().ExecuteQuery(connection, query, pageSize);

                using (results)
                    {
                    // No query results, bail
                    if (null == results)
                        return nodeContainer;
                    NavNode node = null;

                    foreach (IECInstance instance in results.ElementsInAllPages)
                    {
                        node = null;
                        if (((privatequery && globalquery)) || (globalquery && 1 == instance["IsGlobal"].IntValue) || (privatequery && 0 == instance["IsGlobal"].IntValue))
                        node = this.CreateNavNodeFromQueryResult(connection, instance, contextMap, staticSchema, navNode.Key);

                        if (null != node)
                            nodeContainer.Add(node);
                    }
                }
            }
            return nodeContainer;
            }

        #region --------------------- Static Node Creation ------------------------
        /// <summary>
        /// Creates the NavNode for a key of the static "pwgui" nodes.
        /// </summary>
        private NavNode CreateStaticNavNode(ECTypedKey key, RepositoryConnection connection)
        {
            // Builds the in-memory node for a static key; a null key gives null, and every other
            // key gives a node.
            if ( null == key) return null;
            NavNode node = new NavNode(key);

            if( key.ClassName == "DMSFolder" )
            {
                // Only the pwgui folder root gets the Documents label and a child flag; folders of
                // other typesystems get icons only.
                if( "pwgui" == key.TypeSystem)
                {
                    node.Label = LocalizedStrings.Documents;
                    node.HasChildren = true;
                }
                node.CollapsedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "FolderClosed");
                node.ExpandedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "FolderOpen");
            }
            else if( key.ClassName == "DMSDocument")
            {
                node.HasChildren = false;
                node.CollapsedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, @"GenericDocument");
                node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, @"GenericDocument");
            }
            else if(key.ClassName == "DMSSavedQuery")         
            {
                if(key.InstanceId.StartsWith("DMSSavedQueryRoot"))
                {
                    node.Label = LocalizedStrings.Saved_Searches;
                    node.CollapsedImageID = node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQueryRoot");
                    int pos = key.InstanceId.IndexOf("://");
                    if(pos!=-1)
                    {
                        string parentFolderId = key.InstanceId.Substring(pos+3);
                        ECTypedKey parentKey = Bentley.EC.Persistence.Utility.CreateECObjectsKey("Bentley_DMS", "DMSFolder", parentFolderId);
                        node.ExtendedDataValueSetter["ECParentKey"] = parentKey;
                    }
                    node.HasChildren = true;
                    node.Selectable = false;
                }
                else if(key.InstanceId.IndexOf("://") != -1)
                {
                    if (key.InstanceId.StartsWith("G"))
                    {
                        node.Label = LocalizedStrings.Global_Saved_Searches;
                        node.CollapsedImageID = node.ExpandedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "SavedQueriesGlobal");
                    }
                    else if (key.InstanceId.StartsWith("P"))
                    {
                        node.Label = LocalizedStrings.Personal_Saved_Searches;
                        node.CollapsedImageID = node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQueriesPersonal");
                    }

                    string parentNodes = key.InstanceId.Substring(key.InstanceId.IndexOf("://"));
                    if("://0".Equals(parentNodes)) parentNodes=string.Empty;
                    ECTypedKey parentKey=new ECTypedKey("pwgui", "DMSSavedQuery", "DMSSavedQueryRoot" + parentNodes );
                    node.ExtendedDataValueSetter["ECParentKey"] = parentKey;
                    node.HasChildren = true;
                    node.Selectable = false;
                }
                else 
                {
                    // Other saved query ids get an icon only and no label.
                    node.CollapsedImageID = node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SavedQuery");
                }
            }
            else if (key.ClassName == "DMSSearch") //if this is a DMSSearch
            {
                // Resolving a search key stores its id on the connection, which is what lets root
                // listings offer the search results node. The bare node built above is replaced by
                // the search results node.
                connection.ExtendedDataValueSetter[LAST_SEARCH_CRITERIA] = key.InstanceId;
                node = CreateSearchResultsNode(connection, key.InstanceId);
            }
            else if (key.ClassName == "DMSCustomFolder" )
            {
                // Id -1 is the custom folder root. Ids containing ":-1", such as G:-1 and P:-1,
                // are the global and personal roots, and their parent is the -1 root.
                if(key.InstanceId == "-1")
                {
                    node.Label = LocalizedStrings.Custom_Folders;
                }
                else if(key.InstanceId.IndexOf(":-1") != -1)
                {
                    if (key.InstanceId.StartsWith("P"))
                    node.Label = LocalizedStrings.Personal_Custom_Folders;
                    else if (key.InstanceId.StartsWith("G"))
                    node.Label = LocalizedStrings.Global_Custom_Folders;
                    ECTypedKey parentKey = new ECTypedKey("pwgui", "DMSCustomFolder", "-1");
                    node.ExtendedDataValueSetter["ECParentKey"] = parentKey;
                }
                // Every custom folder node built here is a non-selectable container that reports
                // children.
                node.HasChildren = true;
                node.Selectable = false;
                node.CollapsedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "CustomFolderClosed");
                node.ExpandedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "CustomFolderOpen");
            }
            else if(key.ClassName == "DMSCustomLink" )
            {
                // Custom links get only the URL icon.
                node.CollapsedImageID = node.ExpandedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "CustomFolderURL");
            }

            return node;
        }

        /// <summary>
        /// Creates the Root of ODS in the PW Navigator
        /// </summary>
        public static NavNode CreateOdsComponentRootNode(RepositoryConnection connection, NavNode ecNavNode )
        {
            // Set the Key to OdsRoot or OdsRoot//ParentNodeInstanceId
            string instanceId = null;
            // For example, a parent with id 12 gives "OdsRoot//12". The ODS root branches in
            // GetNodeFromKey and GetNodeFromChildKey rebuild only the exact id "OdsRoot".
            if (null != ecNavNode)
                instanceId = "OdsRoot//" + ecNavNode.Key.InstanceId;
            else
                instanceId = "OdsRoot";

            // The ODS root is a non-selectable container whose icon type is "odsicon" rather than
            // the generic type.
            NavNode node = new NavNode("pwgui", "ODSFolder", instanceId);
            node.Label = LocalizedStrings.Components;
            node.HasChildren = true;
            node.CollapsedImageID = CreateImageKey("odsicon", "ODSComponent");
            node.ExpandedImageID = CreateImageKey("odsicon", "ODSComponent");
            node.Selectable = false;

            return node;
        }


        /// <summary>
        /// Creates the root node of the saved searches.
        /// </summary>
        private NavNode CreateSavedSearchRootNode( RepositoryConnection connection, NavNode ecNavNode )
        {
            // Set the Key to DMSSavedQueryRoot or DMSSavedQueryRoot://ParentNodeInstanceId
            string instanceId = null;
            if ( null != ecNavNode)
                instanceId = "DMSSavedQueryRoot://" + ecNavNode.Key.InstanceId;
            else
                instanceId = "DMSSavedQueryRoot";

            NavNode node = new NavNode("pwgui", "DMSSavedQuery", instanceId);
            node.Label = LocalizedStrings.Saved_Searches;
            node.HasChildren = true;
            node.CollapsedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "SavedQueryRoot");
            node.ExpandedImageID = CreateImageKey( PWImageProvider.ICON_GENERIC, "SavedQueryRoot");
            node.Selectable = false;

            return node;
        }


        private void AddSearchResultsNode(RepositoryConnection connection, ref System.Collections.Generic.List<NavNode> nodeContainer)
        {
            if (null == connection)
                return;

            // The stored id exists only after a DMSSearch key has been resolved through
            // CreateStaticNavNode on this connection; until then no node is added.
            string criteriaId = connection.ExtendedData.GetValueAs<string>(LAST_SEARCH_CRITERIA, null);
            if (null == criteriaId)
                return;

            DatasourceSettings datasourceSettings = DatasourceSettings.GetInstance(connection);
            UserSettings userSettings = UserSettings.GetInstance(connection);

            nodeContainer.Add(CreateSearchResultsNode(connection, criteriaId));
        }

        private NavNode CreateSearchResultsNode(RepositoryConnection connection, string instanceID)
        {
            // Search results nodes are leaves labelled SearchResults, and their instance id is the
            // stored search id.
            NavNode node = new NavNode("pwgui", "DMSSearch", instanceID);
            node.Label = LocalizedStrings.SearchResults;
            node.HasChildren = false;
            node.CollapsedImageID = node.ExpandedImageID = CreateImageKey(PWImageProvider.ICON_GENERIC, "SearchResults");

            return node;
        } 
        #endregion

        public static string CreateImageKey(string type, string icon)
        {
            // Icon ids in this class are stored as the string form of an ImageKey built from an
            // image type and an icon name.
            return new global::Bentley.EC.Presentation.Image.ImageKey(type, icon).ToString();
        }


        /// <summary>
        /// Add Folder Properties to the Query.
        /// </summary>
        /// <param name="query"></param>
        /// <param name="contextMap"></param>
        private void AddFolderProperties(ECQuery query, IExtendedParameters contextMap)
        {
            // Selects what folder nodes need: Type and HasSubFolders for the icon and child flag,
            // and Name and Description for the label.
            QueryHelper.SelectProperties(query, "Guid", "Name"
                    , "Description", "HasSubFolders"
                    , "ParentGuid", "Type");

            // DocumentCount is selected only under NonContainerNodesExclude, the same case in
            // which GetNodeForInstance reads it.
            if (null != contextMap
                && contextMap.ContainsKey("NonContainerNodesExclude"))
                {
                // Need this to display the container hierarchy correctly on Select Folder
                QueryHelper.SelectProperties(query, "DocumentCount");
                }
            }


        /// Supplies Locator Hints for Opening the Selection Set on a certain Location
        /// 
        public static void SupplyLocationHint(NavNode node, NavNode parent)
            {
            // Sets DefaultKeyLocation on node from its parent. With no parent or parent key it is
            // true. Under a flagged parent it is true only for Bentley_DMS folders or documents
            // beneath a Bentley_DMS folder or the static root -1, and left unset otherwise. Under
            // an unflagged parent it is false.
            if (null == node || null == node.Key)
                return;
            bool? isDefaultLocation = null;
            if (null == parent
                || null == parent.Key)
                {
                // A root key determines the default node location
                isDefaultLocation = true;
                }
            else if (null != parent.ExtendedData)
                {
                // For example, a document under the flagged static root gets true, while a child
                // of a flagged ODS node is left unchanged.
                if (parent.ExtendedData.GetValueAs<bool>("DefaultKeyLocation", false))
                    {
                    // Check if this is the root node from which we got the ECKeys!
                    if ("DMSFolder" == parent.Key.ClassName
                        && ("Bentley_DMS" == parent.Key.SchemaName || ("pwgui" == parent.Key.TypeSystem && "-1" == parent.Key.InstanceId))
                        && "Bentley_DMS" == node.Key.SchemaName 
                        && ("DMSFolder" == node.Key.ClassName || "DMSDocument" == node.Key.ClassName))
                        {
                        // Child is either a Folder or a Document
                        isDefaultLocation = true;
                        }
                    }
                else
                    {
                    isDefaultLocation = false;
                    }
                }
            // When no case applies, any value the node already holds is left as it is.
            if (isDefaultLocation != null)
                node.ExtendedDataValueSetter["DefaultKeyLocation"] = isDefaultLocation.Value;
            }
        }
    }
