/*
 * Routes each persistence request on a repository connection to a proxy persistence service, once
 * it has confirmed that the connection belongs to this provider's plugin and is open. Every public
 * override except GetClassPolicy first calls IsSupportedConnection. For connections of other
 * plugins, the void methods do nothing and the query and schema methods return null. For a
 * supported connection, GetProxy finds the DMS session handle, makes it the current native session
 * and builds a fresh proxy by reflection. The call is then forwarded with its arguments unchanged.
 * GetClassPolicy uses its own checks and merges the proxy's policy into the caller's.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Transformation;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.Exceptions;
using DmsUtility;
using Bentley.CS.Shared;

namespace Bentley.CS.Client
    {
    [ECExtension]
    public class PersistenceProvider : SharedPersistenceProvider
        {
        private PersistenceService m_proxy;

        /// <summary>
        /// A new proxy is built on every call, so nothing is cached between requests. As a side
        /// effect, the current native session becomes that of the last connection a proxy was
        /// fetched for.
        /// </summary>
        private PersistenceService GetProxy (RepositoryConnection connection)
            {
            // The handle is read under the key DMSServerExtension.SessionHandle, with null passed
            // as the default.
            DMSSession dmsSession = connection.ExtendedData.GetValueAs<DMSSession>("DMSServerExtension.SessionHandle", null);
            if (dmsSession == null)
                {
                var connectionProvider = RepositoryConnectionServiceFactory.GetService ();
                // Falls back to this plugin's open connections in the same session, matched by
                // ConnectionID, for when the given connection object does not carry the handle
                // itself.
                foreach (var openConnection in connectionProvider.GetOpenConnections (connection.Session, Constants.PLUGIN_ID, null))
                    {
                    if (openConnection.ConnectionID == connection.ConnectionID)
                        {
                        dmsSession = openConnection.ExtendedData.GetValueAs<DMSSession>("DMSServerExtension.SessionHandle", null);
                        break;
                        }
                    }
                // With no handle from either source, the connection is treated as closed, and
                // ThrowingPolicy.Apply supplies the exception that is thrown.
                if (dmsSession == null)
                    throw ThrowingPolicy.Apply (new ClosedRepositoryException ("Dms session was not found in connection"));
                }

            // This must run before the forwarded call, so the handle is the current session when
            // the proxy is used.
            NativeMethods.aaApi_SetCurrentSession2 (dmsSession.Handle);
            // The proxy type is looked up by name in the assembly that defines PersistenceService
            // and created through its public parameterless constructor.
            System.Type rController = typeof(PersistenceService).Assembly.GetType ("Bentley.EC.Persistence.PersistenceServiceProxy");
            return (PersistenceService) rController.GetConstructor (Type.EmptyTypes).Invoke (null);
            }

        /// <summary>
        /// CommitChangeSet
        /// </summary>
        public override void CommitChangeSet (RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
            {
            if (IsSupportedConnection (connection))
                {
                // Every void override follows this pattern, so a connection of another plugin is
                // ignored without error.
                GetProxy (connection).CommitChangeSet (connection, changeSet, comments, writeModifiers, preCommitSequence, postCommitSequence, batchExecutionController, extendedParameters);
                }
            }

        /// <summary>
        /// ExecuteOperations
        /// </summary>
        public override void ExecuteOperations (RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
            {
            if (IsSupportedConnection (connection))
                {
                GetProxy (connection).ExecuteOperations (connection, query, comments, operationSequence, loadModifiers, writeModifiers, batchExecutionController, extendedParameters);
                }
            }

        /// <summary>
        /// ExecuteOperations
        /// </summary>
        public override void ExecuteOperations (RepositoryConnection connection, PageableContainer<IECInstance> container, string comments,
                                                IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
            {
            if (IsSupportedConnection (connection))
                {
                GetProxy (connection).ExecuteOperations (connection, container, comments, operationSequence, loadModifiers, writeModifiers, batchExecutionController, extendedParameters);
                }
            }

        /// <summary>
        /// ExecuteQueries
        /// </summary>
        public override ICollection<QueryResults> ExecuteQueries (RepositoryConnection connection, IEnumerable<ECQuery> queries, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
            {
            // Returns null, not an empty collection, when the connection belongs to another
            // plugin.
            return (IsSupportedConnection (connection))
                ? GetProxy (connection).ExecuteQueries (connection, queries, pageSize, loadModifiers, extendedParameters)
                : null;
            }

        /// <summary>
        /// ExecuteQuery
        /// </summary>
        public override QueryResults ExecuteQuery (RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
            {
            return (IsSupportedConnection (connection))
                ? GetProxy (connection).ExecuteQuery (connection, query, pageSize, loadModifiers, extendedParameters)
                : null;
            }

        /// <summary>
        /// GetLocalSchemaNames
        /// </summary>
        public override string[] GetLocalSchemaNames (RepositoryConnection connection)
            {
            // The names come from the proxy's GetSchemaFullNames, so they are full schema names.
            return (IsSupportedConnection (connection))
                ? GetProxy (connection).GetSchemaFullNames (connection)
                : null;
            }

        /// <summary>
        /// GetSchema
        /// </summary>
        public override IECSchema GetSchema (RepositoryConnection connection, string schemaFullName)
            {
            // LatestWriteCompatible is passed to the proxy as the rule for choosing among versions
            // of the named schema.
            return (IsSupportedConnection (connection))
                ? GetProxy (connection).LocateSchema (connection, schemaFullName, SchemaMatchType.LatestWriteCompatible)
                : null;
            }

        /// <summary>
        /// ImportSchema
        /// </summary>
        public override void ImportSchema (RepositoryConnection connection, IECSchema schema, IExtendedParameters extendedParameters)
            {
            if (IsSupportedConnection (connection))
                {
                // Passes Constants.PLUGIN_ID as the plugin identifier, while the support check
                // compares against GetECPluginIdentifier.
                GetProxy (connection).ImportSchema (connection, Constants.PLUGIN_ID, schema, extendedParameters);
                }
            }

        /// <summary>
        /// UpdateSchema
        /// </summary>
        public override void UpdateSchema (RepositoryConnection connection, SchemaGraphNodeDictionary schemaGraph, SchemaMapCollection schemaMaps, bool deleteSchemasMarkedForDeletion, IExtendedParameters extendedParameters)
            {
            if (IsSupportedConnection (connection))
                {
                // The schema graph, maps and deletion flag are forwarded unchanged, and this
                // provider does no schema comparison itself.
                GetProxy (connection).UpdateSchema (connection, Constants.PLUGIN_ID, schemaGraph, schemaMaps, deleteSchemasMarkedForDeletion, extendedParameters);
                }
            }

        /// <summary>
        /// GetClassPolicy
        /// </summary>
        public override void GetClassPolicy (PersistenceServicePolicy policy, RepositoryConnection connection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters extendedParams)
            {
            // Any null argument makes the call a silent no-op. Unlike the other overrides, no
            // open-state check runs here, and the plugin ID is compared with Constants.PLUGIN_ID
            // directly.
            if (null != (policy) && null != (connection) && null != (ecClass) && null != policyAssertions)
                {
                if (connection.RepositoryIdentifier.ECPluginID == Constants.PLUGIN_ID)
                    {
                    // The assertion collection is copied into an array because the proxy takes
                    // string[].
                    string[] assertions = new List<string> (policyAssertions).ToArray ();
                    PersistenceServicePolicy Policy = GetProxy (connection).GetClassPolicy (connection, ecClass, extendedParams, assertions);
                    // Merges the proxy's opt-in assertions into the policy object the caller
                    // passed in, which is the method's only output.
                    policy.AcquireOptInPolicyAssertions (Policy);
                    }
                }
            }

        private bool IsSupportedConnection (RepositoryConnection connection)
            {
            // An ordinal, case-sensitive comparison of plugin IDs, so a connection of another
            // plugin returns false without its state being queried.
            if (string.Equals (connection.RepositoryIdentifier.ECPluginID, GetECPluginIdentifier (connection.Session).ECPluginID))
                {
                // A connection of this plugin that is not Open is an error rather than something
                // to skip.
                if (RepositoryConnectionServiceFactory.GetService().GetState(connection, null) != ConnectionState.Open)
                    {
                    throw ThrowingPolicy.Apply (new ClosedRepositoryException ());
                    }
                else
                    {
                    return true;
                    }
                }
            else
                {
                return false;
                }
            }
        }
    }
