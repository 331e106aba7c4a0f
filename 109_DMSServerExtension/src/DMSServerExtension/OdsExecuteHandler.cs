/*
 * Passes a batch of modifications on ODS-backed instances to ODSApi.ExecuteOperations, along with
 * the connection, comments, load and write modifiers, batch controller and context data from the
 * ExecutionData given at construction. Any exception from that call comes back wrapped in a
 * BatchExecutionTerminatedException, with the original as its inner exception.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.ECSystem.Operations;
using Bentley.ECObjects.Instance;

namespace DMSServerExtension
{
    /// <summary>
    /// The OdsExecuteHandler is used to execute "Modifications" (e.g., Write) to objects backed by ODS
    /// </summary>
    public class OdsExecuteHandler : IOperationsExecutor
    {
        /// <summary>
        /// Set once in the constructor and read at every call, so one handler reuses the same
        /// connection and modifiers for each batch it runs.
        /// </summary>
        private ExecutionData m_executionData;
        public OdsExecuteHandler(ExecutionData executionData)
        {
            m_executionData = executionData;
        }

		public virtual void ExecuteOperations(IList<IECInstance> instances, IList<ECOperation> operationSequence)
		{
            try
            {
                var executionData = m_executionData;
                ODSApi.ExecuteOperations(executionData.Connection, instances, executionData.Comments,
                                         operationSequence, executionData.LoadModifiers, executionData.WriteModifiers,
                                         executionData.BatchExecutionController, executionData.ContextData);
            }
            catch (Exception exc)
            {
                throw new BatchExecutionTerminatedException("Failed to execute operations on ODS-backed instances", exc);
            }
        }
    }
}
