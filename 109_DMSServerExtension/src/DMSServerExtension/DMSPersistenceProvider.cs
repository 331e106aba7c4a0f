using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml;

using Bentley.Collections;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.XML;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.ECSystem;
using Bentley.ECSystem.Configuration;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.Exceptions;

using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>
    /// Persistence provider implementation for DMS
    /// </summary>
    [ECExtension]
    public partial class DMSPersistenceProvider : PersistenceProvider
    {
        #region Fields
        /// <summary>
        /// Schema deserialized from the XML file in the constructor. It stays null when no schema
        /// file is found, and later class lookups such as m_staticSchema["DMSEnvironment"] or
        /// GetClass("ODSClass") depend on it being set.
        /// </summary>
        private IECSchema m_staticSchema;
        /// <summary>
        /// The two full schema names returned by GetLocalSchemaNames. They are assigned only after
        /// the static schema has been deserialized, so they are null whenever the constructor
        /// returned early.
        /// </summary>
        private string[] m_localSchemas = null;
        /// <summary>
        /// Flag cleared again at the start of the constructor, before any schema is read.
        /// </summary>
        private bool m_staticSchemaUpdated = false;
        #endregion

        #region Public Methods
        /// <summary>
        /// Leaves the instance exactly as given whatever the criteria say, so a caller asking for
        /// related data gets nothing added by this provider.
        /// </summary>
        public void Join(IECInstance instance, RelatedInstanceSelectCriteria join)
        {
            //We don't really have the ability to provide join data.  DMS objects are self-contained.
        }
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes a new instance of the DMSPersistenceProvider class.
        /// </summary>
        public DMSPersistenceProvider()
        {
            // Both objects are declared outside the try so that the finally block can close
            // whichever of them was opened, including when one of the early returns below leaves
            // the constructor.
            FileStream fileStream = null;
            ECSchemaXmlStreamReader reader = null;

            m_staticSchemaUpdated = false;

#pragma warning disable 56001

            // Lookup order: first pwschema.xml in the directory of the executing assembly, taken
            // from its CodeBase URI converted to a local path, then the schemaFile attribute of
            // the DMSServerExtension/PersistenceProvider configuration node.
            try
            {
                //Get static schema and local schema
                string staticSchemaFilePath = Path.GetDirectoryName(new System.Uri(Assembly.GetExecutingAssembly().CodeBase).LocalPath) + @"\pwschema.xml";
                // The configured location is consulted only when the default file does not exist.
                // A default file that exists but cannot be opened is not replaced by the
                // configured one.
                if (!File.Exists(staticSchemaFilePath))
                {
                    // Original hard-coded path does not exist.  Check for a location specified in DMS plugin configuration file as DMSServerExtension.
                    XmlNode providerNode = ConfigurationRoot.SelectNode(@"DMSServerExtension/PersistenceProvider");
                    // Both the node and its schemaFile attribute must be present. The attribute
                    // value goes through ConfigurationRoot.ResolvePath before the existence check,
                    // so relative or configuration-based paths are resolved first.
                    if( null != providerNode && null != providerNode.Attributes["schemaFile"])
                    {
                        staticSchemaFilePath = ConfigurationRoot.ResolvePath(providerNode.Attributes["schemaFile"].Value);
                        if (!File.Exists(staticSchemaFilePath))
                        {
                            Log.Logger.error(String.Format(CultureInfo.CurrentCulture, "ProjectWise provider can not obtain schema because schema file <{0}> does not exist.", staticSchemaFilePath));
                            // Returning here still runs the finally block, but leaves
                            // m_staticSchema and m_localSchemas null while the provider object
                            // itself is still constructed.
                            return;
                        }
                    }
                    else
                    {
                        Log.Logger.error("Configuration setting DMSServerExtension/PersistenceProvider does not exist for ProjectWise provider configuration file. ProjectWise provider can not obtain schema.");
                        // Same outcome as a missing configured file: an error is logged and the
                        // constructor returns with no schema loaded.
                        return;
                    }
                }

                // The file is opened read-only. A FileStream failure raises an exception out of
                // the constructor after the finally block has run, rather than returning quietly.
                if (null != staticSchemaFilePath)
                    fileStream = new FileStream(staticSchemaFilePath, FileMode.Open, FileAccess.Read);
                
                if (null == fileStream)
                {
                    Log.Logger.error(String.Format(CultureInfo.CurrentCulture, "ProjectWise provider can not obtain schema because schema file <{0}> failed to open.", staticSchemaFilePath));
                    return;
                }
                // Deserialize parses the whole XML stream into an IECSchema, so the reader and the
                // stream are no longer needed once it returns and can be closed in finally.
                reader = new ECSchemaXmlStreamReader(fileStream);
                m_staticSchema = reader.Deserialize();
                // Both local schema names are formatted as full names at major version 1, minor
                // version 0: the DMS schema and its dynamic companion.
                m_localSchemas = new string[] { ECObjects.FormatFullSchemaName("Bentley_DMS", 1, 0),
                                                ECObjects.FormatFullSchemaName("Bentley_DMS_Dynamic", 1, 0) };
                // ViewMapper receives the schema only when loading succeeded. Every early return
                // above skips this call, so it is not initialized in those cases.
                ViewMapper.Initialize(m_staticSchema);
            }
            finally
            {
                // The reader is closed before the stream it reads from, and each close is guarded
                // because either object may still be null here.
                if (null != reader)
                    reader.Close();

                if (null != fileStream)
                    fileStream.Close();
            }
#pragma warning restore 56001
        }
        #endregion

        #region Inherited Members

        /// <summary>
        /// Returns the list of local schema names
        /// </summary>
        /// <param name="connection">the repository connection</param>
        /// <returns> array of local schema names </returns>
        /// <remarks>
        /// The local schema names can be full-schema-names (ie. SchemaName'.'MajorVersion'.'MinorVersion) or short-schema-names
        /// (ie. just the schema name). 
        /// </remarks>
        public override string[] GetLocalSchemaNames(RepositoryConnection connection)
        {
            // A null connection is a caller error and throws. A connection for another plugin, or
            // one not in the Opened state, yields null rather than an empty array.
            if (null == connection)
                throw new ArgumentNullException("connection");

            if (!SupportsConnection(connection))
                return null;

            if (PWRepositoryProvider.GetConnectionState(connection) != PWRepositoryProvider.Opened)
                return null;

            // The schema is updated for this connection before the names are returned, so every
            // successful call also triggers UpdateSchema on an opened connection.
            UpdateSchema(connection);

            return m_localSchemas;
        }

        /// <summary>
        /// Returns the ECPlugin identifier for this persistence provider.  
        /// </summary>
        /// <returns>the ECPlugin</returns>
        public override Bentley.ECSystem.ECPluginIdentifier GetECPluginIdentifier(ECSession session)
        {
            // The identifier is derived from the session. GetRepositoryPolicy calls this with a
            // null session, and the comparisons in this file use only its ECPluginID.
            return Bentley.ECOM.ProjectWiseProvider.Utility.GetECPluginIdentifier(session);
        }

        /// <summary>
        /// <see cref="PersistenceProvider.CommitChangeSet"/>
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="changeSet"></param>
        /// <param name="listName"></param>
        /// <param name="writeModifiers"></param>
        /// <param name="preProcessOperations"></param>
        /// <param name="postProcessOperations"></param>
        /// <param name="batchExecutionController"></param>
        /// <param name="context"></param>
        public override void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string listName, WriteModifiers writeModifiers, IList<ECOperation> preProcessOperations, IList<ECOperation> postProcessOperations, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters context)
        {
            if (null == connection)
                throw new ArgumentNullException("connection");

            Debug.Assert(System.Threading.Thread.CurrentThread.CurrentUICulture.Name == connection.Session.UICulture.Name);
            // The following checks can happen anytime a debug build targets .Net 4 or above, and the CommitChangeSet is invoked without the CurrentUICulture assigned by the runtime.
            // The hosting of EC by DMS while targeting .Net 4 or above can interrupt the thread in such a way as the CurrentUICulture is not set properly when returning control from DMS.

            if (SupportsConnection(connection))
            {
                Log.Logger.debug("DMSPersistenceProvider::CommitChangeSet");
                // Both variables are reassigned for every change-set element. targetInstance ends
                // up as the shadow instance that collects an update for one key, or null for plain
                // instances that are inserted or deleted directly.
                IECRelationshipInstance currentRelationshipInstance;
                IECInstance targetInstance = null;

                //Partition the change set instances into groups based on the desired operation stack to perform on those instances.
                List<ECOperation> insertOperations = new List<ECOperation>();
                // Each of the three lists is built as preProcessOperations, then one persistence
                // operation, then postProcessOperations. For example, pre [A] and post [B] give
                // the insert list [A, Insert, B].
                if (null != preProcessOperations)
                {
                    insertOperations.AddRange(preProcessOperations);
                }
                insertOperations.Add(PersistenceOperation.Insert);

                List<ECOperation> updateOperations = new List<ECOperation>();
                if (null != preProcessOperations)
                {
                    updateOperations.AddRange(preProcessOperations);
                }
                updateOperations.Add(PersistenceOperation.Update);

                List<ECOperation> deleteOperations = new List<ECOperation>();
                if (null != preProcessOperations)
                {
                    deleteOperations.AddRange(preProcessOperations);
                }
                deleteOperations.Add(PersistenceOperation.Delete);

                // Post operations are appended to all three lists only after each list's own
                // persistence operation is already in place, so the persistence step always sits
                // between the pre and post steps.
                if (null != postProcessOperations)
                {
                    insertOperations.AddRange(postProcessOperations);
                    updateOperations.AddRange(postProcessOperations);
                    deleteOperations.AddRange(postProcessOperations);
                }

                //We shouldn't have to do this, but apparently previous implementation was sloppy and it was relying on
                //duplicate items in the ChangeSet.  That appears to have been abandoned in ECOM and we need to manually unduplicate
                //change sets so that we don't fail on duplicate keys.  This may be polish for further down the road.
                //Partition change sets in update/insert/delete sets.
                List<IECInstance> insertInstances = new List<IECInstance>();
                // Inserted and deleted instances are passed on as the caller's own objects.
                // Updates instead go through updateRelationships, which holds one shadow instance
                // per ECKey, so several changes to the same instance or its relationships collapse
                // into a single update.
                List<IECInstance> deleteInstances = new List<IECInstance>();
                Dictionary<ECKey, IECInstance> updateRelationships = new Dictionary<ECKey, IECInstance>();
                // Relationships are routed to their source instance's shadow, and plain instances
                // are sorted by their change-set state.
                foreach (IECInstance changedInstance in changeSet)
                {
                    // Cancellation is checked once per element. A canceled batch stops here,
                    // before any group is sent to ExecuteOperations.
                    batchExecutionController.ThrowIfCanceled();

                    // NB ChangeSet supports only one operation on an instance at time.
                    ChangeSetElementState state = changeSet.GetState(changedInstance);
                    currentRelationshipInstance = changedInstance as IECRelationshipInstance;
                    targetInstance = null;
                    // For a relationship, the instance to update is its Source. The relationship
                    // is skipped when that source is flagged as a template instance, or when the
                    // relationship's own state is Unchanged.
                    if (null != currentRelationshipInstance)
                    {
                        // The source serves only as a key: further down it is swapped for the
                        // shadow instance that belongs to its ECKey.
                        targetInstance = currentRelationshipInstance.Source;

                        //Template instances must be skipped here because they have to be committed with their parent as a result of those "insertions" being handled specially.
                        if (targetInstance.ExtendedData.GetValueAs<bool>("PWTemplateInstance", false))
                            continue;
                        else if (ChangeSetElementState.Unchanged == state)
                            continue;
                    }
                    else
                    {
                        // A plain instance flagged PWTemplateInstance in its extended data is
                        // treated as an insert, whatever state the change set reports for it.
                        bool born = changedInstance.ExtendedData.GetValueAs<bool>("PWTemplateInstance", false);
                        if (born)
                            state = ChangeSetElementState.Inserted;
                        else if (ChangeSetElementState.Modified == state)
                        {
                            //Ignore changes to session attribute sheet.
                            if (changedInstance.ClassDefinition.Is(m_staticSchema["DMSEnvironment"]))
                            {
                                int documentNumber;
                                int documentAttributeSheetId;
                                int partitionId;
                                // A modified DMSEnvironment instance is dropped when its id parses
                                // as a document attribute sheet key with sheet id -1. Any other
                                // modified instance, including one whose id fails to parse, goes
                                // on to become the update target.
                                if (DmsUtilities.TryParseDocumentAttributeSheetKey(changedInstance.InstanceId, out documentNumber, out documentAttributeSheetId, out partitionId))
                                {
                                    if (-1 == documentAttributeSheetId)
                                    {
                                        //This is the session attribute sheet for partition with id "partitionId".  Ignore it.
                                        continue;
                                    }
                                }
                            }
                            // Only modified plain instances set targetInstance. Inserted and
                            // deleted ones leave it null and skip the shadow step below.
                            targetInstance = changedInstance;
                        }
                    }

                    // The first change seen for a key creates an empty instance of the same class
                    // with the same id, so only the properties and relationships copied in later
                    // are sent; later changes for that key reuse it. For example, a modified
                    // document and a new relationship whose source is that document both land on
                    // one shadow and give one update.
                    if (null != targetInstance)
                    {
                        ECKey key = new ECKey(targetInstance);
                        if (!updateRelationships.ContainsKey(key))
                        {
                            targetInstance = targetInstance.ClassDefinition.CreateInstance();
                            targetInstance.InstanceId = key.InstanceId;
                            updateRelationships[key] = targetInstance;
                        }
                        else
                            targetInstance = updateRelationships[key];
                    }

                    // The debug level is checked once per element, so the log text is built only
                    // when it will actually be written.
                    bool traceEnabled = Log.Logger.isSeverityEnabled(Bentley.Logging.SEVERITY.DEBUG);
                    string message = null;
                    if (null != currentRelationshipInstance)
                    {
                        // targetInstance is non-null here, because every relationship that was not
                        // skipped had its Source turned into a shadow above.
                        ICollection<IECRelationshipInstance> sourceRelationships = targetInstance.GetRelationshipInstances();

                        // A deleted relationship is represented on the shadow by a new
                        // relationship of the same class that carries only the deleted one's
                        // InstanceId, with the shadow as its Source.
                        if (ChangeSetElementState.Deleted == state)
                        {
                            //Relationship instances always end up in the owning instance, so we always want to create a shadow instance even if it is deleted.
                            IECRelationshipInstance sourceRelationshipInstance = new ECRelationshipInstance(currentRelationshipInstance.ClassDefinition as IECRelationshipClass);
                            sourceRelationshipInstance.Source = targetInstance;
                            (sourceRelationshipInstance as IECInstance).InstanceId = (currentRelationshipInstance as IECInstance).InstanceId;
                            sourceRelationships.Add(sourceRelationshipInstance);

                            if (traceEnabled)
                                message = String.Format(CultureInfo.CurrentCulture, "commiting deleted relationship instance {1}:{0} from {3}:{2}", currentRelationshipInstance.Target.InstanceId, currentRelationshipInstance.Target.ClassDefinition.Name, currentRelationshipInstance.Source.InstanceId, currentRelationshipInstance.Source.ClassDefinition.Name);
                        }
                        else if (changeSet.GetState(currentRelationshipInstance) != ChangeSetElementState.Unchanged)
                        {
                            // Inserted or modified relationships are cloned and the clone is
                            // pointed at the shadow as Source, so the caller's relationship
                            // instance keeps its original source.
                            IECRelationshipInstance sourceRelationshipInstance = (currentRelationshipInstance as ICloneable).Clone() as IECRelationshipInstance;
                            sourceRelationshipInstance.Source = targetInstance;
                            sourceRelationships.Add(sourceRelationshipInstance);

                            if (traceEnabled)
                                message = String.Format(CultureInfo.CurrentCulture, "commiting {0} relationship instance {2}:{1} on {4}:{3}", (ChangeSetElementState.Inserted == state) ? "new" : "modified", currentRelationshipInstance.Target.InstanceId, currentRelationshipInstance.Target.ClassDefinition.Name, currentRelationshipInstance.Source.InstanceId, currentRelationshipInstance.Source.ClassDefinition.Name);
                        }
                    }
                    else
                    {
                        string sanityCheck = null;
                        // Plain instances are sorted by state. Unchanged matches no case, so such
                        // an instance is neither inserted, deleted nor updated, although a
                        // modified instance would already have created a shadow above.
                        switch (state)
                        {
                            case ChangeSetElementState.Inserted:
                                sanityCheck = "new";
                                insertInstances.Add(changedInstance);
                                break;
                            case ChangeSetElementState.Deleted:
                                sanityCheck = "deleted";
                                deleteInstances.Add(changedInstance);
                                break;
                            case ChangeSetElementState.Modified:
                                sanityCheck = "modified";
                                // Only the properties the change set reports as changed are
                                // copied, so the shadow carries just those values and nothing else
                                // from the caller's instance.
                                System.Collections.IEnumerator changedProperties = changeSet.GetChangedPropertiesEnumerator(changedInstance);
                                while (changedProperties.MoveNext())
                                {
                                    IECPropertyValue changedProperty = changedProperties.Current as IECPropertyValue;
                                    if (null == changedProperty)
                                        continue;

                                    // A property changed to null is cleared on the shadow.
                                    // Non-null scalar values are copied through NativeValue.
                                    if (changedProperty.IsNull)
                                        targetInstance[changedProperty.AccessString].SetToNull();
                                    else
                                    {
                                        // Array members are appended one by one to the shadow's
                                        // array in their original order. For example, a changed
                                        // array holding two values adds two members.
                                        if (changedProperty.IsArray)
                                        {
                                            IECArrayValue arrayValue = changedProperty as IECArrayValue;
                                            IECArrayValue targetArrayValue = targetInstance[changedProperty.AccessString] as IECArrayValue;
                                            foreach (IECPropertyValue propValue in arrayValue)
                                            {
                                                targetArrayValue.Add().NativeValue = propValue.NativeValue;
                                            }
                                        }
                                        else
                                            targetInstance[changedProperty.AccessString].NativeValue = changedProperty.NativeValue;
                                    }
                                    
                                    // Accessor names are collected for the log line. For example,
                                    // changes to Name and Description give "modified Name
                                    // Description of the", which is followed by the instance id
                                    // and class name.
                                    if (traceEnabled)
                                        sanityCheck += " " + changedProperty.AccessString;
                                }
                                // All extended data of the changed instance is copied onto the
                                // shadow, so it travels with the update together with the changed
                                // properties.
                                foreach (KeyValuePair<string, object> extendedData in changedInstance.ExtendedData)
                                {
                                    targetInstance.ExtendedDataValueSetter.Add(extendedData);
                                }
                                if (traceEnabled)
                                    sanityCheck += " of the";
                                break;
                        }
                        if (traceEnabled)
                            message = String.Format(CultureInfo.CurrentCulture, "commiting {0} instance {1} of class {2}", sanityCheck, changedInstance.InstanceId, changedInstance.ClassDefinition.Name);
                    }

                    if (traceEnabled)
                        Log.Logger.debug(message);
                }

                // Groups are keyed by their operation lists and added in the order delete, update,
                // insert. A group with no instances is left out entirely.
                Dictionary<List<ECOperation>, ICollection<IECInstance>> operationPartitions = new Dictionary<List<ECOperation>, ICollection<IECInstance>>();
                if (deleteInstances.Count > 0)
                    operationPartitions.Add(deleteOperations, deleteInstances);
                if (updateRelationships.Count > 0)
                    operationPartitions.Add(updateOperations, updateRelationships.Values);
                if (insertInstances.Count > 0)
                    operationPartitions.Add(insertOperations, insertInstances);

                foreach (KeyValuePair<List<ECOperation>, ICollection<IECInstance>> operationPartition in operationPartitions)
                {
                    // Each group is wrapped in a forward-only supplier and a pageable container
                    // sized to the group's count. It is then run through the results-based
                    // overload of ExecuteOperations, and the using block disposes the container
                    // after each group.
                    ForwardCursorDataSupplier<IECInstance> supplier = new ForwardCursorDataSupplier<IECInstance>(operationPartition.Value);
                    using (PageableContainer<IECInstance> pageableContainer = new PageableContainer<IECInstance>
                                (connection, operationPartition.Value.Count, -1, supplier))
                    {
                        ExecuteOperations(connection, pageableContainer, listName, operationPartition.Key, LoadModifiers.None, writeModifiers, batchExecutionController, context);
                    }
                }
            }
        }

        public override void ImportSchema(RepositoryConnection connection, IECSchema ecSchema, IExtendedParameters context)
        {
            if (null == connection)
                throw new ArgumentNullException("connection");

            if (null == ecSchema)
                throw new ArgumentNullException("ecSchema");
            
            // Only classes whose immediate base list contains a class named DMSEnvironment are
            // acted on. For each such class, an environment is built on the connection's DMS
            // session and created only if it does not already exist, so importing the same schema
            // twice creates nothing new.
            if (SupportsConnection(connection))
            {
                foreach (IECClass eClass in ecSchema.GetClasses())
                {
                    if ((null != eClass.BaseClasses) && (eClass.BaseClasses.Length > 0))
                    {
                        foreach (IECClass baseClass in eClass.BaseClasses)
                        {
                            if (baseClass.Name.Equals("DMSEnvironment"))
                            {
                                DMSEnvironment session = new DMSEnvironment(DMSRepositoryProvider.GetDMSSession(connection, true), eClass);
                                if (!session.Exists())
                                    session.Create();
                                // The break stops at the first matching base, so a class is
                                // handled once even when several of its bases match.
                                break;
                            }
                        }
                    }
                }
            }
        }

        #region GetProviderPolicy
        /// <summary>
        /// <see cref="Bentley.EC.Persistence.PersistenceProvider.GetProviderPolicy"/>
        /// </summary>
        /// <param name="policy"></param>
        /// <param name="policyAssertions"></param>
        /// <param name="contextData"></param>
        public override void GetProviderPolicy(PersistenceServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            // Every listed assertion this provider recognizes gets true, and assertions not named
            // in any branch are left untouched. GetClassPolicy later narrows many of these per
            // class.
            foreach (string assertionName in policyAssertions)
            {
                if ((PersistenceServicePolicy.PolicyAssertionNames.AssignsIDsOnInsert == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.Deleteable == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.Insertable == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.RequiresOwnSchemas == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.SchemaImport == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.Selectable == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.SelectablePolymorphically == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.SortableQueries == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.SupportsMaxResults == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.SupportsMultipleSearchClasses == assertionName) ||
                    (PersistenceServicePolicy.PolicyAssertionNames.Updateable == assertionName) ||
					("DocumentCodeBackable" == assertionName))
                {
                    policy.SetAssertionValue(assertionName, new PolicyAssertion(true));
                }
                else if (PersistenceServicePolicy.PolicyAssertionNames.ECQueryBackable == assertionName)
                {
                    // These assertions have their own typed properties on the policy object, so
                    // they are set through those properties rather than through SetAssertionValue.
                    policy.ECQueryBackable = new Bentley.EC.Persistence.QueryBackedPolicyAssertion(true);
                }
                else if (PersistenceServicePolicy.PolicyAssertionNames.FileBackable == assertionName)
                {
                    policy.FileBackable = new Bentley.EC.Persistence.FileBackedPolicyAssertion(true);
                }
                else if (PersistenceServicePolicy.PolicyAssertionNames.StreamBackable == assertionName)
                {
                    policy.StreamBackable = new PolicyAssertion(true);
                }
                else if (PersistenceServicePolicy.PolicyAssertionNames.Lockable == assertionName)
                {
                    policy.Lockable = new Bentley.EC.Persistence.LockablePolicyAssertion(true);
                }
                else if (PersistenceServicePolicy.PolicyAssertionNames.SupportsMonikers == assertionName)
                {
                    policy.SupportsMonikers = new Bentley.EC.Persistence.MonikerPolicyAssertion(true);
                }
            }
        }
        #endregion

        #region GetRepositoryPolicy
        /// <summary>
        /// <see cref="Bentley.EC.Persistence.PersistenceProvider.GetRepositoryPolicy"/>
        /// </summary>
        /// <param name="policy"></param>
        /// <param name="repositoryIdentifier"></param>
        /// <param name="policyAssertions"></param>
        /// <param name="contextData"></param>
        public override void GetRepositoryPolicy(PersistenceServicePolicy policy, RepositoryIdentifier repositoryIdentifier, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            // The identifier is computed with a null session. A policy for a repository of another
            // plugin is returned unchanged.
            if (repositoryIdentifier.ECPluginID != GetECPluginIdentifier(null).ECPluginID)
                return;//repositoryIdentifier passed might not refer to our PerstenceProvider, hence calling into utility method is bad

            this.GetProviderPolicy(policy, policyAssertions, contextData);
        }

        #endregion

        #region GetRepositoryConnectionPolicy
        /// <summary>
        /// <see cref="Bentley.EC.Persistence.PersistenceProvider.GetRepositoryConnectionPolicy"/>
        /// </summary>
        /// <param name="policy"></param>
        /// <param name="connection"></param>
        /// <param name="policyAssertions"></param>
        /// <param name="contextData"></param>
        public override void GetRepositoryConnectionPolicy(PersistenceServicePolicy policy, RepositoryConnection connection, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            // The connection policy is simply the repository policy for the connection's
            // identifier. Nothing specific to the connection is added at this layer.
            this.GetRepositoryPolicy(policy, connection.RepositoryIdentifier, policyAssertions, contextData);
        }

        #endregion

        #region GetClassPolicy
        /// <summary>
        /// <see cref="Bentley.EC.Persistence.PersistenceProvider.GetClassPolicy"/>
        /// </summary>
        /// <param name="policy"></param>
        /// <param name="connection"></param>
        /// <param name="ecClass"></param>
        /// <param name="policyAssertions"></param>
        /// <param name="contextData"></param>
        public override void GetClassPolicy(PersistenceServicePolicy policy, RepositoryConnection connection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            // A null connection, a null class, or a connection of another plugin leaves the policy
            // unchanged.
            if ((null == connection) || (connection.RepositoryIdentifier.ECPluginID != GetECPluginIdentifier(connection.Session).ECPluginID) || (null == ecClass))
                return;

            // When the incoming policy enforces, values are gathered in a separate non-enforcing
            // policy and merged back at the end through AcquireOptInPolicyAssertions. Otherwise
            // the caller's own policy is written directly.
            PersistenceServicePolicy userSetPolicy;
            if (policy.PolicyEnforcement != ECPolicyEnforcement.None)
                userSetPolicy = new PersistenceServicePolicy(ECPolicyEnforcement.None);
            else
                userSetPolicy = policy;

            // The generic repository answers are applied first, so each branch below can replace a
            // blanket true with a class-specific value.
            this.GetRepositoryConnectionPolicy(userSetPolicy, connection, policyAssertions, contextData);

            // When the connection is not in the Opened state, opened is false, and that turns
            // every class-specific assertion in the non-ODS branch into false.
            bool opened = (PWRepositoryProvider.GetConnectionState(connection) == PWRepositoryProvider.Opened);
            bool isDocument = ecClass.Name.Equals("DMSDocument");
            bool isFolder = ecClass.Name.Equals("DMSFolder");
            UserSettings settings = UserSettings.GetInstance(connection);

            // Classes deriving from ODSClass take their whole class policy from ODSApi instead of
            // the rules below.
            if (ecClass.Is(m_staticSchema.GetClass("ODSClass")))
            {
                ODSApi.GetClassPolicy(userSetPolicy, connection, ecClass, policyAssertions, contextData);
            }
            else
            {
                foreach (string assertionName in policyAssertions)
                {
                    // An assertion already set to unsupported stays that way. The rules below
                    // decide only assertions that are still supported or not yet set.
                    if (userSetPolicy.ContainsAssertionValue(assertionName) && (!userSetPolicy.GetAssertionValue(assertionName).Supported))
                        continue;

                    if (PersistenceServicePolicy.PolicyAssertionNames.Selectable == assertionName)
                    {
                        // Selectable is true only when the class factory can build a query handler
                        // for an empty query on this class, and the factory is asked only on an
                        // opened connection.
                        Bentley.EC.Persistence.Query.ECQuery myQuery = new Bentley.EC.Persistence.Query.ECQuery();
                        Bentley.EC.Persistence.Query.Handlers.IQueryRequestHandler myQueryHandler = null;
                        if (opened)
                            myQueryHandler = DmsObjectClassFactory.GetInstance().CreateQueryRequestHandler(connection, ecClass.Schema, myQuery, ecClass, contextData, LoadModifiers.None);

                        userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(myQueryHandler != null));
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.SchemaImport == assertionName)
                    {
                        byte value;
                        // SchemaImport holds only for classes that are, or derive from,
                        // DMSEnvironment, and only on an opened connection.
                        if (opened && ecClass.Is(m_staticSchema.GetClass("DMSEnvironment")))
                            value = 1;
                        else
                            value = 0;
                        userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(value == 1));
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.Updateable == assertionName)
					{
                        // Update rights for documents and folders come from the user's settings,
                        // while DMSViewColumn and ODSInstanceProject are updateable whenever the
                        // connection is open. Names are compared exactly, so a class derived from
                        // DMSDocument gets none of the document rules.
                        if (opened && (
                            (isDocument && settings.CanModifyDocument) ||
                            (isFolder && settings.CanModifyFolder) ||
                            ecClass.Name.Equals("DMSViewColumn") ||
                            ecClass.Name.Equals("ODSInstanceProject")))
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(true));
                        else
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.Insertable == assertionName)
                    {
                        // Insert rights follow the same pattern, but DMSViewColumn is not listed
                        // here, so it can be updateable while not being insertable.
                        if (opened && ((isDocument && settings.CanCreateDocument) || (isFolder && settings.CanCreateFolder) ||
                            ecClass.Name.Equals("ODSInstanceProject")))
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(true));
                        else
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.Deleteable == assertionName)
                    {
                        // Delete rights mirror insert rights, using the user's delete settings for
                        // documents and folders.
                        if (opened && ((isDocument && settings.CanDeleteDocument) || (isFolder && settings.CanDeleteFolder) ||
                            ecClass.Name.Equals("ODSInstanceProject")))
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(true));
                        else
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.AssignsIDsOnInsert == assertionName)
                    {
                        // Ids are assigned on insert only for the exact document and folder
                        // classes.
                        if (opened && (isDocument || isFolder))
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(true));
                        else
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.ECQueryBackable == assertionName)
                    {
                        if (opened && (isDocument || isFolder))
                            userSetPolicy.ECQueryBackable = new Bentley.EC.Persistence.QueryBackedPolicyAssertion(true);
                        else
                            userSetPolicy.ECQueryBackable = new Bentley.EC.Persistence.QueryBackedPolicyAssertion(false);
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.FileBackable == assertionName)
                    {
                        byte value;
                        // File backing is offered only for the exact document class on an opened
                        // connection.
                        if (opened && (isDocument))
                            value = 1;
                        else
                            value = 0;
                        userSetPolicy.FileBackable = new Bentley.EC.Persistence.FileBackedPolicyAssertion(value == 1);
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.Lockable == assertionName)
                    {
                        byte value;
                        // Locking likewise applies only to the exact document class on an opened
                        // connection.
                        if (opened && (isDocument))
                            value = 1;
                        else
                            value = 0;
                        userSetPolicy.Lockable = new Bentley.EC.Persistence.LockablePolicyAssertion(value == 1);
                    }
                    else if (PersistenceServicePolicy.PolicyAssertionNames.SupportsMonikers == assertionName)
                    {
                        if (opened && (isDocument || isFolder))
                            userSetPolicy.SupportsMonikers = new Bentley.EC.Persistence.MonikerPolicyAssertion(true);
                        else
                            userSetPolicy.SupportsMonikers = new Bentley.EC.Persistence.MonikerPolicyAssertion(false);
                    }
					else if ("DocumentCodeBackable" == assertionName)
					{
						// Unlike the other rules, DocumentCodeBackable also covers classes derived
						// from DMSEnvironment, because it uses Is rather than a name match.
						if (opened && (isDocument || isFolder || ecClass.Is(m_staticSchema.GetClass("DMSEnvironment"))))
							userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(true));
						else
							userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
					}
					else if ("FolderCanBeUploaded" == assertionName)
					{
						// At class level, a folder counts as uploadable when the user may create
						// folders. The instance overload of GetInstancePolicy replaces this with a
						// per-folder answer.
						if (opened && isFolder && settings.CanCreateFolder)
							userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(true));
						else
							userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
					}
                }
            }
            // Merging back happens only when a separate policy was used. When userSetPolicy is the
            // caller's own object, Equals is true and nothing is merged.
            if (!userSetPolicy.Equals(policy))
                policy.AcquireOptInPolicyAssertions(userSetPolicy);
        }
        #endregion

        #region GetInstancePolicy
        /// <summary>
        /// <see cref="Bentley.EC.Persistence.PersistenceProvider.GetInstancePolicy"/>
        /// </summary>
        /// <param name="policy"></param>
        /// <param name="connection"></param>
        /// <param name="ecTypedKey"></param>
        /// <param name="policyAssertions"></param>
        /// <param name="contextData"></param>
        public override void GetInstancePolicy(PersistenceServicePolicy policy, RepositoryConnection connection, ECTypedKey ecTypedKey, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            if ((null == connection) || (connection.RepositoryIdentifier.ECPluginID != GetECPluginIdentifier(connection.Session).ECPluginID))
                return;

            // Keys from the pwgui type system get no policy from this provider.
            if (ecTypedKey.TypeSystem != "pwgui")
            {
                PersistenceServicePolicy userSetPolicy = new PersistenceServicePolicy(ECPolicyEnforcement.None);
                IECSchema ecSchema;
                object schemaContext = PersistenceServiceFactory.GetService().GetSchemaContext(connection);
                // The schema named in the key is located at version 1.0, first as an exact match
                // and then as the latest read-compatible one. If neither is found, the policy is
                // left unchanged.
                ecSchema = ECObjects.LocateSchema(ecTypedKey.SchemaName, 1, 0, SchemaMatchType.Exact, null, schemaContext);
			    if (null == ecSchema)
			    {
				    ecSchema = ECObjects.LocateSchema(ecTypedKey.SchemaName, 1, 0, SchemaMatchType.LatestReadCompatible, null, schemaContext);
				    if (null == ecSchema)
				    {
					    return;
				    }
			    }
                IECClass ecClass = ecSchema.GetClass(ecTypedKey.ClassName);

                // The instance rules run against a fresh non-enforcing policy, and the result is
                // then merged into the caller's policy.
                this.GetInstancePolicyInternal(userSetPolicy, connection, ecClass, ecTypedKey.InstanceId, policyAssertions, contextData);

                policy.AcquireOptInPolicyAssertions(userSetPolicy);
            }
        }

        /// <summary>
        /// <see cref="Bentley.EC.Persistence.PersistenceProvider.GetInstancePolicy"/>
        /// </summary>
        /// <param name="policy"></param>
        /// <param name="connection"></param>
        /// <param name="ecInstance"></param>
        /// <param name="policyAssertions"></param>
        /// <param name="contextData"></param>
        public override void GetInstancePolicy(PersistenceServicePolicy policy, RepositoryConnection connection, IECInstance ecInstance, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            if ((null == connection) || (connection.RepositoryIdentifier.ECPluginID != GetECPluginIdentifier(connection.Session).ECPluginID))
                return;
            
            PersistenceServicePolicy userSetPolicy = new PersistenceServicePolicy(ECPolicyEnforcement.None);
            // This overload has the live instance, so besides the id-based rules it can inspect
            // relationships to decide Insertable and FolderCanBeUploaded.
            IECClass ecClass = ecInstance.ClassDefinition;
            // GetInstancePolicyInternal first applies the class rules and the id-based Insertable
            // rule. The loop below then replaces Insertable using the instance's parent.
            this.GetInstancePolicyInternal(userSetPolicy, connection, ecClass, ecInstance.InstanceId, policyAssertions, contextData);
            if (!ecClass.Is(m_staticSchema.GetClass("ODSClass")))
            {
                #region FolderCanBeUploaded
                foreach (String assertionName in policyAssertions)
                {
                    if (userSetPolicy.ContainsAssertionValue(assertionName) && (!userSetPolicy.GetAssertionValue(assertionName).Supported))
                        continue;

                    if (PersistenceServicePolicy.PolicyAssertionNames.Insertable == assertionName)
                    {
                        IECSchema schema = ecClass.Schema;
                        
                        bool isDocument = ecClass.Name.Equals("DMSDocument");
                        // Documents find their parent through DocumentParent and other classes
                        // through FolderParent. A non-document with no related folder defaults to
                        // parent "-1", while a document without one keeps a null parent and is not
                        // insertable.
                        string relationshipName = "FolderParent";
                        if (isDocument)
                            relationshipName = "DocumentParent";
                        IECRelationshipClass folderRelationshipClass = schema[relationshipName] as IECRelationshipClass;

                        string parentKey = null;
						if (!isDocument)
	                        parentKey = "-1";

                        // Only the first related DMSFolder in the forward direction is used as the
                        // parent.
                        foreach (IECInstance relatedInstance in ecInstance.GetRelationshipInstances().GetRelatedInstances(folderRelationshipClass, RelatedInstanceDirection.Forward, schema["DMSFolder"]))
                        {
                            parentKey = relatedInstance.InstanceId;
                            break;
                        }

                        // Ignore instance policies for documents that can't have parents, ie. should not happen and shouldn't be inserted.
                        byte value;
                        // Insertable then depends on DmsUtility.Utilities.CanCreateItem for that
                        // parent key; for example, a new folder with no parent folder is checked
                        // against parent "-1".
                        if ((null != parentKey) && DmsUtility.Utilities.CanCreateItem(connection, parentKey, isDocument))
                            value = 1;
                        else
                            value = 0;
                        userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(value == 1));
                    }
                    else if ("FolderCanBeUploaded" == assertionName)
                    {
                        // Instances that are not of the exact folder class can never be uploaded
                        // as folders.
                        if (!ecClass.Name.Equals("DMSFolder"))
                        {
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
                            continue;
                        }

                        // A folder is uploadable when the folder itself is insertable and a
                        // document could be inserted at the location chosen below. The first check
                        // recurses into this method asking only for Insertable, so this branch is
                        // not reached again.
                        List<string> insertableOnlyAssertions = new List<string>(1);
                        insertableOnlyAssertions.Add(PersistenceServicePolicy.PolicyAssertionNames.Insertable);

                        PersistenceServicePolicy policyCopy = new PersistenceServicePolicy(ECPolicyEnforcement.None);
                        this.GetInstancePolicy(policyCopy, connection, ecInstance, insertableOnlyAssertions, contextData);
                        PolicyAssertion insertableAssertion = null;

                        if ((policyCopy.TryGetAssertionValue(PersistenceServicePolicy.PolicyAssertionNames.Insertable, out insertableAssertion)) && (true == insertableAssertion.Supported))
                        {
                            IECSchema schema = ecClass.Schema;
                            IECClass documentClass = schema["DMSDocument"];

                            PersistenceServicePolicy folderPolicy = new PersistenceServicePolicy(ECPolicyEnforcement.None);
                            IECRelationshipClass folderRelationshipClass = schema["FolderParent"] as IECRelationshipClass;
                            IECInstance parentInstance = null;
                            // Here the parent lookup uses FolderParent with the folder's own class
                            // as the related class, and only the first match is kept.
                            foreach (IECInstance relatedInstance in ecInstance.GetRelationshipInstances().GetRelatedInstances(folderRelationshipClass, RelatedInstanceDirection.Forward, ecClass))
                            {
                                parentInstance = relatedInstance;
                                break;
                            }

                            // When the folder has a parent whose id is not "-1", a probe document
                            // is linked by DocumentParent to that parent and its instance policy
                            // is asked. Otherwise the class policy of DMSDocument decides.
                            if ((null != parentInstance) && (parentInstance.InstanceId != "-1"))
                            {
                                IECInstance documentInstance = documentClass.CreateInstance();
                                // NewInstance is one of the ids GetInstancePolicyInternal treats
                                // as an add, so the probe passes that id-based rule.
                                documentInstance.InstanceId = "NewInstance";
                                IECRelationshipInstance relationshipInstance = schema["DocumentParent"].CreateInstance() as IECRelationshipInstance;
                                relationshipInstance.Source = documentInstance;
                                relationshipInstance.Target = parentInstance;
                                documentInstance.GetRelationshipInstances().Add(relationshipInstance);
                                this.GetInstancePolicy(folderPolicy, connection, documentInstance, insertableOnlyAssertions, contextData);
                            }
                            else
                                this.GetClassPolicy(folderPolicy, connection, documentClass, insertableOnlyAssertions, contextData);

                            insertableAssertion = null;
                            // Only a supported Insertable on the probe, or on the document class,
                            // makes the folder uploadable.
                            if ((folderPolicy.TryGetAssertionValue(PersistenceServicePolicy.PolicyAssertionNames.Insertable, out insertableAssertion)) && (true == insertableAssertion.Supported))
                                userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(true));
                            else
                                userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
                        }
                        else
                            userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(false));
                    }
                }
                #endregion FolderCanBeUploaded
            }
            // The caller's policy receives every value gathered above, including those set by
            // GetInstancePolicyInternal.
            policy.AcquireOptInPolicyAssertions(userSetPolicy);
        }
        #endregion

        #region ExecuteOperations
        /// <summary>
        /// <see cref="Bentley.EC.Persistence.PersistenceProvider.ExecuteOperations"/>
        /// </summary>
        /// <param name="connection"></param>
        /// <param name="query"></param>
        /// <param name="listName"></param>
        /// <param name="operations"></param>
        /// <param name="loadModifiers"></param>
        /// <param name="writeModifiers"></param>
        /// <param name="batchExecutionController"></param>
        /// <param name="context"></param>
        public override void ExecuteOperations(RepositoryConnection connection, ECQuery query, string listName, IList<ECOperation> operations, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters context)
        {
            // A null connection throws. A connection of another plugin returns without running
            // anything.
            if (null == connection)
                throw new ArgumentNullException("connection");
            
            if (!SupportsConnection(connection))
                return;

            Debug.Assert(System.Threading.Thread.CurrentThread.CurrentUICulture.Name == connection.Session.UICulture.Name);
            // The following checks can happen anytime a debug build targets .Net 4 or above, and the CommitChangeSet is invoked without the CurrentUICulture assigned by the runtime.
            // The hosting of EC by DMS while targeting .Net 4 or above can interrupt the thread in such a way as the CurrentUICulture is not set properly when returning control from DMS.

            if (0 != (loadModifiers & LoadModifiers.Derived))
                loadModifiers |= LoadModifiers.Parent;
            
            // Requesting Derived loading also turns on Parent loading before the query runs. The
            // query results feed the results-based overload and are disposed when that call
            // returns.
            using (QueryResults queryResults = ExecuteQuery(connection, query, -1, loadModifiers, context))
            {
                ExecuteOperations(connection, queryResults, listName, operations, loadModifiers, writeModifiers, batchExecutionController, context);
            }
        }
        #endregion

        /// <summary>
        /// Applies the class policy first, then, outside ODSClass, decides Insertable from the id
        /// alone. An id of "NewInstance", or any id ending in "-1", is treated as new. For example,
        /// "12-1" is insertable while "12" is not, and a null id never is.
        /// </summary>
        private void GetInstancePolicyInternal(PersistenceServicePolicy policy, RepositoryConnection connection, IECClass classDefinition, string instanceId, ICollection<string> policyAssertions, IExtendedParameters contextData)
        {
            PersistenceServicePolicy userSetPolicy;
            if (policy.PolicyEnforcement != ECPolicyEnforcement.None)
                userSetPolicy = new PersistenceServicePolicy(ECPolicyEnforcement.None);
            else
                userSetPolicy = policy;

            this.GetClassPolicy(userSetPolicy, connection, classDefinition, policyAssertions, contextData);
            if (!classDefinition.Is(m_staticSchema.GetClass("ODSClass")))
            {
                foreach (String assertionName in policyAssertions)
                {
                    if (userSetPolicy.ContainsAssertionValue(assertionName) && (!userSetPolicy.GetAssertionValue(assertionName).Supported))
                        continue;

                    if (PersistenceServicePolicy.PolicyAssertionNames.Insertable == assertionName)
                    {
                        bool isAdd = false;
                        if ((null != instanceId) && (instanceId.Equals("NewInstance") || instanceId.EndsWith("-1")))
                            isAdd = true;

                        byte value;
                        if (isAdd)
                            value = 1;
                        else
                            value = 0;
                        userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(value == 1));
                    }
                    else if ("DocumentCodeBackable" == assertionName)
					{
						// DocumentCodeBackable is recomputed by IsDocumentCodeBackable for this
						// class and id, replacing the class-level answer whenever that answer was
						// not unsupported.
						userSetPolicy.SetAssertionValue(assertionName, new PolicyAssertion(IsDocumentCodeBackable(connection, classDefinition, instanceId)));
					}
				}
            }
            // As in GetClassPolicy, values are merged back only when a separate non-enforcing
            // policy was used.
            if (!userSetPolicy.Equals(policy))
                policy.AcquireOptInPolicyAssertions(userSetPolicy);
        }

        /// <summary>
        /// Determines whether the connection belongs to the plugin of this persistence provider.
        /// </summary>
        /// <param name="connection"></param>
        /// <returns></returns>
        [return:MarshalAs(UnmanagedType.U1)]
        private bool SupportsConnection(RepositoryConnection connection)
        {
            // The null-argument exception is passed through ThrowingPolicy.Apply, and whatever
            // that returns is thrown.
            if (null == connection)
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));

            // Only the plugin ID is compared. The session is passed only to compute this
            // provider's identifier.
            return connection.RepositoryIdentifier.ECPluginID == GetECPluginIdentifier(connection.Session).ECPluginID;
        }
    }
    #endregion
}
