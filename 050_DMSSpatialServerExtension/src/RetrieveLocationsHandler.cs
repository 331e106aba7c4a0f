/*
 * Wraps another operations executor and intercepts only RetrieveSpatialLocation. If the sequence
 * has no such operation, the whole call passes unchanged to the wrapped executor. If one is
 * present, it must be the only operation, and the instances then go to RetrieveLocations. A
 * default ExecuteHandler built from the stored ExecutionData is used only when no wrapped handler
 * was supplied.
 */
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Operations;
using DMSServerExtension;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.Exceptions;
using Bentley.ECOM.ProjectWiseProvider.Spatial;

namespace DMSSpatialServerExtension
    {
    public partial class RetrieveLocationsHandler: IOperationsExecutor
        {
        private ExecutionData m_executionData;
        private IOperationsExecutor m_defaultHandler;

        public RetrieveLocationsHandler (IOperationsExecutor wrappedHandler, ExecutionData executionData)
            {
            m_executionData = executionData;
            m_defaultHandler = wrappedHandler;
            }

        public virtual void ExecuteOperations (System.Collections.Generic.IList<IECInstance> instances, System.Collections.Generic.IList<Bentley.ECSystem.Operations.ECOperation> operationSequence)
            {
            bool containsSpatialOperation = false;
            foreach (ECOperation operation in operationSequence)
                {
                // IsInstanceOfType also matches subclasses of RetrieveSpatialLocation.
                if (typeof (RetrieveSpatialLocation).IsInstanceOfType (operation))
                    {
                    containsSpatialOperation = true;
                    break;
                    }
                }
            if (!containsSpatialOperation)
                {
                this.GetDefaultHandler().ExecuteOperations (instances, operationSequence);
                return;
                }
            // For example, a two-operation sequence holding one spatial retrieval throws here
            // before any operation runs.
            if (operationSequence.Count != 1)
                {
                throw (new ProgrammerException ("RetrieveSpatialLocation cannot be combined with any other operation")).Apply();
                }
            this.RetrieveLocations (instances, operationSequence);
            }
            
        /// <summary>
        /// The first call with no wrapped handler creates the ExecuteHandler and caches it in the
        /// field, so later calls reuse the same executor.
        /// </summary>
        protected virtual IOperationsExecutor GetDefaultHandler()
            {
            if (null == this.m_defaultHandler)
                {
                this.m_defaultHandler = new ExecuteHandler (this.m_executionData);
                }

            return this.m_defaultHandler;
            }
        }
    }
