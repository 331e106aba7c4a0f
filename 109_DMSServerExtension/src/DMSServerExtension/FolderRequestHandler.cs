using System;
using System.Collections.Generic;

using Bentley.Collections;
using Bentley.ECOM;
using Bentley.ECOM.ProjectWiseProvider;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

using Bentley.EC.Persistence.Query;

using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;

using Bentley.Logging;

namespace DMSServerExtension
{
    [ECExtension]
    public partial class FolderRequestHandler : DmsBufferRequestHandler
    {
        private struct PreparedQueryProperty
        {
            internal string name;
            internal int columnId;
            internal IPropertyProvider valueDelegate;
        }

        internal static char s_namePathSeparator = '\n';

        private List<PreparedQueryProperty> m_preparedProperties;

        public FolderRequestHandler(ref QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria)
            : base(ref requestParams, classInfo, selectCriteria, 18)
        {
        }


        unsafe protected override ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> pResolvedJoins, ref int pTotalCount, _DMSBUFFER** hResultSet)
        {
            if (IsTemplateRequested(whereCriteria))
            {
                return PrepareFolderTemplate(whereCriteria, pResolvedJoins);
            }

            DmsFindItemBuffer buffer = null;
            JoinRelationId keySavedQueryFolders = new JoinRelationId("SQueryFolders", RelatedInstanceDirection.Reverse);
            if (pResolvedJoins.ContainsKey(keySavedQueryFolders))
            {
                // use the pResolvedJoin to apply criteria BEFORE searching the folders - because a where modifier could be specified
                // this reduces the number of results from the saved query since the criteria applies to all children of the savedQuery
                buffer = LoadFromSavedQuery(pResolvedJoins, ref pTotalCount);
            }
            else
            {
                // perform the search with the where criteria applied
                buffer = ExecuteFolderSearch(whereCriteria, pResolvedJoins);
            }

            if (null != buffer)
            {
                IExtendedParameters requestCache = ExtendedParameters.Create();
                ArrayListDataSupplier container = FindItemResultsToResultArray(whereCriteria, buffer.GetResultBuffer(), buffer.GetResultColumns(), buffer.GetResultColumnCount(), buffer, ref pTotalCount, requestCache);
                buffer.Dispose();

                return ProcessResults(container, requestCache);
            }

            // try with a folder query - generates files in the response
            return ExecuteFolderQuery(whereCriteria, pResolvedJoins, ref pTotalCount, hResultSet);
        }

        protected override ArrayListDataSupplier ExecuteSimpleQuery(WhereCriteria whereCriteria)
        {
            ArrayListDataSupplier results = base.ExecuteSimpleQuery(whereCriteria);

            // check if no results found and the condition was a empty Id expression (e.g. where like "%")
            if (null == results || results.Count == 0)
            {
                if (IsInstanceIdExpressionEmpty(whereCriteria))
                {
                    // return empty container to stop triggering routing
                    if (null == results)
                    {
                        results = new ArrayListDataSupplier();
                    }
                    results.Flags["TopLevel"] = true; //mark as being the topmost form of the request (don't route)
                }
            }

            return results;
        }

        /// <summary>
        /// Return an array with a default folder
        /// </summary>
        private ArrayListDataSupplier PrepareFolderTemplate(WhereCriteria whereCriteria, Dictionary<JoinRelationId, ArrayListDataSupplier> resolvedJoins)
        {
            ArrayListDataSupplier results = new ArrayListDataSupplier(1);
            IECInstance newInstance = m_classInfo.CreateInstance();
            int parentFolderID = 0;

            JoinRelationId keyParentLink = new JoinRelationId("FolderParent", RelatedInstanceDirection.Forward);
            if (resolvedJoins.ContainsKey(keyParentLink))
            {
                parentFolderID = GetJoinInstanceID(resolvedJoins[keyParentLink]);
            }

            DmsFolderTemplateBuffer templateBuffer = new DmsFolderTemplateBuffer(m_connection, m_dmsSession.Handle, parentFolderID);
            newInstance.InstanceId = "-1";

            // Have to generate a new folder name
            newInstance.SetAsString("Name", DmsUtility.Utilities.GenerateNewFolderName(m_connection, parentFolderID.ToString()));

            // Mark the folder as a template folder so selecting join data for it will work appropriately
            newInstance.ExtendedDataValueSetter.Add("PWTemplateInstance", true);

            results.Add(newInstance);

            SelectJoinData(whereCriteria, templateBuffer, results, null);

            return results;
        }

    }
}
