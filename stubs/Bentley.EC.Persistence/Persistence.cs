// Stand-in for the maker's Bentley.EC.Persistence library (not served): the persistence service that the framework
// routes to the provider of a connection's plug-in, the provider base class, results and operations.
using System;
using System.Collections.Generic;
using System.Data;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.EC.Persistence.Query;

namespace Bentley.EC.Persistence
{
    /// <summary>What a load brings besides the instances: a set of flags.</summary>
    public sealed class LoadModifiers
    {
        private readonly int m_flags;

        private LoadModifiers(int flags)
        {
            m_flags = flags;
        }

        public static readonly LoadModifiers None = new LoadModifiers(0);
        public static readonly LoadModifiers ExtendedPropertyValues = new LoadModifiers(1);
        public static readonly LoadModifiers IncludeStreamDescriptor = new LoadModifiers(2);
        public static readonly LoadModifiers Derived = new LoadModifiers(4);
        public static readonly LoadModifiers Parent = new LoadModifiers(8);
        public static readonly LoadModifiers PrepareAdditionalInstances = new LoadModifiers(16);
        /// <summary>The related search is applied at the closure of the relationship, recursively, or half-eagerly.</summary>
        public static readonly LoadModifiers AtClosure = new LoadModifiers(32);
        public static readonly LoadModifiers Recursively = new LoadModifiers(64);
        public static readonly LoadModifiers SemiEager = new LoadModifiers(128);

        public static LoadModifiers operator |(LoadModifiers a, LoadModifiers b) => new LoadModifiers((a?.m_flags ?? 0) | (b?.m_flags ?? 0));
        public static LoadModifiers operator &(LoadModifiers a, LoadModifiers b) => new LoadModifiers((a?.m_flags ?? 0) & (b?.m_flags ?? 0));
        public static implicit operator int(LoadModifiers modifiers) => modifiers?.m_flags ?? 0;
        public override bool Equals(object obj) => obj is LoadModifiers && ((LoadModifiers)obj).m_flags == m_flags;
        public override int GetHashCode() => m_flags;
    }

    [Flags]
    public enum WriteModifiers { None = 0 }

    public static class Utility
    {
        public const string TYPESYSTEM_ECOBJECTS = "ECObjects";

        public static ECTypedKey CreateECObjectsKey(string schemaName, string className, string instanceId)
        {
            return new ECTypedKey(TYPESYSTEM_ECOBJECTS, schemaName, className, instanceId);
        }

        public static ECTypedKey CreateECObjectsKey(IECInstance instance)
        {
            return CreateECObjectsKey(instance.ClassDefinition.Schema?.Name, instance.ClassDefinition.Name, instance.InstanceId);
        }
    }

    /// <summary>The instances that a query returns.</summary>
    public class QueryResults : PageableContainer<IECInstance>
    {
        public QueryResults(object owner, int count, int pageSize, IPageableContainerDataSupplier<IECInstance> supplier)
            : base(owner, count, pageSize, supplier)
        {
        }

        /// <summary>The results of the query given.</summary>
        public QueryResults(object owner, int count, int pageSize, IPageableContainerDataSupplier<IECInstance> supplier, ECQuery query)
            : this(owner, count, pageSize, supplier)
        {
            Query = query;
        }

        public ECQuery Query { get; }

        /// <summary>Adds an instance as a row of the table named after its class, a column per property value.</summary>
        public static void AddElementToDataset(ECQuery query, IECInstance instance, DataSet dataSet)
        {
            string tableName = instance.ClassDefinition.Name;
            DataTable table = dataSet.Tables.Contains(tableName) ? dataSet.Tables[tableName] : dataSet.Tables.Add(tableName);
            if (!table.Columns.Contains("InstanceId"))
                table.Columns.Add("InstanceId");
            DataRow row = table.NewRow();
            row["InstanceId"] = instance.InstanceId;
            foreach (IECProperty property in instance.ClassDefinition)
            {
                IECPropertyValue value = instance.GetPropertyValue(property.Name);
                if (!table.Columns.Contains(property.Name))
                    table.Columns.Add(property.Name);
                if (value != null && !value.IsNull)
                    row[property.Name] = value.StringValue;
            }
            table.Rows.Add(row);
        }
    }

    /// <summary>The modifiers of a related search, as the query handlers name them.</summary>
    public static class RequestModifier
    {
        public static readonly LoadModifiers AtClosure = LoadModifiers.AtClosure;
        public static readonly LoadModifiers Recursively = LoadModifiers.Recursively;
        public static readonly LoadModifiers SemiEager = LoadModifiers.SemiEager;
    }

    public partial class ChangeSet : List<IECInstance>
    {
    }

    public partial class PersistenceServicePolicy : ServicePolicy
    {
        public PersistenceServicePolicy(ECPolicyEnforcement enforcement = ECPolicyEnforcement.MergeWithLowerPolicyEnforcement)
            : base(enforcement)
        {
        }
    }

    /// <summary>The base of a plug-in's persistence provider, which the framework loads.</summary>
    public abstract class PersistenceProvider
    {
        public abstract ECPluginIdentifier GetECPluginIdentifier(ECSession session);

        public virtual QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
        {
            throw new NotSupportedException();
        }

        public virtual ICollection<QueryResults> ExecuteQueries(RepositoryConnection connection, IEnumerable<ECQuery> queries, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
        {
            List<QueryResults> results = new List<QueryResults>();
            foreach (ECQuery query in queries)
                results.Add(ExecuteQuery(connection, query, pageSize, loadModifiers, extendedParameters));
            return results;
        }

        public virtual void ExecuteOperations(RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            throw new NotSupportedException();
        }

        public virtual void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            throw new NotSupportedException();
        }

        public virtual void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            throw new NotSupportedException();
        }

        public virtual string[] GetLocalSchemaNames(RepositoryConnection connection) => new string[0];

        public virtual IECSchema GetSchema(RepositoryConnection connection, string schemaFullName) => null;

        public virtual void ImportSchema(RepositoryConnection connection, IECSchema schema, IExtendedParameters extendedParameters)
        {
            throw new NotSupportedException();
        }

        public virtual void UpdateSchema(RepositoryConnection connection, Bentley.ECObjects.Transformation.SchemaGraphNodeDictionary schemaGraph,
            Bentley.ECObjects.Transformation.SchemaMapCollection schemaMaps, bool deleteSchemasMarkedForDeletion, IExtendedParameters extendedParameters)
        {
            throw new NotSupportedException();
        }

        public virtual void GetProviderPolicy(PersistenceServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetRepositoryPolicy(PersistenceServicePolicy policy, RepositoryIdentifier repositoryIdentifier, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetRepositoryConnectionPolicy(PersistenceServicePolicy policy, RepositoryConnection connection, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetClassPolicy(PersistenceServicePolicy policy, RepositoryConnection connection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetInstancePolicy(PersistenceServicePolicy policy, RepositoryConnection connection, ECTypedKey ecTypedKey, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }

        public virtual void GetInstancePolicy(PersistenceServicePolicy policy, RepositoryConnection connection, IECInstance ecInstance, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
        {
        }
    }

    /// <summary>
    /// The framework's persistence service: routes each call to the loaded provider of the connection's plug-in.
    /// </summary>
    public class PersistenceService
    {
        private static readonly List<PersistenceProvider> s_providers = new List<PersistenceProvider>();

        /// <summary>Loads a provider, as the framework does for each [ECExtension] provider it finds.</summary>
        public static void RegisterProvider(PersistenceProvider provider)
        {
            lock (s_providers)
                s_providers.Add(provider);
        }

        protected static PersistenceProvider Find(RepositoryConnection connection) => Find(s_providers, connection);

        /// <summary>The provider of the connection's plug-in among those given.</summary>
        protected static PersistenceProvider Find(List<PersistenceProvider> providers, RepositoryConnection connection)
        {
            lock (providers)
            {
                PersistenceProvider provider = providers.Find(p => p.GetECPluginIdentifier(connection.Session).ECPluginID == connection.RepositoryIdentifier.ECPluginID);
                if (provider == null)
                    throw new InvalidOperationException("No persistence provider for " + connection.RepositoryIdentifier.ECPluginID);
                return provider;
            }
        }

        private static readonly List<PersistenceProvider> s_serverProviders = new List<PersistenceProvider>();

        /// <summary>Loads a provider into the DMS server's EC host, which the client reaches through PersistenceServiceProxy.</summary>
        public static void RegisterServerProvider(PersistenceProvider provider)
        {
            lock (s_serverProviders)
                s_serverProviders.Add(provider);
        }

        /// <summary>The provider that serves a connection: one of this host's.</summary>
        protected virtual PersistenceProvider Provider(RepositoryConnection connection) => Find(connection);

        internal static PersistenceProvider ServerProvider(RepositoryConnection connection) => Find(s_serverProviders, connection);

        public virtual void ImportSchema(RepositoryConnection connection, string pluginId, IECSchema schema, IExtendedParameters extendedParameters)
        {
            Provider(connection).ImportSchema(connection, schema, extendedParameters);
        }

        public virtual void UpdateSchema(RepositoryConnection connection, string pluginId, Bentley.ECObjects.Transformation.SchemaGraphNodeDictionary schemaGraph,
            Bentley.ECObjects.Transformation.SchemaMapCollection schemaMaps, bool deleteSchemasMarkedForDeletion, IExtendedParameters extendedParameters)
        {
            Provider(connection).UpdateSchema(connection, schemaGraph, schemaMaps, deleteSchemasMarkedForDeletion, extendedParameters);
        }

        /// <summary>The policy of a class: the assertions asked for, as the connection's provider answers them.</summary>
        public virtual PersistenceServicePolicy GetClassPolicy(RepositoryConnection connection, IECClass ecClass, IExtendedParameters extendedParameters, string[] policyAssertions)
        {
            PersistenceServicePolicy policy = new PersistenceServicePolicy(ECPolicyEnforcement.None);
            Provider(connection).GetClassPolicy(policy, connection, ecClass, policyAssertions, extendedParameters);
            return policy;
        }

        /// <summary>The schemas that the connection's provider knows, as a context to locate schemas in.</summary>
        public virtual IExtendedParameters GetSchemaContext(RepositoryConnection connection) => new ProviderSchemaLocater(Provider(connection), connection);

        /// <summary>Finds a schema among those that a provider lists for a connection ("Name.MM.mm").</summary>
        private class ProviderSchemaLocater : ExtendedParameters, IECSchemaLocater
        {
            private readonly PersistenceProvider m_provider;
            private readonly RepositoryConnection m_connection;

            public ProviderSchemaLocater(PersistenceProvider provider, RepositoryConnection connection)
            {
                m_provider = provider;
                m_connection = connection;
            }

            public IECSchema LocateSchema(string schemaName, int versionMajor, int versionMinor, SchemaMatchType matchType)
            {
                foreach (string fullName in m_provider.GetLocalSchemaNames(m_connection) ?? new string[0])
                {
                    if (!fullName.StartsWith(schemaName + ".", StringComparison.Ordinal))
                        continue;
                    IECSchema schema = m_provider.GetSchema(m_connection, fullName);
                    if (schema != null && schema.VersionMajor == versionMajor
                        && (matchType != SchemaMatchType.Exact || schema.VersionMinor == versionMinor))
                        return schema;
                }
                return null;
            }
        }

        public virtual IECSchema LocateSchema(RepositoryConnection connection, string schemaName, int versionMajor, int versionMinor, SchemaMatchType matchType)
        {
            return Bentley.ECObjects.ECObjects.LocateSchema(schemaName, versionMajor, versionMinor, matchType, null, GetSchemaContext(connection));
        }

        public virtual IECSchema LocateSchema(RepositoryConnection connection, string schemaFullName, SchemaMatchType matchType)
        {
            return Provider(connection).GetSchema(connection, schemaFullName);
        }

        public virtual string[] GetSchemaFullNames(RepositoryConnection connection) => Provider(connection).GetLocalSchemaNames(connection);

        public QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query)
        {
            return ExecuteQuery(connection, query, -1, LoadModifiers.None, null);
        }

        public QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, IExtendedParameters extendedParameters)
        {
            return ExecuteQuery(connection, query, pageSize, LoadModifiers.None, extendedParameters);
        }

        public virtual QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers = null, IExtendedParameters extendedParameters = null)
        {
            return Provider(connection).ExecuteQuery(connection, query, pageSize, loadModifiers, extendedParameters);
        }

        public virtual ICollection<QueryResults> ExecuteQueries(RepositoryConnection connection, IEnumerable<ECQuery> queries, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
        {
            return Provider(connection).ExecuteQueries(connection, queries, pageSize, loadModifiers, extendedParameters);
        }

        public virtual void ExecuteOperations(RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            Provider(connection).ExecuteOperations(connection, query, comments, operationSequence, loadModifiers, writeModifiers, batchExecutionController, extendedParameters);
        }

        public void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController)
        {
            ExecuteOperations(connection, container, comments, operationSequence, loadModifiers, writeModifiers, batchExecutionController, null);
        }

        public virtual void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            Provider(connection).ExecuteOperations(connection, container, comments, operationSequence, loadModifiers, writeModifiers, batchExecutionController, extendedParameters);
        }

        public virtual void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            Provider(connection).CommitChangeSet(connection, changeSet, comments, writeModifiers, preCommitSequence, postCommitSequence, batchExecutionController, extendedParameters);
        }
    }

    /// <summary>
    /// The client's proxy of the DMS server's persistence service: routes each call to the provider that the server's EC
    /// host loaded for the connection's plug-in (the server runs in this process).
    /// </summary>
    public class PersistenceServiceProxy : PersistenceService
    {
        protected override PersistenceProvider Provider(RepositoryConnection connection) => ServerProvider(connection);
    }

    public static class PersistenceServiceFactory
    {
        private static readonly PersistenceService s_service = new PersistenceService();

        public static PersistenceService GetService() => s_service;
    }
}

namespace Bentley.EC.Persistence.Operations
{
    /// <summary>An operation that a persistence provider carries out on the instances of a query.</summary>
    [Serializable]
    public abstract partial class PersistenceOperation : ECOperation
    {
    }

    /// <summary>Writes the instances' property values.</summary>
    [Serializable]
    public partial class UpdateOperation : PersistenceOperation
    {
    }

    /// <summary>Fetches the file behind an instance to a local copy.</summary>
    [Serializable]
    public class RetrieveBackingFileOperation : PersistenceOperation
    {
        /// <summary>Where the provider put the local copy.</summary>
        public string LocalPath { get; set; }
    }

    /// <summary>Copies the file behind an instance to a place the caller names.</summary>
    [Serializable]
    public class ExportBackingFileOperation : PersistenceOperation
    {
        public ExportBackingFileOperation(string exportPath)
        {
            ExportPath = exportPath;
        }

        public string ExportPath { get; }
    }
}

namespace Bentley.EC.Persistence.FileSystemResource
{
    using Bentley.EC.Persistence.Operations;

    /// <summary>Fetches the files behind instances through the persistence service.</summary>
    public static class FileOperationHelper
    {
        /// <summary>
        /// Retrieves the instance's file to a local copy and returns its path: below the working directory where the
        /// provider recorded it in the instance, else where the operation says (null where it has none).
        /// </summary>
        public static string Retrieve(RepositoryConnection connection, IECInstance instance)
        {
            RetrieveBackingFileOperation operation = new RetrieveBackingFileOperation();
            ForwardCursorDataSupplier<IECInstance> supplier = new ForwardCursorDataSupplier<IECInstance>(new[] { instance });
            using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(connection, 1, 1, supplier))
            {
                PersistenceServiceFactory.GetService().ExecuteOperations(connection, container, null, new ECOperation[] { operation },
                    LoadModifiers.None, WriteModifiers.None, new BatchExecutionController<IECInstance>(true), null);
            }
            FileBackedDescriptor descriptor;
            if (NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(instance.ExtendedData, out descriptor))
                return System.IO.Path.Combine(new FileResourceManager(connection).WorkingDirectory, descriptor.RelativePath);
            return operation.LocalPath;
        }
    }
}
