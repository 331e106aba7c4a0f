/*
 * Adds ordering to EC queries for ProjectWise list views. The caller's sort items come first,
 * followed by class-specific keys for documents, folders, custom links and saved queries. Each
 * call changes the given query in place and returns that same object.
 */
using System;
using System.Collections.Generic;
using Bentley.ECOM.PWProvider;
using Bentley.EC.Presentation.Tree;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Parameters;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.ECOM.ProjectWiseProvider
{
    public class PWViewHelper
        {
        /// <summary>
        /// For "DMSDocument" with no sort columns, the order becomes SetType (false), Name (true),
        /// OriginalNo (true), VersionNo (false). With one column, Size, it becomes SetType, Size,
        /// OriginalNo, VersionNo. A non-null but empty sequence counts as given, so no Name default
        /// is added.
        /// </summary>
        public static ECQuery CreateSortedQuery(IEnumerable<OrderByItem> sortColumns, IECClass classDef, ECQuery query)
            {
            if (sortColumns != null)
                {
                foreach (OrderByItem item in sortColumns)
                    {
                    query.OrderBy.Add(item);
                    }
                }

            if (classDef == null)
                {
                return query;
                }

            // The class name must match exactly and case-sensitively; any other class gets only
            // the caller's items.
            if (classDef.Name.Equals("DMSDocument"))
                {
                query.OrderBy.Insert(0, "SetType", false);

                //If there is no sort attribute, sort name by default.
                if (sortColumns == null)
                    {
                    query.OrderBy.Add("Name", true);
                    }

                query.OrderBy.Add("OriginalNo", true);
                query.OrderBy.Add("VersionNo", false);
                }
            else if (classDef.Name.Equals("DMSFolder"))
                {
                query.OrderBy.Insert(0, "Type", false);
                //If there is no sort attribute, sort name by default.
                if (sortColumns == null)
                    {
                    query.OrderBy.Add("Name", true);
                    }
                }
            else if (classDef.Name.Equals("DMSCustomLink") || classDef.Name.Equals("DMSSavedQuery"))
                {
                //If there is no sort attribute, sort name by default.
                if (sortColumns == null)
                    {
                    query.OrderBy.Add("Name", true);
                    }
                }
            return query;
            }

        public static ECQuery CreateSortedQuery(ECQuery query)
            {
            // Sorts by the first search class with no caller columns, so the Name default applies.
            return CreateSortedQuery(null, query.SearchClasses[0].Class, query);
            }
        }
    }
