// The example host's changes through the persistence service, as an EC client sends them: operations on an instance
// (its file retrieved or exported, checked out with --lock and checked in, removed; a new version; a document code
// generated and cleared; the user's password), change sets that insert, update and delete instances, and a schema
// imported; each prints what the provider answers.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.XML;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

namespace ECHost
{
    static partial class Program
    {
        /// <summary>
        /// The nine action names that Change's switch handles, one per case.
        /// </summary>
        private static readonly string[] s_changes = { "retrieve", "export", "checkin", "version", "code", "clearcode", "removefile", "update", "delete" };

        /// <summary>Sends the operation that the action names (or a change set) for the instance found, and prints what became of it.</summary>
        static int Change(RepositoryConnection connection, IECInstance instance, List<string> arguments, bool obtainLock)
        {
            // The lock operation is added first, so where --lock is given it comes before the
            // action's own operation in the array that Execute sends.
            List<ECOperation> operations = new List<ECOperation>();
            if (obtainLock)
                operations.Add(new ObtainLockOperation());
            // arguments[0] is the action and arguments[2], where given, is its parameter. An
            // action not listed here leaves the switch with only the lock operation, if any, and
            // still goes on to Execute.
            switch (arguments[0])
            {
                case "retrieve":
                    operations.Add(new RetrieveBackingFileOperation());
                    break;
                case "export":
                    // The export target defaults to the current directory and is made absolute.
                    // For example, "out" becomes the full path of out under the working directory.
                    operations.Add(new ExportBackingFileOperation(Path.GetFullPath(arguments.Count > 2 ? arguments[2] : ".")));
                    break;
                case "checkin":
                    operations.Add(new ManageLockOperation(true, true));
                    break;
                case "version":
                    // The version label is optional; without a third argument the operation gets
                    // null.
                    operations.Add(new NewVersionOperation(arguments.Count > 2 ? arguments[2] : null));
                    break;
                case "code":
                    operations.Add(new GenerateCodeOperation());
                    break;
                case "clearcode":
                    operations.Add(new ClearDocumentCode());
                    break;
                case "removefile":
                    operations.Add(new RemoveBackingFileOperation());
                    break;
                // Update and delete return from inside the switch. They commit a change set
                // instead of calling Execute, so a lock operation added above is never sent for
                // them.
                case "update":
                    foreach (string assignment in arguments.Skip(2))
                    {
                        // Each assignment after the instance argument is split at its first '='.
                        // For example, "Description=Rev=B" sets Description to "Rev=B". An index
                        // of -1 (no '=') or 0 (empty name) is rejected, as is a name the class
                        // lacks.
                        int equals = assignment.IndexOf('=');
                        if (equals <= 0 || instance.ClassDefinition[assignment.Substring(0, equals)] == null)
                        {
                            Console.Error.WriteLine("no property " + assignment + " of " + instance.ClassDefinition.Name);
                            // Exit code 2 means a usage error and nothing is committed.
                            // Assignments already applied stay on the in-memory instance only.
                            return 2;
                        }
                        instance.SetAsString(assignment.Substring(0, equals), assignment.Substring(equals + 1));
                    }
                    // On success, the stored instance is read back so the printed values are the
                    // data source's, not the local edits.
                    return Commit(connection, instance, ChangeSetElementState.Modified) ? Reread(connection, instance) : 1;
                case "delete":
                    if (!Commit(connection, instance, ChangeSetElementState.Deleted))
                        return 1;
                    // A second lookup by the typed key checks the deletion. The method returns 0
                    // even when the instance is still found, and only the message differs.
                    Console.WriteLine(instance.ClassDefinition.Name + " " + instance.InstanceId + " deleted" + (Find(connection, new ECTypedKey(instance)) == null ? "" : ", but still found"));
                    return 0;
            }
            // All collected operations go out in one call for this single instance. Any reported
            // error gives exit code 1.
            if (!Execute(connection, instance, operations.ToArray()))
                return 1;
            FileBackedDescriptor file;
            // Results of the operations come back in the instance's ExtendedData. The backing
            // file's path is stored relative to the working directory of a FileResourceManager for
            // this connection.
            if (NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(instance.ExtendedData, out file))
                Console.WriteLine(instance.InstanceId + ": file " + Path.Combine(new FileResourceManager(connection).WorkingDirectory, file.RelativePath));
            LockDescriptor held;
            // The lock descriptor's state tells whether the instance ended checked out or checked
            // in after a lock or checkin operation.
            if (NamedValueAccessor<LockDescriptor, LockDescriptor>.TryGetFrom(instance.ExtendedData, out held))
                Console.WriteLine(instance.InstanceId + ": " + (held.CurrentState == LockState.Locked ? "checked out" : "checked in"));
            // These two keys are printed only where the provider put them into ExtendedData, as
            // after the version and code actions.
            foreach (string value in new[] { "PWNewVersion", "DocumentCode" })
                if (instance.ExtendedData.ContainsKey(value))
                    Console.WriteLine(instance.InstanceId + ": " + value + " " + instance.ExtendedData[value]);
            return Reread(connection, instance);
        }

        /// <summary>Changes the signed-in user's password: the operation sent for the user.</summary>
        static int Password(RepositoryConnection connection, IECSchema schema, List<string> arguments)
        {
            // arguments[0] is the command itself, so exactly an old and a new password must
            // follow.
            if (arguments.Count != 3)
            {
                Console.Error.WriteLine("usage: password <old password> <new password>");
                return 2;
            }
            // No lookup is made for the user. A new DMSUser instance keyed by the connection's
            // user label is enough for the operation to name its target.
            IECInstance user = schema["DMSUser"].CreateInstance();
            user.InstanceId = connection.UserLabel;
            if (!Execute(connection, user, new ChangePasswordOperation(arguments[1], arguments[2])))
                return 1;
            Console.WriteLine("password of " + connection.UserLabel + " changed");
            return 0;
        }

        /// <summary>Inserts a document (a name with an extension) or a folder into a folder, if the class's policy lets it, and prints it as the data source now holds it.</summary>
        static int Insert(RepositoryConnection connection, IECSchema schema, List<string> arguments)
        {
            // The || short-circuits, so the folder is looked up only when enough arguments are
            // given. The result is exit code 2 for usage and 1 for a missing folder.
            if (arguments.Count < 3 || Find(connection, Key(schema, arguments[1])) == null)
            {
                Console.Error.WriteLine(arguments.Count < 3 ? "usage: insert <folder id> <name> [<description>]" : "no folder " + arguments[1]);
                return arguments.Count < 3 ? 2 : 1;
            }
            // An extension selects a document. For example, "plan.dwg" becomes a document named
            // "plan" with FileName "plan.dwg", while "Drawings" becomes a folder.
            bool document = Path.HasExtension(arguments[2]);
            IECClass ecClass = schema[document ? "DMSDocument" : "DMSFolder"];
            // Only the Insertable assertion is requested, and the insert stops before any change
            // set is built when the class does not support it.
            PersistenceServicePolicy policy = PersistenceServiceFactory.GetService().GetClassPolicy(connection, ecClass, null, new[] { PersistenceServicePolicy.PolicyAssertionNames.Insertable });
            if (!policy.GetAssertionValue(PersistenceServicePolicy.PolicyAssertionNames.Insertable).Supported)
            {
                Console.Error.WriteLine("no " + ecClass.Name + " can be inserted");
                return 1;
            }
            // The parent folder is not loaded. An instance carrying only its id is enough to be
            // the target of the parent relationship.
            IECInstance folder = schema["DMSFolder"].CreateInstance();
            folder.InstanceId = arguments[1];
            IECInstance instance = ecClass.CreateInstance();
            // Ids take the forms shown. For folder 12, a document gets "12_-1" and a folder gets
            // "-1".
            instance.InstanceId = document ? arguments[1] + "_-1" : "-1";
            instance.SetAsString("Name", document ? Path.GetFileNameWithoutExtension(arguments[2]) : arguments[2]);
            if (document)
                instance.SetAsString("FileName", arguments[2]);
            if (arguments.Count > 3)
                instance.SetAsString("Description", arguments[3]);
            ((ECInstance)instance).AddRelatedInstance(schema[document ? "DocumentParent" : "FolderParent"] as IECRelationshipClass, RelatedInstanceDirection.Forward, folder);
            return Commit(connection, instance, ChangeSetElementState.Inserted) ? Reread(connection, instance) : 1;
        }

        /// <summary>Imports the schema of an XML file: its classes below DMSEnvironment become environments of the data source.</summary>
        static int Import(RepositoryConnection connection, string schemaFile)
        {
            IECSchema schema;
            // The whole file is deserialized and the stream is closed before the schema is sent to
            // the provider.
            using (FileStream stream = new FileStream(schemaFile, FileMode.Open, FileAccess.Read))
                schema = new ECSchemaXmlStreamReader(stream).Deserialize();
            // The schema is imported under the EC plugin id of the connection's repository.
            PersistenceServiceFactory.GetService().ImportSchema(connection, connection.RepositoryIdentifier.ECPluginID, schema, null);
            Console.WriteLine("imported " + schema.FullName);
            return 0;
        }

        /// <summary>Sends operations for an instance; prints each error the provider reports.</summary>
        static bool Execute(RepositoryConnection connection, IECInstance instance, params ECOperation[] operations)
        {
            // Errors are not thrown. The handler logs each one and sets this captured flag, which
            // decides the return value.
            bool failed = false;
            BatchExecutionController<IECInstance> controller = new BatchExecutionController<IECInstance>(false);
            controller.ExecutionResultAvailable += (s, e) =>
            {
                if (e.Result.Error != null)
                {
                    Console.Error.WriteLine(instance.InstanceId + ": " + e.Result.Error.Message);
                    failed = true;
                }
            };
            // A pageable container over just this instance feeds the operations. It is disposed
            // once ExecuteOperations returns.
            using (PageableContainer<IECInstance> container = new PageableContainer<IECInstance>(connection, 1, 1, new ForwardCursorDataSupplier<IECInstance>(new[] { instance })))
                PersistenceServiceFactory.GetService().ExecuteOperations(connection, container, null, operations, LoadModifiers.None, WriteModifiers.None, controller, null);
            return !failed;
        }

        /// <summary>Commits a change set of the instance in the state given; prints each error the provider reports.</summary>
        static bool Commit(RepositoryConnection connection, IECInstance instance, ChangeSetElementState state)
        {
            bool failed = false;
            BatchExecutionController<IECInstance> controller = new BatchExecutionController<IECInstance>(false);
            controller.ExecutionResultAvailable += (s, e) =>
            {
                if (e.Result.Error != null)
                {
                    Console.Error.WriteLine(instance.InstanceId + ": " + e.Result.Error.Message);
                    failed = true;
                }
            };
            // Each change set carries one instance in the given state: Inserted, Modified or
            // Deleted.
            ChangeSet changes = new ChangeSet();
            changes.Add(instance, state);
            PersistenceServiceFactory.GetService().CommitChangeSet(connection, changes, null, WriteModifiers.None, null, null, controller, null);
            return !failed;
        }

        /// <summary>Prints the instance as the data source holds it now.</summary>
        static int Reread(RepositoryConnection connection, IECInstance instance)
        {
            // The typed key is built from the instance's class and id, so the lookup finds the
            // stored copy of this instance only.
            IECInstance stored = Find(connection, new ECTypedKey(instance));
            if (stored == null)
            {
                Console.Error.WriteLine("no " + instance.ClassDefinition.Name + " " + instance.InstanceId);
                return 1;
            }
            Print(stored);
            // Only documents have an environment sheet, so folders print their properties alone.
            if (stored.ClassDefinition.Name == "DMSDocument")
                PrintAttributes(connection, stored);
            return 0;
        }

        /// <summary>A document's attributes: the sheet of its folder's environment, where the folder has one.</summary>
        static void PrintAttributes(RepositoryConnection connection, IECInstance document)
        {
            IECSchema schema = document.ClassDefinition.Schema;
            // The first query finds the document's folder by the document's ProjectID and pulls in
            // the Name of its related DMSEnvironmentInfo.
            ECQuery folder = QueryHelper.CreateQuery(schema, "DMSFolder");
            folder.WhereClause.Add(new ECInstanceIdExpression(document["ProjectID"].StringValue));
            QueryHelper.SelectRelatedProperties(folder, "FolderEnvironment", RelatedInstanceDirection.Forward, "DMSEnvironmentInfo", "Name");
            string environment;
            using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(connection, folder, -1))
                environment = results.SelectMany(f => f.GetRelationshipInstances()).Select(r => r.Target.GetAsString("Name")).FirstOrDefault();
            // The sheet is the class named after the environment in Bentley_DMS_Dynamic 1.0,
            // matched exactly. With no environment or no such class, nothing is printed.
            IECClass sheet = environment == null ? null : PersistenceServiceFactory.GetService().LocateSchema(connection, "Bentley_DMS_Dynamic", 1, 0, SchemaMatchType.Exact)[environment];
            if (sheet == null)
                return;
            ECQuery attributes = QueryHelper.CreateQuery(schema, "DMSDocument");
            attributes.WhereClause.Add(new ECInstanceIdExpression(document.InstanceId));
            // The second query selects the document's related instances of the sheet class through
            // DocumentEnvironment.
            attributes.SelectClause.SelectedRelatedInstances.Add(new RelatedInstanceSelectCriteria(new QueryRelatedClassSpecifier(schema["DocumentEnvironment"] as IECRelationshipClass, RelatedInstanceDirection.Forward, sheet), true));
            using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(connection, attributes, -1))
                foreach (IECRelationshipInstance related in results.SelectMany(d => d.GetRelationshipInstances()))
                    Console.WriteLine("  " + environment + ": " + string.Join(", ", sheet.Cast<IECProperty>().Select(p => p.Name + "=" + (related.Target.GetAsString(p.Name) ?? ""))));
        }
    }
}
