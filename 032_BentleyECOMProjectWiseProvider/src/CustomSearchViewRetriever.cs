/*
 * Builds the single flexible-list content group shown for custom search results. It fills a list
 * of column descriptions, asks GetViewDisplayInfo which properties the current view shows for each
 * display class, and records the view id on the group. It then takes the queries stored in the
 * context data under the node's instance id and narrows each one to the properties and related
 * classes recorded for each of its search classes. The group returns those same query objects,
 * changed in place.
 */
using System;
using System.Collections.Generic;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.EC.AbstractUI;
using Bentley.EC.Persistence;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECObjects.Schema;

namespace Bentley.ECOM.ProjectWiseProvider
{
    /// <summary>
    /// This view retriever simply queries all the instances specified by the client, without any filtering of the view property list.
    /// </summary>
    class CustomSearchViewRetriever : BaseViewRetriever
    {
        /// <summary>
        /// The base retriever is told this retriever produces the FlexibleList presentation type.
        /// </summary>
        public CustomSearchViewRetriever(DMSServerExtension.GetViewData viewData)
            : base(viewData, PresentationViewTypes.FlexibleList)
        {
        }

        protected override System.Collections.Generic.IEnumerable<ContentGroup> GetFlexibleListView(ECView ecView, NavNode navNode, string[] classIdsIn, string[] classIdsEx)
        {
            ecView.Label = "Custom Search Results View";
            ContentGroup contentGroup = new ContentGroup();
            contentGroup.DisplayType = PresentationViewTypes.FlexibleList;
            contentGroup.Name = "SearchResultsList";
            contentGroup.Label = "Custom Search Results List";

            // construct the fieldInfos.
            List<FieldDisplayInfo> fieldInfos = new List<FieldDisplayInfo>();
            PersistenceService pService = PersistenceServiceFactory.GetService();
            // The schema context is obtained per connection and is needed to locate the
            // Bentley_DMS schema (version 1.0, latest write-compatible match).
            Object schemaContext = pService.GetSchemaContext(GetViewData.Connection);

            // get the Bentley_DMS schema
            IECSchema schema = Bentley.ECObjects.ECObjects.LocateSchema("Bentley_DMS", 1, 0, Bentley.ECObjects.Schema.SchemaMatchType.LatestWriteCompatible, null, schemaContext);
            // The required entries are added to fieldInfos before the same list is passed to
            // GetViewDisplayInfo.
            AddRequiredProperties(fieldInfos);

            // Use the current view.
            WhereCriteria AUIKeyCriteria = Utility.GetViewCriteria(schema, ((AUIDisplayItem)navNode).Key);
            DisplayClassPropertyList dispClass2Properties = GetViewDisplayInfo(GetViewData.Connection, schema, AUIKeyCriteria, fieldInfos);
            // The view id is exposed on the group's custom attributes under PWViewInstanceId.
            contentGroup.CustomAttributes[PropertyHelper.PWViewInstanceId] = dispClass2Properties.CurrentViewId;

            // select the query properties.
            IEnumerable<ECQuery> queries = (IEnumerable<ECQuery>)GetViewData.ContextData[((AUIDisplayItem)navNode).Key.InstanceId];
            DisplayClassProperties dispProp;
            foreach (ECQuery query in queries)
            {
                foreach (SearchClass sc in query.SearchClasses)
                {
                    // The DisplayClassPropertyList indexer creates and stores an empty entry for a
                    // class name it has not seen, so such a class gets an empty property list.
                    dispProp = dispClass2Properties[sc.Class.Name];
                    if (dispProp != null)
                    {
                        ECQueryHelper.SelectProperties(query, dispProp.Properties);
                        dispProp.AddedRelatedClasses(query);
                    }
                }
            }
            contentGroup.FieldDisplayInfos = fieldInfos;
            // The queries have already been modified in place above; only the list holding them is
            // new.
            contentGroup.Queries = new List<ECQuery>(queries);
            return new ContentGroup[] { contentGroup };
        }
    }
}
