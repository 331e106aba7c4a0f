// The DMS server extension's own contracts, whose declarations were missing: the request handlers that the class
// factory creates per EC class, the executors of operations, and the result buffers they read.
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

// The in-DMS providers (032) call the DMS server API through the declarations of Module1.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Bentley.ECOM.ProjectWiseProvider.OnDms")]

namespace DMSServerExtension
{
    /// <summary>A result buffer of the DMS server API: rows of numbered columns.</summary>
    public unsafe interface IDmsBuffer
    {
        _DMSBUFFER* GetBuffer();
        uint GetCount();
        int GetNumericProperty(int lPropId, uint ulIdx);
        ulong GetUint64Property(int lPropId, uint ulIdx);
        char* GetStringProperty(int lPropId, uint ulIdx);
        _GUID* GetGuidProperty(int lPropId, uint ulIdx);
    }

    /// <summary>Answers a query for the instances of one class.</summary>
    public interface IQueryRequestHandler : Bentley.EC.Persistence.Query.Handlers.IQueryRequestHandler
    {
        ArrayListDataSupplier ExecuteQuery(WhereCriteria whereCriteria, ref int pTotalCount);
    }

    public interface IQueryRequestHandlerClassFactory
    {
        IQueryRequestHandler Create(QueryInformation requestParams, IECClass classInfo, SelectCriteria selectCriteria);
    }

    /// <summary>Finds the instances related to one row of a result buffer.</summary>
    public interface IRelationshipRequestHandler
    {
        ArrayListDataSupplier ExecuteQuery(IDmsBuffer resultSet, int index, IECInstance resultInstance);
    }

    /// <summary>Carries out a sequence of operations on instances of one class.</summary>
    public interface IOperationsExecutor
    {
        void ExecuteOperations(IList<IECInstance> instances, IList<ECOperation> operationSequence);
    }

    public interface IOperationsExecutorClassFactory
    {
        IOperationsExecutor Create(ExecutionData executionData);
    }

    /// <summary>What a query request carries down to the handlers of its classes.</summary>
    public struct QueryInformation
    {
        public QueryInformation(RepositoryConnection connection, IECSchema schema, IExtendedParameters queryExtendedData,
            IExtendedParameters operationContextData, int limitTo, IExtendedParameters queryExtendedDataSetter, LoadModifiers modifiers)
        {
            Connection = connection;
            Schema = schema;
            QueryExtendedData = queryExtendedData ?? ExtendedParameters.Create();
            OperationContextData = operationContextData;
            LimitTo = limitTo;
            QueryExtendedDataSetter = queryExtendedDataSetter;
            Modifiers = modifiers ?? LoadModifiers.None;
        }

        public RepositoryConnection Connection;
        public IECSchema Schema;
        public IExtendedParameters QueryExtendedData;
        public IExtendedParameters OperationContextData;
        public int LimitTo;
        public IExtendedParameters QueryExtendedDataSetter;
        public LoadModifiers Modifiers;
    }

    /// <summary>Reports an error of one operation of a batch without ending the batch.</summary>
    public interface IExecutionStatusController
    {
        void ReportError(System.Exception error);
    }

    /// <summary>Reports the errors of one operation on one instance to the batch's controller.</summary>
    public class ExecutionStatusController : IExecutionStatusController
    {
        private readonly string m_pluginId;
        private readonly BatchExecutionController<IECInstance> m_controller;
        private readonly IList<ECOperation> m_operations;
        private readonly int m_index;
        private readonly IECInstance m_instance;

        public ExecutionStatusController(string pluginId, BatchExecutionController<IECInstance> controller, IList<ECOperation> operations, int index, IECInstance instance)
        {
            m_pluginId = pluginId;
            m_controller = controller;
            m_operations = operations;
            m_index = index;
            m_instance = instance;
        }

        public void ReportError(System.Exception error)
        {
            m_controller.RaiseExecutionResultAvailable(new ExecutionResult<IECInstance>(m_operations, m_instance, new ExecutionError(m_index, error), m_pluginId));
        }
    }
}
