/*
 * Passes a batch of operations on ODS-instance-to-Project relationship instances to
 * ODSApi.ExecuteOdsInstanceProjectRelationshipOperations. It uses the ExecutionData given at
 * construction. Any exception from that call comes back as a BatchExecutionTerminatedException
 * whose inner exception is the original.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using DocGuid = System.Guid;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Operations;
using ECProperty = Bentley.ECObjects.Schema.ECProperty;
using ECClass = Bentley.ECObjects.Schema.ECClass;
using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>
    /// The OdsInstanceProjectExecuteHandler is used to execute "Planning" write to ODS backed instance
    ///  Project instance. This is the EXECUTE that handles this write
    /// </summary>
    public class OdsInstanceProjectExecuteHandler : IOperationsExecutor
    {
        private ExecutionData m_executionData;
        public OdsInstanceProjectExecuteHandler(ExecutionData executionData)
        {
            m_executionData = executionData;
        }

		public virtual void ExecuteOperations(IList<IECInstance> instances, IList<ECOperation> operationSequence)
		{
            try
            {
                var executionData = m_executionData;
                // Only the connection and the batch controller are taken from the execution data.
                // Comments, load and write modifiers and context data are not passed on for these
                // relationship writes.
                ODSApi.ExecuteOdsInstanceProjectRelationshipOperations(executionData.Connection, instances,
                                                                       operationSequence,
                                                                       executionData.BatchExecutionController);
            }
            catch (Exception exc)
            {
                throw new BatchExecutionTerminatedException("Failed to execute operations on ODS instance to Project relationship instances", exc);
            }
        }
    }
}
