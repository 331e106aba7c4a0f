// The halves of the request and execute handlers whose bodies were native.
using System;
using System.Collections.Generic;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Operations;

namespace DMSServerExtension
{
    public partial class DmsBufferRequestHandler
    {
        /// <summary>Resolves the joins of the criteria, loads the class's buffer and turns its rows into instances.</summary>
        protected override unsafe ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, ref int pTotalCount)
        {
            Dictionary<JoinRelationId, ArrayListDataSupplier> resolvedJoins = ResolveJoins(whereCriteria);
            _DMSBUFFER* hResultSet = null;
            try
            {
                return ExecutePreparedQuery(whereCriteria, resolvedJoins, ref pTotalCount, &hResultSet);
            }
            finally
            {
                if (null != hResultSet)
                    Module1.aaApi_DmsDataBufferFree(hResultSet);
            }
        }
    }

    public partial class OdsSearchRequestHandler
    {
        /// <summary>
        /// A saved search is a document of the saved-search folder: the criteria become criteria on those documents,
        /// and each document found becomes an instance of the saved-search class with the values of its properties.
        /// </summary>
        protected override ArrayListDataSupplier ExecutePreparedQuery(WhereCriteria whereCriteria, ref int pTotalCount)
        {
            IECClass documentClass = m_requestData.Schema["DMSDocument"];
            ArrayListDataSupplier documents = ExecuteQuery(documentClass, null, convertSavedSearchCriteriaToDocCriteria(whereCriteria));
            ArrayListDataSupplier searches = new ArrayListDataSupplier(documents.Count);
            foreach (IECInstance document in documents)
            {
                IECInstance search = m_classInfo.CreateInstance();
                search.InstanceId = document.GetAsString("DocGuid") ?? document.InstanceId;
                foreach (IECProperty property in m_classInfo)
                {
                    IECPropertyValue value = document.GetPropertyValue(property.Name);
                    if (null != value && !value.IsNull && null != documentClass[property.Name])
                        search[property.Name].NativeValue = value.NativeValue;
                }
                searches.Add(search);
            }
            pTotalCount = searches.Count;
            return searches;
        }
    }

    public partial class ViewExecuteHandler
    {
        /// <summary>Fills each view column's mapped properties: the operations on view columns prepare them for display.</summary>
        public virtual void ExecuteOperations(IList<IECInstance> instances, IList<ECOperation> operationSequence)
        {
            DmsUtility.DMSSession dmsSession = DMSRepositoryProvider.GetDMSSession(m_executionData.Connection, true);
            foreach (IECInstance instance in instances)
            {
                m_executionData.BatchExecutionController.ThrowIfCanceled();
                try
                {
                    ViewMapper.MapColumn(m_executionData.Connection, dmsSession, instance);
                }
                catch (Exception e)
                {
                    m_executionData.BatchExecutionController.RaiseExecutionResultAvailable(new ExecutionResult<IECInstance>(operationSequence, instance, new ExecutionError(0, e), m_executionData.Connection.RepositoryIdentifier.ECPluginID));
                }
            }
        }
    }
}

namespace DmsUtility
{
    /// <summary>Holds an object's monitor for the span of a using block.</summary>
    public sealed class @lock : IDisposable
    {
        private readonly object m_target;

        public @lock(object target)
        {
            m_target = target;
            System.Threading.Monitor.Enter(m_target);
        }

        public void Dispose()
        {
            System.Threading.Monitor.Exit(m_target);
        }
    }
}
