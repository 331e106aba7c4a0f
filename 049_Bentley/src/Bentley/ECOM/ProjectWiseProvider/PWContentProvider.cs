/*
 * Supplies presentation content for ProjectWise repository connections and answers content-event
 * hooks. GetContents checks its arguments and the connection, then picks a path from the nav node
 * and the content group's display type. A null node gets the navigation root's children; a
 * DMSCustomLink node shown in a web browser gets its URL from a query; an Image group gets one
 * thumbnail image key; any other group runs each of its queries. Every result goes into
 * resultContainers as a pageable container, and the summed item count is returned.
 * PWContentProviderPageableContainer wraps either query results, which it disposes, or a fixed
 * list of values.
 */
using System;
using System.Collections.Generic;

using Bentley.Collections;
using Bentley.ECSystem;
using Bentley.ECSystem.Databinding;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.PWProvider.Common;
using Bentley.EC.AbstractUI;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;

using Bentley.EC.Presentation;
using Bentley.EC.Presentation.CodedValue;
using Bentley.EC.Presentation.CodedValueSets;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Databinding;
using Bentley.EC.Presentation.Filtering;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.ResultSet;
using Bentley.EC.Presentation.SourceSpecification;
using Bentley.EC.Presentation.View;
using Bentley.EC.Presentation.WebLinks;
using Bentley.Exceptions;

namespace Bentley.ECOM.ProjectWiseProvider
{
    [ECExtension]
    public class ProjectWiseContentProvider : ContentProvider, IEventHookHandler
    {
        /// <summary>
        /// One of the two names returned by ApplicationTypes. EventCallback ignores events under
        /// this name and handles only content events.
        /// </summary>
        private const string PROVIDER_NAME = "ProjectWiseContentProvider";
        internal const string PW_RESULTS_TABLENAME = "PWQueryResults";

        /// <summary>
        /// Fetches the persistence service from the factory on first use and caches it in
        /// m_osServer. The lock covers only the read and the write, not the factory call, so two
        /// threads arriving together may each call the factory, and the later assignment is kept.
        /// </summary>
        private PersistenceService PersistenceService
        {
            get
            {
                lock (this)
                {
                    if (m_osServer != null)
                        return m_osServer;
                }

                PersistenceService osService = Bentley.EC.Persistence.PersistenceServiceFactory.GetService();
                lock (this)
                    m_osServer = osService;

                return osService;
            }
        }

        /// <summary>
        /// Returns the number of items placed into resultContainers, or 0 when no container is
        /// added. The caller must pass a non-null resultContainers, because the method only checks
        /// connection and contentGroup.
        /// </summary>
        public override int GetContents
        (
        RepositoryConnection connection,
        IList<ContentProviderPageableContainer> resultContainers,
        ContentGroup contentGroup, NavNode navNode, int pageSize, IExtendedParameters contextData
        )
        {
            Logger.Instance.debug("PWContentProvider.GetContents");

            if (null == connection)
                throw ThrowingPolicy.Apply(new System.ArgumentNullException("connection"));
            if (null == contentGroup)
                throw ThrowingPolicy.Apply(new System.ArgumentNullException("contentGroup"));

            // A connection that belongs to another plugin gets 0 without any exception, so its own
            // provider can answer instead.
            if (connection.RepositoryIdentifier.ECPluginID != GetECPluginIdentifier(connection.Session).ECPluginID)
                return 0;

            if (!RepositoryHelper.IsConnectionOpen(connection))
                throw ThrowingPolicy.Apply(new ClosedRepositoryException(connection.Session, connection.RepositoryIdentifier, connection.ConnectionInfo));

            // A null nav node stands for the repository root.
            if (navNode == null)
            {
                return GetRootContents(connection, resultContainers, contentGroup, pageSize, contextData);
            }

            //Only set the content if the nav node is a ProjectWise nav node.
            if (false == Utility.IsProjectWiseKey(navNode.Key))
            {
                return 0;
            }
            int totalCount = 0;
            QueryResults queryResults = null;

            #region WebBrowser
            // special handling for WebBrowser DisplayType. Extract URL from DMSCustomLink class
            if ((contentGroup.DisplayType == "WebBrowser"
                && ((ECKey)navNode.Key).ClassName == "DMSCustomLink"))
            {
                // Bentley_DMS must match version 1.0 exactly in this connection's schema context.
                object schemaContext = PersistenceService.GetSchemaContext(connection);
                IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, SchemaMatchType.Exact, null, schemaContext);
                ECQuery query = QueryHelper.CreateQuery(schema, schemaContext, new string[] { "DMSCustomLink" });
                QueryHelper.SelectProperties(query, new string[] { "URL" });

                // Narrows the query to the single instance that the nav node's key identifies.
                ExpressionBase[] expressions = new ExpressionBase[] {
                        new ECInstanceIdExpression(new string[]{((ECKey)navNode.Key).InstanceId}),
                };

                //this is a multiple property where expression 
                QueryHelper.WherePropertyExpressions(query, expressions);
                QueryResults queryResults1 = PersistenceService.ExecuteQuery(connection, query, -1);
                
                // The URL is copied out as a string before the using block ends, so the container
                // does not depend on the disposed results.
                using (queryResults1)
                {
                    if (queryResults1.Count == 0)
                        return 0;
                
                    IECInstance instance = queryResults1.GetElement(0);
                    IECPropertyValue propertyValue = instance["URL"];
                    // If the instance has no URL value, no container is added and 0 is returned.
                    if (propertyValue != null)
                    {
                            List<object> retVals = new List<object>();
                            retVals.Add(propertyValue.StringValue);
                            // One value with a page size of 1: the URL itself.
                            PWContentProviderPageableContainer pageableContainer =
                                new PWContentProviderPageableContainer(contentGroup, connection, retVals, 1, 1);
                            resultContainers.Add(pageableContainer);
                            totalCount = 1;
                    }
                }
            }
            #endregion WebBrowser
            #region thumbnail
            else if (contentGroup.DisplayType == "Image")
            {
                // this container requires a name/value pair with property name and value both being the 
                // part ID of this document that has an associated thumbnail.
                if (!contentGroup.CustomAttributes.Contains("PWThumbnail"))
                {
                    Logger.Instance.warning("no thumbnail provided by View Provider");
                    return 0;
                }
                List<object> retVals = new List<object>();
                // If the attribute is not a string, the as-cast makes objectId null.
                string objectId = contentGroup.CustomAttributes["PWThumbnail"] as string;
                ImageKey key = null;
                try
                {
                    ImageService imageService = ImageServiceFactory.GetService();
                    // check with cache to find whether the thumbnail is available in cache
                    ImageKey tempKey = new ImageKey(PWImageProvider.THUMBNAIL_TIMESTAMP, objectId);
                    // The null-conditional makes a missing image and a missing file name both give
                    // null, and both are treated as a cache miss.
                    string fileName = imageService.GetImage(connection, tempKey)?.SuggestedFileName;
                    // file name is not present means we don't have the thumbnail in cache so
                    if (fileName is null)
                        key = new ImageKey("pwthumb", PWImageProvider.KEY_NONE + "|" + connection.Session.UICulture.Name);
                    else
                    {
                        // On a cache hit, the key pairs the object id with the cached file name,
                        // for example "42|thumb.png".
                        key = new ImageKey("pwthumb", objectId + "|" + fileName);

                    }
                }
                catch (Exception e)
                {
                    Logger.Instance.debug("Thumbnail generation for document '{0}' failed. {1}", objectId, e.Message);
                    key = new ImageKey("pwthumb", PWImageProvider.KEY_ERROR);
                }
                // The display receives the key's string form, not an image.
                retVals.Add(key.ToString());
                PWContentProviderPageableContainer pageableContainer =
                    new PWContentProviderPageableContainer(contentGroup, connection, retVals, 1, 1);
                resultContainers.Add(pageableContainer);
                totalCount = 1;
            }
            #endregion 
            else
            {
                if (contentGroup.Queries == null)
                {
                    Logger.Instance.warning("contentGroup.Queries is null, returning 0");
                    return 0;
                }
                // One parameter set is shared by all queries, so the persistence layer can record
                // TruncatedCount in it. It copies contextData when given, or starts empty.
                var intermediateData = contextData != null ? ExtendedParameters.Create(contextData) : ExtendedParameters.Create();
                foreach (ECQuery query in contentGroup.Queries)
                {
                    // Passes twice the page size to the query; a page size of 50 passes 100.
                    queryResults = PersistenceService.ExecuteQuery(connection, query, 2 * pageSize, intermediateData);
                    if (queryResults != null)
                    {
                        // Null results are skipped. Otherwise each query's Count is added, so two
                        // queries returning 30 and 20 give 50.
                        totalCount += queryResults.Count;
                        PWContentProviderPageableContainer pageableContainer =
                            new PWContentProviderPageableContainer(contentGroup, connection, pageSize, queryResults);
                        resultContainers.Add(pageableContainer);
                    }
                }
                // Copies TruncatedCount onto the content group so callers can read it from the
                // group's custom attributes.
                if (intermediateData.ContainsKey("TruncatedCount"))
                {
                    contentGroup.CustomAttributes["TruncatedCount"] = intermediateData["TruncatedCount"];
                }
            }
            return totalCount;
        }

        /// <summary>
        /// Only the NavNodeContentGroup is filled at the root. Any other group adds nothing and
        /// returns 0.
        /// </summary>
        private int GetRootContents(RepositoryConnection connection, IList<ContentProviderPageableContainer> resultContainers,
               ContentGroup contentGroup, int pageSize, IExtendedParameters contextData)
        {
            int totalCount = 0;
            if (contentGroup.Name == "Bentley.EC.Presentation:NavNodeContentGroup")
            {
                // A null parent asks the navigation service for the root's children.
                PageableContainer<NavNode> ecChildren = NavigationServiceFactory.GetService().GetChildren(connection, null, pageSize, contextData);

                // Presents the NavNode elements from every page as plain objects for the forward
                // cursor, with ecChildren passed along as the second argument.
                ForwardCursorDataSupplier<object> dataSupplier = new ForwardCursorDataSupplier<object>(
                    EnumerableAdapter.Create<object, NavNode>(ecChildren.ElementsInAllPages), ecChildren);

                // Maps these results with NavNodeViewMapper, named by assembly and full type name,
                // rather than the ProjectWise dataset mapper.
                ContentProviderPageableContainer pageableContainer = new ContentProviderPageableContainer(contentGroup,
                                                                                                              connection,
                                                                                                              ecChildren.
                                                                                                                  Count,
                                                                                                              pageSize,
                                                                                                              dataSupplier,
                                                                                                              typeof(
                                                                                                                  NavNodeViewMapper
                                                                                                                  ).
                                                                                                                  Assembly.
                                                                                                                  GetName
                                                                                                                  ().Name,
                                                                                                              typeof(
                                                                                                                  NavNodeViewMapper
                                                                                                                  ).
                                                                                                                  FullName
                                                                                                              );

                resultContainers.Add(pageableContainer);

                totalCount = ecChildren.Count;
            }
            return totalCount;
        }

        public override ECPluginIdentifier GetECPluginIdentifier(Bentley.ECSystem.Session.ECSession ecSession)
        {
            return Utility.GetECPluginIdentifier(ecSession);
        }

        /// <summary>
        /// Names the two applications whose events EventCallback can receive.
        /// </summary>
        public string[] ApplicationTypes
        {
            get
            {
                return new string[] { PROVIDER_NAME, ContentEvent.APPLICATION };
            }
        }

        /// <summary>
        /// Content events go to HandleECContentEvent. Events for any other application return true
        /// and leave returnCode unchanged.
        /// </summary>
        public bool EventCallback(string application, int hookCode, object args, ref int returnCode)
        {
            if (ContentEvent.APPLICATION == application)
            {
                return HandleECContentEvent(hookCode, args, ref returnCode);
            }
            return true;
        }

        /// <summary>
        /// Shutdown sets returnCode to 1 and returns true. Every other hook code returns false and
        /// leaves returnCode unchanged.
        /// </summary>
        public bool HandleECContentEvent(int hookCode, object args, ref int returnCode)
        {
            switch (hookCode)
            {
                case (int)EventHooks.Shutdown:
                    returnCode = 1;
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Cached persistence service. PersistenceService reads and writes it under lock(this).
        /// </summary>
        private PersistenceService m_osServer;
    }

    /// <summary>
    /// A pageable container whose data the base class maps with PWElementToDatasetMapper, named by
    /// assembly and full type name.
    /// </summary>
    public class PWContentProviderPageableContainer : ContentProviderPageableContainer
    {
        /// <summary>
        /// Set only by the query-results constructor, so Dispose knows whether there are results to
        /// release.
        /// </summary>
        QueryResults m_osContainer = null;

        /// <summary>
        /// Takes its count from osContainer.Count and its data from the elements of every page.
        /// osContainer must not be null, because it is read inside the base-constructor call.
        /// </summary>
        public PWContentProviderPageableContainer(ContentGroup contentGroup, RepositoryConnection connection, int pageSize, QueryResults osContainer)
            : base(contentGroup, connection, osContainer.Count,
            pageSize,
            new ForwardCursorDataSupplier<object>(EnumerableAdapter.Create<object, IECInstance>(osContainer.ElementsInAllPages), osContainer),
            typeof(PWElementToDatasetMapper).Assembly.GetName().Name,
            typeof(PWElementToDatasetMapper).FullName
            )
        {
            m_osContainer = osContainer;
        }

        /// <summary>
        /// Wraps values already in memory. The caller gives count and pageSize, which GetContents
        /// sets to 1 and 1, and Dispose has nothing of its own to release.
        /// </summary>
        public PWContentProviderPageableContainer(ContentGroup contentGroup, RepositoryConnection connection, IEnumerable<object> enumerator, int count, int pageSize)
            : base(contentGroup, connection, count, pageSize, new ForwardCursorDataSupplier<object>(enumerator), typeof(PWElementToDatasetMapper).Assembly.GetName().Name,
                typeof(PWElementToDatasetMapper).FullName)
        {
        }

        /// <summary>
        /// Releases the query results whatever the value of disposing. Setting the field to null
        /// makes a second Dispose call skip them.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (m_osContainer != null)
            {
                m_osContainer.Dispose();
                m_osContainer = null;
            }
            base.Dispose(disposing);
        }
    }
}
