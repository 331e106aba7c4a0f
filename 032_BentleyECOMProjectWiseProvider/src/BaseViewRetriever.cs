/*
 * Builds ProjectWise presentation views: it checks that a navigation node belongs to ProjectWise
 * and that the repository is open, picks a display type, and hands off to a derived class to build
 * the content groups. Afterwards it walks the returned group tree to size string fields from the
 * DMS schema and to attach one shared sort order to every group. Derived classes use the retriever
 * helpers while building groups. GetViewDisplayInfo resolves which stored view applies, caches
 * that view's columns on the connection, and works out the sort order. CreateSortedQuery and
 * GetDocumentQuery then apply that order to queries. The sort order is kept in an instance field,
 * so helper calls must finish before the public GetView applies it.
 */
using System;
using System.Collections.Generic;
using Bentley.ECSystem;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects;
using Bentley.ECSystem.Extensibility;
using Bentley.EC.Presentation.View;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation;
using DMSServerExtension;
using Bentley.EC.Persistence.Query;
using System.Globalization;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.EC.Persistence;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Operations;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    [ECExtension (Name= "ProjectWise Server Extension for Default View Content Retrieval", Version = 1.0, DispatcherImplementedInterfaces=new string[] {"DMSServerExtension.IViewRetriever"})]
    public abstract partial class BaseViewRetriever : IViewRetriever
        {
        private enum AuditTrailObjectType
            {
            Folder = 1,
            Document = 2,
            };

        // Key in the connection's ExtendedData for the cache of view columns. The cache lives on
        // the connection, so every retriever using the same connection shares it.
        const string VIEWSTOCOLUMNS = "VIEWSTOCOLUMNS";
        // Key in the connection's ExtendedData for a map from project instance id to the view id
        // last chosen for that project. It is shared across retrievers on the same connection,
        // just like the column cache.
        const string PROJECTTOVIEW = "PWECPlugin_ProjectToView";

        // Display type used when the context names none. It stays null when the single-argument
        // constructor is used, and a null display type falls through every dispatch branch to a
        // null result.
        private string m_defaultDisplayType;
        private GetViewData m_viewData = null;
        // Sort order worked out while a view is built. GetViewDisplayInfo and PrepareSortColumns
        // write it; CreateSortedQuery and UpdateSortCriteria read it. It is not reset between
        // calls, so a value from an earlier call on the same instance persists.
        private IEnumerable<OrderByItem> m_calculatedSortColumns;
        private CultureInfo m_culture;

        protected BaseViewRetriever (GetViewData viewData)
            {
            m_viewData = viewData;
            }

        protected BaseViewRetriever (GetViewData viewData, string defaultDisplayType)
            {
            m_viewData = viewData;
            m_defaultDisplayType = defaultDisplayType;
            }

        protected GetViewData GetViewData
            {
            get { return m_viewData; }
            }

        // Resolved lazily and cached on first access. Later changes to the session culture are not
        // seen by this instance.
        protected CultureInfo CurrentUICulture
            {
            get
                {
                if (m_culture == null)
                    {
                    // Without a connection there is no session to ask, so the calling thread's UI
                    // culture is used instead.
                    if (null == GetViewData.Connection)
                        m_culture =  CultureInfo.CurrentUICulture;
                    else
                        m_culture = GetViewData.Connection.Session.UICulture;
                    }
                return m_culture;
                }
            }

        public void GetView (Bentley.EC.Presentation.View.ECView ecView, Bentley.EC.Presentation.Navigation.NavNode navNode)
            {
            // Keys that are not ProjectWise keys leave the view untouched: no groups are built and
            // no field or sort updates run.
            if (!Utility.IsProjectWiseKey (navNode.Key))
                {
                //asking for a knowledge system node into PW provider - ignore - this is a unit testing scenario, just abort
                return;
                }
            DMSRepositoryProvider repositoryProvider = new DMSRepositoryProviderInt ();
            // A fresh provider is created only to query the connection's state. Any state other
            // than Open is raised through the throwing policy as a closed-repository error before
            // any query runs.
            if (repositoryProvider.GetState (GetViewData.Connection, null) != RepositoryState.Open)
                {
                throw Bentley.Exceptions.ThrowingPolicy.Apply (new Bentley.ECSystem.Repository.ClosedRepositoryException (GetViewData.Connection.Session, GetViewData.Connection.RepositoryIdentifier));
                }

            string [] classIncCriteria = null;
            string [] classExcCriteria = null;
            // Both filters stay null when there is no context data or the keys are absent. Derived
            // view builders receive them as given.
            if (null != GetViewData.ContextData)
                {
                GetViewData.ContextData.TryGetValueAs<string[]> ("ObjectClassInclude", out classIncCriteria);
                GetViewData.ContextData.TryGetValueAs<string []> ("ObjectClassExclude", out classExcCriteria);
                }

            Logger.Instance.debug ("Node class type: " + navNode.Key.ClassName);

            // A null result leaves any content groups already on the view in place. The field and
            // sort passes below then work on those existing groups.
            IEnumerable<ContentGroup> groups = GetView (ecView, navNode, classIncCriteria, classExcCriteria);
            if (null != groups)
                ecView.ContentGroups = new List<ContentGroup> (groups);
            // This runs after the groups are built because sizing needs their FieldDisplayInfos
            // and Queries. UpdateSortCriteria comes last because m_calculatedSortColumns is only
            // filled while derived classes call GetViewDisplayInfo during view construction.
            UpdateFieldDisplayInfos (GetViewData.Connection, ecView.ContentGroups);
            UpdateSortCriteria (ecView.ContentGroups);
            }

        // Copies the same sort list into the "SortColumns" custom attribute of every group,
        // recursing depth-first into nested groups. Nothing is written when no sort order was
        // calculated.
        private void UpdateSortCriteria (IEnumerable<ContentGroup> ContentGroups)
            {
            if (ContentGroups == null || m_calculatedSortColumns == null)
                return;

            foreach (ContentGroup contentGroup in ContentGroups)
                {
                contentGroup.CustomAttributes["SortColumns"] = m_calculatedSortColumns;
                UpdateSortCriteria (contentGroup.ContentGroups);
                }
            }

        // Chooses the display type and forwards to the dispatching overload. A node whose instance
        // id is "NewInstance" always gets the "NewInstance" type, whatever the context says.
        // Otherwise the context's "DisplayType" is used, and the default applies when that key is
        // absent or there is no context at all.
        protected virtual IEnumerable<ContentGroup> GetView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            ECKey nodeKey = navNode.Key;
            string displayType = m_defaultDisplayType;

            var contextData = GetViewData.ContextData;
            if (null != contextData)
                {
                // new instance folders have their own query, in contrast to searches new instance does not exist
                // as a real node and so cannot have a context.
                if (nodeKey.InstanceId == "NewInstance")
                    displayType = "NewInstance";
                else if (!contextData.TryGetValueAs<string> ("DisplayType", out displayType))
                    displayType = m_defaultDisplayType;
                }

            return GetView (ecView, navNode, displayType, classIdsIn, classIdsEx);
            }
        // Dispatches on exact, case-sensitive display type strings. For example, "PropertyPane"
        // goes to GetPropertyPaneView. Any unrecognised type, or "Spatial" on a datasource without
        // spatial support, yields null, and the caller then keeps the view's existing groups.
        protected virtual IEnumerable<ContentGroup> GetView (ECView ecView, NavNode navNode, string displayType, string[] classIdsIn, string[] classIdsEx)
            {
            if (displayType == "FlexibleList")
                {
                return GetFlexibleListView (ecView, navNode, classIdsIn, classIdsEx);
                }
            if (displayType == "PropertyPane")
                {
                return GetPropertyPaneView (ecView, navNode, classIdsIn, classIdsEx);
                }
            else if (displayType == "NewInstance")
                {
                return GetNewInstanceView (ecView, navNode);
                }
            else if (displayType == "Spatial")
                {
                // This returns default view contents if spatial node and viewer are enabled.
                if (!DMSSpatialServerExtension.SpatialHelper.IsSpatiallyEnabledDatasource (GetViewData.Connection))
                    {
                    return null;
                    }
                return GetSpatialView (ecView, navNode, classIdsIn, classIdsEx);
                }

            return null;
            }

        // Default spatial content is empty (null). Derived classes override this to supply spatial
        // groups.
        protected virtual IEnumerable<ContentGroup> GetSpatialView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            return null;
            }

        // The base versions of this method and the two below throw, so a derived retriever must
        // override every display type it expects to be dispatched.
        protected virtual IEnumerable<ContentGroup> GetNewInstanceView (ECView ecView, NavNode navNode)
            {
            throw new Exception ("The method or operation is not implemented.");
            }

        protected virtual IEnumerable<ContentGroup> GetPropertyPaneView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            throw new Exception ("The method or operation is not implemented.");
            }

        protected virtual IEnumerable<ContentGroup> GetFlexibleListView (ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
            {
            throw new Exception ("The method or operation is not implemented.");
            }

        #region Utility
        // Locates the Bentley_DMS schema, version 1.0 or the latest write-compatible version, from
        // the connection's schema context. It then hands that schema to the recursive overload,
        // which looks up classes by name in it. With no groups, no schema lookup happens.
        protected virtual void UpdateFieldDisplayInfos (RepositoryConnection connection, IEnumerable<ContentGroup> contentGroups)
            {

            if (null == contentGroups)
                return;
            PersistenceService service = PersistenceServiceFactory.GetService ();
            Object context = service.GetSchemaContext (connection);
            IECSchema staticSchema = ECObjects.ECObjects.LocateSchema ("Bentley_DMS", 1, 0, SchemaMatchType.LatestWriteCompatible, null, context);
            UpdateFieldDisplayInfos (connection, staticSchema, contentGroups);
            }

        // Nested groups are processed before the group's own fields. Only fields typed as string
        // are touched, and each one is sized through SetFieldLength in one of two ways. If the
        // field has per-class entries, each entry whose key names a class in the static schema is
        // sized against that class. Otherwise the field is sized against the search classes of the
        // group's queries.
        protected virtual void UpdateFieldDisplayInfos (RepositoryConnection connection, IECSchema staticSchema, IEnumerable<ContentGroup> contentGroups)
            {
            if (null == contentGroups)
                return;
            foreach (ContentGroup contentGroup in contentGroups)
                {
                UpdateFieldDisplayInfos (connection, staticSchema, contentGroup.ContentGroups);

                if (contentGroup.FieldDisplayInfos != null)
                    {
                    foreach (FieldDisplayInfo fieldDisplayInfo in contentGroup.FieldDisplayInfos)
                        {
                        if (fieldDisplayInfo.Type == typeof (string))
                            {
                            if (0 < fieldDisplayInfo.FieldDisplayInfoTable.Count)
                                {
                                foreach (string tableName in fieldDisplayInfo.FieldDisplayInfoTable.Keys)
                                    {
                                    // Keys that do not name a class in the static DMS schema are
                                    // skipped, and their per-class entries keep their current
                                    // length.
                                    IECClass classDef = staticSchema.GetClass (tableName);
                                    if (null != classDef)
                                        {
                                        FieldDisplayInfo namedFieldDisplayInfo = fieldDisplayInfo.FieldDisplayInfoTable[tableName] as FieldDisplayInfo;

                                        SetFieldLength (connection, namedFieldDisplayInfo, classDef);
                                        }
                                    }
                                }
                            else if (null != contentGroup.Queries)
                                {
                                // Within each query, the search classes are tried in order until
                                // SetFieldLength reports success by returning true. The break only
                                // leaves the inner loop, so the next query is still tried and can
                                // size the same field again.
                                foreach (ECQuery query in contentGroup.Queries)
                                    {
                                    foreach (SearchClass searchClass in query.SearchClasses)
                                        {
                                        if (SetFieldLength (connection, fieldDisplayInfo, searchClass.Class))
                                            {
                                            break;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
        #endregion Utility
        #region Retriever Helpers

        internal DisplayClassPropertyList GetViewDisplayInfo (RepositoryConnection connection, IECSchema schema, WhereCriteria relatedViewCriteria, List<FieldDisplayInfo> fieldDisplayInfos)
            {
            return GetViewDisplayInfo (connection, schema, relatedViewCriteria, fieldDisplayInfos, null, false);
            }

        // Resolves the view to use and returns its display property list. The view is taken, in
        // order of priority, from the context's "PWViewTargetId" (unless ignoreContext), then from
        // the per-project map, then from the first DMSView matched by relatedViewCriteria. The
        // view's columns are read from the connection cache or queried and cached. Sort columns
        // are worked out as a side effect in m_calculatedSortColumns. If no view or no columns are
        // found, an empty list built on the connection is returned, and sorting falls back to the
        // context, the connection or the first visible field.
        internal DisplayClassPropertyList GetViewDisplayInfo (RepositoryConnection connection, IECSchema schema, WhereCriteria relatedViewCriteria, List<FieldDisplayInfo> fieldDisplayInfos, string projectInstanceId, bool ignoreContext)
            {
            DisplayClassPropertyList propList = new DisplayClassPropertyList (connection);
            PersistenceService pService = PersistenceServiceFactory.GetService ();
            UserSettings userSettings = UserSettings.GetInstance (connection);
            string viewId = null;
            Dictionary<string, string> projectToView = null;
            // The per-project map is only created and used when a project id is given. With a null
            // id, every run either takes the context view or queries DMSView again.
            if (null != projectInstanceId)
                {
                projectToView = GetViewData.Connection.ExtendedData.GetValueAs<Dictionary<string, string>> (PROJECTTOVIEW, null);
                if (null == projectToView)
                    {
                    projectToView = new Dictionary<string, string> ();
                    GetViewData.Connection.ExtendedDataValueSetter [PROJECTTOVIEW] = projectToView;
                    }
                }
            // it is important to let the client set the view to use for a project
            // little bit of a hack; use extended data value setter inside of the connection to carry values instead of context
            if (!ignoreContext && null != GetViewData.ContextData && GetViewData.ContextData.ContainsKey ("PWViewTargetId"))
                {
                viewId = GetViewData.ContextData.GetValueAs<string> ("PWViewTargetId", null);
                // Convert.ToInt32 needs a numeric id string: a non-numeric value throws
                // FormatException, while a null value gives 0. The chosen view also becomes the
                // user's active view, and it is remembered for the project so later calls without
                // the context key reuse it.
                userSettings.ActiveView = Convert.ToInt32 (viewId);
                if (null != projectToView)
                    projectToView [projectInstanceId] = viewId;
                }
            else if (null != projectToView && projectToView.ContainsKey (projectInstanceId))
                {
                viewId = projectToView [projectInstanceId];
                }
            else
                {
                ECQuery viewQuery = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery (schema, "DMSView");
                viewQuery.WhereClause = relatedViewCriteria;
                // A max-results argument of -1 is passed, and only the first returned instance's
                // id is used, so the order the query returns decides which view wins when several
                // match.
                using (QueryResults idOnly = pService.ExecuteQuery (GetViewData.Connection, viewQuery, -1))
                    {
                    if (null != idOnly && 0 < idOnly.Count)
                        {
                        viewId = idOnly [0].InstanceId;
                        if (null != projectToView)
                            projectToView [projectInstanceId] = viewId;
                        }
                    }
                }
            if (null != viewId)
                {
                // The cache key joins the view id with the user's active interface. For example,
                // view 12 under interface 3 is cached as "12_3", so the same view under another
                // interface is read and cached separately.
                string viewKey = string.Format ("{0}_{1}", viewId, userSettings.ActiveInterface);
                // look for view in cache
                Dictionary<string, CachedView> cachedViews = GetViewData.Connection.ExtendedData.GetValueAs<Dictionary<string, CachedView>> (VIEWSTOCOLUMNS, null);
                if (null == cachedViews)
                    {
                    cachedViews = new Dictionary<string, CachedView> ();
                    GetViewData.Connection.ExtendedDataValueSetter [VIEWSTOCOLUMNS] = cachedViews;
                    }

                CachedView cachedView = null;
                if (cachedViews.ContainsKey (viewKey))
                    {
                    cachedView = cachedViews [viewKey];
                    }
                else
                    {
                    // The column query selects the stored layout and sort settings of the columns
                    // related to this view through ViewColumns. The result is cached even when
                    // nothing was found, so a view without columns is not queried again on this
                    // connection.
                    cachedView = new CachedView ();
                    ECQuery viewColQuery = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery (schema, "DMSViewColumn");
                    Bentley.EC.Persistence.Query.QueryHelper.SelectProperties (viewColQuery, new string [] {"Name", "OrderNumber", "Alignment", "Width", "SortOrder", "SortDir", "MappedPropertyArray", "FieldName"});
                    ECQueryHelper.WhereRelatedExpressions (viewColQuery.WhereClause, schema, "ViewColumns", RelatedInstanceDirection.Reverse, "DMSView", new ECInstanceIdExpression (viewId));

                    using (QueryResults viewcols = pService.ExecuteQuery (GetViewData.Connection, viewColQuery, -1))
                        {
                        if (null != viewcols && 0 < viewcols.Count)
                            {
                            int colIndex = 0;
                            cachedView.Columns = new IECInstance [viewcols.Count];
                            // The array is sized from Count and then filled from all pages. This
                            // assumes Count covers every element that ElementsInAllPages yields.
                            foreach (var viewCol in viewcols.ElementsInAllPages)
                                {
                                cachedView.Columns [colIndex++] = viewCol;
                                }
                            }
                        }
                    cachedViews [viewKey] = cachedView;
                    }

                // A cached view with no columns is treated as no view at all: viewId is cleared so
                // the fallback sort resolution below runs.
                if (null != cachedView.Columns && 0 < cachedView.Columns.Length)
                    {
                    propList = FieldDisplayInfoHelper.ProcessViewColumns (GetViewData.Connection, cachedView, fieldDisplayInfos);
                    propList.CurrentViewId = viewId;
                    // Calculate sorting criteria
                    PrepareSortColumns (schema, pService, cachedView.Columns, cachedView.CachedColumns);
                    }
                else
                    viewId = null;
                }
            if (null == viewId)
                {
                // Without a usable view, a sort order supplied in the context is adopted and
                // stored on the connection. If the context has none, the order stored on the
                // connection by an earlier request is reused.
                if (null != GetViewData.ContextData && GetViewData.ContextData.TryGetValueAs<IEnumerable<OrderByItem>> ("SortColumns", out m_calculatedSortColumns))
                    {
                    GetViewData.Connection.ExtendedDataValueSetter ["SortColumns"] = m_calculatedSortColumns;
                    }
                else
                    {
                    m_calculatedSortColumns = GetViewData.Connection.ExtendedData.GetValueAs<IEnumerable<OrderByItem>> ("SortColumns", null);
                    }
                }

            FieldDisplayInfoHelper.UpdateSelectProperties (fieldDisplayInfos, propList);
            // Sort order fallback when nothing else applies: the first visible non-image field,
            // ascending.
            if (null == m_calculatedSortColumns)
                {
                // Set default sort columns if none calculated
                m_calculatedSortColumns = GetDefaultSortColumns (fieldDisplayInfos);
                }
            // Records the project id in the context only when the client has flagged
            // "PWNeedsViewQuery". A null project id is written as null.
            if (!ignoreContext && null != GetViewData.ContextData && GetViewData.ContextData.ContainsKey ("PWNeedsViewQuery"))
                GetViewData.ContextData ["PWViewProject"] = projectInstanceId;

            return propList;
            }
        // Returns a single ascending item for the first field that is visible and not an image.
        // For example, fields [Icon (image), Name, Size] give Name ascending. The method returns
        // null rather than an empty list when no field qualifies.
        private IEnumerable<OrderByItem> GetDefaultSortColumns (IEnumerable<FieldDisplayInfo> fieldDisplayInfos)
            {
            List<OrderByItem> defaultColumns = new List<OrderByItem> ();
            foreach (FieldDisplayInfo field in fieldDisplayInfos)
                {
                if (field.Visible && !field.IsImageField)
                    {
                    // Use first visible column as default
                    defaultColumns.Add (new OrderByItem (field.Name, true));
                    break;
                    }
                }
            return defaultColumns.Count > 0 ? defaultColumns : null;
            }

        // Decides the sort order for a view that has columns. A context sort order is adopted only
        // if at least one of its items names a column of this view. If an order is known, each
        // column's stored SortOrder and SortDir are rewritten to match it, and changed columns are
        // persisted. If no order is known, the order is rebuilt from the values stored on the
        // columns.
        private void PrepareSortColumns (IECSchema schema, PersistenceService persistenceService, IECInstance [/*of viewColumn*/] viewColumns, IEnumerable<CachedColumn> cachedFields)
            {
            IEnumerable<OrderByItem> sortOrder;
            // If there is a selection context, check whether it contains viewer sort criteria
            if (null != GetViewData.ContextData && GetViewData.ContextData.TryGetValueAs ("SortColumns", out sortOrder) && null != sortOrder)
                {
                // Set sort columns if none are calculated or if the sorting columns of the
                // selection context contain at least one field that is contained in this view.
                bool isUsable = false;
                // Any single match between a sort item and a cached column's field name is enough
                // to adopt the whole context order, including items that match no column of this
                // view.
                foreach (OrderByItem sortColumn in sortOrder)
                    {
                    foreach (CachedColumn field in cachedFields)
                        if (field.FieldInfo.Name == sortColumn.PropertyAccessor)
                            {
                            isUsable = true;
                            break;
                            }
                    if (isUsable)
                        {
                        m_calculatedSortColumns = sortOrder;
                        break;
                        }
                    }
                }

            if (null != m_calculatedSortColumns)
                {
                List <string> sortColumns = new List <string> ();
                foreach (var item in m_calculatedSortColumns)
                    sortColumns.Add (item.PropertyAccessor);

                // Each column gets its 1-based position in the sort order and a direction of 1 for
                // ascending or 0 for descending. Columns not in the order get 0. For example, with
                // [Name ascending, Size descending], the column "Size" becomes SortOrder 2 and
                // SortDir 0, and "Date" becomes SortOrder 0.
                bool changed = false;
                foreach (IECInstance viewColumn in viewColumns)
                    {
                    int sortOrderValue = 0;
                    int sortDir = 1;
                    string fieldName = viewColumn.ExtendedData ["Name"] as string;
                    if (sortColumns.Contains (fieldName))
                        {
                        foreach (OrderByItem sortColumn in m_calculatedSortColumns)
                            {
                            sortOrderValue++;
                            if (sortColumn.PropertyAccessor == fieldName)
                                {
                                sortDir = sortColumn.SortAscending ? 1 : 0;
                                break;
                                }
                            }
                        }
                    int oldSortOrderValue = viewColumn ["SortOrder"].IntValue;
                    // The direction is only compared for sorted columns. An unsorted column whose
                    // stored SortDir is 0 is not marked changed, but if it is rewritten for
                    // another reason its SortDir is reset to 1.
                    if (oldSortOrderValue != sortOrderValue ||((sortOrderValue > 0) && sortDir != viewColumn ["SortDir"].IntValue))
                        {
                        changed = true;
                        viewColumn ["SortOrder"].NativeValue = sortOrderValue;
                        viewColumn ["SortDir"].NativeValue = sortDir;
                        }
                    }
                // if changed persist changes to cached view column
                if (changed)
                    {
                    // persist the changes to the database if the sort orders are different
                    List<ECOperation> ops = new List<ECOperation>(new ECOperation[] {new Bentley.EC.Persistence.Operations.UpdateOperation ()});
                    // All view columns, changed or not, are wrapped in one result set and sent
                    // through a single update batch. Any per-instance result raised during the
                    // batch goes to the handler below, which throws.
                    BatchExecutionController <IECInstance> execution = new BatchExecutionController<IECInstance> (false);
                    execution.ExecutionResultAvailable += new EventHandler<ExecutionResultAvailableEventArgs<IECInstance>> (ExecutionController_ExecutionResultAvailable);
                    using (QueryResults cached = new QueryResults (GetViewData.Connection, viewColumns.Length, viewColumns.Length, new ForwardCursorDataSupplier<IECInstance> (viewColumns), Bentley.EC.Persistence.Query.QueryHelper.CreateQuery (schema, "DMSView")))
                        {
                        persistenceService.ExecuteOperations (GetViewData.Connection, cached, null, ops, LoadModifiers.None, WriteModifiers.None, execution);
                        }
                    }
                }
            else
                {
                // using calculated information, set the m_calculatedSortColumns
                SortedDictionary<int, OrderByItem> sortPairs = new SortedDictionary<int, OrderByItem> ();
                // Columns with a SortOrder above 0 are collected, keyed by that value. The
                // SortedDictionary returns them in ascending order, so stored values 2 and 1 give
                // the column with 1 first. Two columns with the same SortOrder make Add throw
                // ArgumentException.
                foreach (IECInstance viewColumn in viewColumns)
                    {
                    string fieldName = viewColumn.ExtendedData ["Name"] as string;
                    int sortOrderValue = viewColumn ["SortOrder"].IntValue;
                    if (sortOrderValue > 0)
                        {
                        bool sortAscending = 0 != viewColumn ["SortDir"].IntValue;
                        sortPairs.Add (sortOrderValue, new OrderByItem (fieldName, sortAscending));
                        }
                    }
                if (sortPairs.Count > 0)
                    {
                    List<OrderByItem> calculatedSortOrder = new List<OrderByItem>(sortPairs.Count);
                    m_calculatedSortColumns = calculatedSortOrder;
                    foreach (KeyValuePair<int, OrderByItem> item in sortPairs)
                        {
                        calculatedSortOrder.Add (item.Value);
                        }
                    }
                }
            }

        // Turns a reported batch result into an exception, carrying the message and inner
        // exception of the result's error. This stops the persistence run on the first result
        // raised.
        private void ExecutionController_ExecutionResultAvailable (object sender, ExecutionResultAvailableEventArgs<IECInstance> e)
            {
            throw new Exception (e.Result.Error.InnerException.Message, e.Result.Error.InnerException);
            }

        // Builds the document query in a fixed order: it selects the display properties for
        // "DMSDocument", copies the caller's criteria, adds related-class selections, and finally
        // applies sorting. CreateSortedQuery may return a new query object, and that returned
        // object is the one handed back.
        internal ECQuery GetDocumentQuery (WhereCriteria whereClause, List<FieldDisplayInfo> fieldDisplayInfos, DisplayClassPropertyList dispClass2Properties)
            {
            ECQuery documentQuery = null;
            PersistenceService pService = PersistenceServiceFactory.GetService ();
            Object context = pService.GetSchemaContext (GetViewData.Connection);
            IECSchema staticSchema = ECObjects.ECObjects.LocateSchema ("Bentley_DMS", 1, 0, SchemaMatchType.LatestWriteCompatible, null, context);
            IECClass documentClass = staticSchema.GetClass ("DMSDocument");

            documentQuery = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery (staticSchema, context, "DMSDocument");
            DisplayClassProperties classProperties = dispClass2Properties ["DMSDocument"];
            ECQueryHelper.SelectProperties (documentQuery, classProperties.Properties);
            AddWhereCriteria (documentQuery.WhereClause, whereClause);
            classProperties.AddedRelatedClasses (documentQuery);
            documentQuery = CreateSortedQuery (documentQuery, documentClass, fieldDisplayInfos);
            return documentQuery;
            }

        // Appends criteria in order and copies the logical operator before each criterion after
        // the first. The operator indices are the same in both lists, so the operators are
        // reproduced exactly only when the destination starts empty.
        internal static void AddWhereCriteria (WhereCriteria queryCriteria, WhereCriteria criteria)
            {
            for (int ii = 0; ii < criteria.Count; ii++)
                {
                queryCriteria.Add (criteria [ii]);
                if (ii > 0)
                    {
                    queryCriteria.SetLogicalOperatorBefore (ii, criteria.GetLogicalOperatorBefore (ii));
                    }
                }
            }

        // Translates display-level sort items into class-specific property accessors, keeping each
        // item's direction. For example, a sort on field "Title" whose per-class table maps the
        // class name to an entry with accessor "Description" becomes a sort on "Description".
        // Items with no matching field, or with no entry for this class, are dropped. If nothing
        // maps, the method returns null.
        protected internal List<OrderByItem> MapSortColumns (List<FieldDisplayInfo> fieldDisplayInfos, IECClass classDef, IEnumerable<OrderByItem> unmappedList)
            {
            if (null == unmappedList)
                return null;
            List<OrderByItem> mappedSortColumns = new List<OrderByItem> ();
            foreach (OrderByItem sortItem in unmappedList)
                foreach (FieldDisplayInfo fieldDisplayInfo in fieldDisplayInfos)
                    {
                    if (fieldDisplayInfo.Name == sortItem.PropertyAccessor)
                        {
                        if (null == fieldDisplayInfo.FieldDisplayInfoTable || !fieldDisplayInfo.FieldDisplayInfoTable.Contains (classDef.Name))
                            break;

                        mappedSortColumns.Add (new OrderByItem ((fieldDisplayInfo.FieldDisplayInfoTable [classDef.Name] as FieldDisplayInfo).PropertyAccessor, sortItem.SortAscending));

                        break;
                        }
                    }
            return mappedSortColumns.Count <= 0 ? null : mappedSortColumns;
            }

        protected internal ECQuery CreateSortedQuery (ECQuery query, IECClass classDef, List<FieldDisplayInfo> fieldDisplayInfos)
            {
            IEnumerable<OrderByItem> sortColumns = m_calculatedSortColumns;
            // If no order was calculated and the context explicitly holds a null "SortColumns"
            // value, the query is sorted without mapped columns. In every other case, the
            // calculated order, or the context order found here, is mapped to the class before
            // sorting.
            if (null == sortColumns && null != GetViewData.ContextData && GetViewData.ContextData.TryGetValueAs ("SortColumns", out sortColumns) && null == sortColumns)
                {
                return PWViewHelper.CreateSortedQuery (query);
                }
            return PWViewHelper.CreateSortedQuery (MapSortColumns (fieldDisplayInfos, classDef, sortColumns), classDef, query);
            }

        // Builds a flexible-list group for audit trail records with six columns. The query selects
        // the five matching record properties plus the related user's name, which feeds the
        // UserName accessor. Document and folder nodes restrict the records through their
        // audit-trail relationship to the node's key. Nodes of any other class get the query with
        // no relationship filter.
        protected internal ContentGroup GetAuditTrailContentGroup (IECSchema schema, NavNode navNode)
            {
            ContentGroup auditTrailGroup = new ContentGroup ();
            auditTrailGroup.DisplayType = "FlexibleList";
            auditTrailGroup.Name = "AuditTrail";
            auditTrailGroup.Label = LocalizedStrings.ContentGroupLabel_AuditTrailTab ;
            // query is set
            auditTrailGroup.Queries = new List<ECQuery> ();
            auditTrailGroup.FieldDisplayInfos = new List<FieldDisplayInfo> ();
            // Only init the flexible list with minimal criteria
            FieldDisplayInfo fieldDisplayInfo = new FieldDisplayInfo ("ObjectName", LocalizedStrings.FieldLabel_ObjectName , true, true,
                "ObjectName", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof (string));
            auditTrailGroup.FieldDisplayInfos.Add (fieldDisplayInfo);
            fieldDisplayInfo = new FieldDisplayInfo ("ActionName", LocalizedStrings.FieldLabel_ActionName, true, true, "Action", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof (string));
            auditTrailGroup.FieldDisplayInfos.Add (fieldDisplayInfo);
            fieldDisplayInfo = new FieldDisplayInfo ("DateTime", LocalizedStrings.FieldLabel_DateTime, true, true, "Date", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof (DateTime));
            auditTrailGroup.FieldDisplayInfos.Add (fieldDisplayInfo);
            fieldDisplayInfo = new FieldDisplayInfo ("UserName", LocalizedStrings.FieldLabel_UserName, true, true, "AuditTrailRecordUser:0:DMSUser.Name", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof (string));
            auditTrailGroup.FieldDisplayInfos.Add (fieldDisplayInfo);
            fieldDisplayInfo = new FieldDisplayInfo ("ExtraInfo", LocalizedStrings.FieldLabel_AdditionalData, true, true, "ExtraInfo", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof (string));
            auditTrailGroup.FieldDisplayInfos.Add (fieldDisplayInfo);
            fieldDisplayInfo = new FieldDisplayInfo ("Comments", LocalizedStrings.FieldLabel_Comments, true, true, "Comment", PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION, typeof (string));
            auditTrailGroup.FieldDisplayInfos.Add (fieldDisplayInfo);
            // Simple query
            ECQuery auditTrailRecordQuery = Bentley.EC.Persistence.Query.QueryHelper.CreateQuery (schema, "DMSAuditTrailRecord");
            Bentley.EC.Persistence.Query.QueryHelper.SelectProperties (auditTrailRecordQuery, new string[] {"ObjectName", "Action", "Date", "ExtraInfo", "Comment"});
            Bentley.EC.Persistence.Query.QueryHelper.SelectRelatedProperties (auditTrailRecordQuery, schema, "AuditTrailRecordUser", RelatedInstanceDirection.Forward, "DMSUser", "Name");

            string relationship = null;
            string className = null;
            if ("DMSDocument".Equals (navNode.Key.ClassName))
                {
                relationship = "DocumentAuditTrail";
                className = "DMSDocument";
                }
            else if ("DMSFolder".Equals (navNode.Key.ClassName))
                {
                relationship = "ProjectAuditTrail";
                className = "DMSFolder";
                }
            if (null != relationship)
                {
                ECQueryHelper.WhereRelatedExpressions (auditTrailRecordQuery.WhereClause, schema, relationship, RelatedInstanceDirection.Reverse, className, new ECKeyExpression (navNode.Key));
                }

            auditTrailGroup.Queries.Add (auditTrailRecordQuery);

            return auditTrailGroup;
            }
        // Common method for Handling the Add and Remove functions for required fields.
        protected void AddRequiredProperties (List<FieldDisplayInfo> fieldDisplayInfos)
            {
            // Delegates to the helper with the connection and required-field list captured at
            // construction, passing false for the helper's final flag.
            FieldDisplayInfoHelper.AddRequiredProperties (this.m_viewData.Connection, fieldDisplayInfos, this.m_viewData.RequiredFields, false);
            }

        // Returns the id of the first instance related through the given relationship, direction
        // and class, or null when there is none. Any further related instances are ignored.
        protected static string GetRelatedInstanceId (IECInstance instance, RelatedClassSpecifier relatedClass)
            {
            foreach (IECInstance relInst in instance.GetRelationshipInstances().GetRelatedInstances (relatedClass.RelationshipClass, relatedClass.RelatedDirection, relatedClass.RelatedClass))
                return relInst.InstanceId;
            return null;
            }
        #endregion Retriever Helpers
        }
    }
