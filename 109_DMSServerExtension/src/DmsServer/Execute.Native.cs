// The halves of the execute handler and the file access helper whose bodies were native: deleting objects, new
// versions, document codes, passwords, and the retrieval, check-in and removal of documents' files through the DMS
// server API.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using DmsUtility;

namespace DMSServerExtension
{
    public partial class ExecuteHandler
    {
        /// <summary>Deletes a document or an empty folder; false for the instances of other classes.</summary>
        protected virtual bool DeleteObject(IECInstance instance)
        {
            // error carries the status handed to ThrowOnError at the end: 0 for success, otherwise
            // DMSInstance.CommitFailed.
            int error;
            // string.Equals is ordinal and case-sensitive, so only the exact class names
            // "DMSDocument" and "DMSFolder" match.
            if (instance.ClassDefinition.Name.Equals("DMSDocument"))
            {
                int projectId, documentId;
                DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
                // The API's nonzero result means success. Here it is turned into status 0, and a
                // zero result becomes CommitFailed.
                error = 0 != Module1.aaApi_DeleteDocument(projectId, documentId) ? 0 : DMSInstance.CommitFailed;
                // The document cache is outdated before ThrowOnError runs, so it is marked stale
                // even when the delete failed.
                DmsCache.Get(m_executionData.Connection).OutdateDocumentCache();
            }
            else if (instance.ClassDefinition.Name.Equals("DMSFolder"))
            {
                // A folder's instance id is a bare integer. int.Parse throws a FormatException for
                // anything else.
                error = 0 != Module1.aaApi_DeleteProject(int.Parse(instance.InstanceId, CultureInfo.InvariantCulture)) ? 0 : DMSInstance.CommitFailed;
                DmsCache.Get(m_executionData.Connection).OutdateProjectCache();
            }
            else
                return false;
            // ThrowOnError throws a DMSException for a nonzero status. Only when the delete
            // succeeds does the method go on to report true, which tells the caller the instance
            // was handled.
            Utilities.ThrowOnError(DMSRepositoryProvider.GetDMSSession(m_executionData.Connection, true), error, false);
            return true;
        }

        /// <summary>Makes a new version of the document (a copy of its file); the instance learns the new version's key.</summary>
        protected virtual void CreateVersion(NewVersionOperation operation, IECInstance instance)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            // A null label is sent as an empty string. A returned version id of 0 is treated as
            // failure.
            int versionId = Module1.aaApi_NewDocumentVersion(projectId, documentId, operation.Label ?? "");
            Utilities.ThrowOnError(DMSRepositoryProvider.GetDMSSession(m_executionData.Connection, true), 0 == versionId ? DMSInstance.CommitFailed : 0, false);
            // The new key keeps the original folder id and uses the returned version id as the
            // document id. For example, folder 7 with new version 41 gives CreateDocumentKey(7,
            // 41).
            instance.ExtendedDataValueSetter["PWNewVersion"] = DmsUtilities.CreateDocumentKey(projectId, versionId);
            // The cache is outdated only after a successful version, because ThrowOnError has
            // already thrown on failure.
            DmsCache.Get(m_executionData.Connection).OutdateDocumentCache();
        }

        /// <summary>Gives the document a code: its folder's id and its own, kept as its attribute DocumentCode.</summary>
        protected virtual void GenerateDocumentCode(GenerateCodeOperation operation, IECInstance instance)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            // D4 and D6 pad with zeros to a minimum width but never truncate. For example, 12 and
            // 345 give "0012-000345", and folder 12345 gives "12345-000345".
            string code = string.Format(CultureInfo.InvariantCulture, "{0:D4}-{1:D6}", projectId, documentId);
            Utilities.ThrowOnError(DMSRepositoryProvider.GetDMSSession(m_executionData.Connection, true),
                0 != Module1.aaApi_SetDocumentAttribute(projectId, documentId, "DocumentCode", code) ? 0 : DMSInstance.CommitFailed, false);
            // The instance's extended data receives the code only after the attribute was written,
            // because a failed write has already thrown.
            instance.ExtendedDataValueSetter["DocumentCode"] = code;
        }

        /// <summary>
        /// Clears the code by writing an empty DocumentCode attribute. Unlike GenerateDocumentCode,
        /// it leaves the instance's extended data untouched.
        /// </summary>
        protected virtual void RemoveDocumentCode(ClearDocumentCode operation, IECInstance instance)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            Utilities.ThrowOnError(DMSRepositoryProvider.GetDMSSession(m_executionData.Connection, true),
                0 != Module1.aaApi_SetDocumentAttribute(projectId, documentId, "DocumentCode", "") ? 0 : DMSInstance.CommitFailed, false);
        }

        /// <summary>Changes the password of the user signed in; the old one must fit.</summary>
        protected virtual void ChangePassword(ChangePasswordOperation operation)
        {
            // A null old or new password is sent as an empty string. A zero result from the API
            // raises error 50011.
            if (0 == Module1.aaApi_ChangeUserPassword(operation.OldPassword ?? "", operation.NewPassword ?? ""))
                throw new DMSException("The password could not be changed", 50011, null);
        }
    }

    /// <summary>Writes the user's numeric settings: each property with a DMS_BUFFERCOLUMNID sets the setting of that id.</summary>
    public class UserSettingsHandler : IOperationsExecutor
    {
        private readonly ExecutionData m_executionData;

        public UserSettingsHandler(ExecutionData executionData)
        {
            m_executionData = executionData;
        }

        /// <summary>
        /// Each instance is checked against every property of its class. A failed write is reported
        /// as an execution result rather than thrown, so the remaining properties are still
        /// written.
        /// </summary>
        public virtual void ExecuteOperations(IList<IECInstance> instances, IList<ECOperation> operationSequence)
        {
            foreach (IECInstance instance in instances)
            {
                foreach (IECProperty property in instance.ClassDefinition)
                {
                    IECInstance column = property.GetCustomAttributes("DMS_BUFFERCOLUMNID");
                    IECPropertyValue value = instance.GetPropertyValue(property.Name);
                    // A property is skipped when it has no column attribute, when the attribute
                    // has no VALUE, or when the value is missing or null.
                    if (null == column || null == column.GetPropertyValue("VALUE") || null == value || value.IsNull)
                        continue;
                    // A bool becomes 1 or 0. Any other value goes through Convert.ToInt32, which
                    // parses strings with the invariant culture and rounds fractions to even, so
                    // 2.5 gives 2. A value that cannot be converted throws and ends the whole
                    // loop.
                    int number = value.NativeValue is bool ? ((bool)value.NativeValue ? 1 : 0) : Convert.ToInt32(value.NativeValue, CultureInfo.InvariantCulture);
                    // The attribute's VALUE is the id of the setting to write. A zero result
                    // raises a DMSException that names the property.
                    if (0 == Module1.aaApi_SetNumericSetting(column.GetPropertyValue("VALUE").IntValue, number))
                        m_executionData.BatchExecutionController.RaiseExecutionResultAvailable(new ExecutionResult<IECInstance>(operationSequence, instance,
                            new ExecutionError(0, new DMSException("The setting could not be written", 50012, property.Name)), m_executionData.Connection.RepositoryIdentifier.ECPluginID));
                }
            }
        }
    }

    public partial class FileAccessHelper
    {
        private const uint CheckOutFlag = 0x8000;
        private const uint NoLockFlag = 0x2;
        private const uint LockedExportFlag = 0x1;
        private const uint ExportFlag = 0x20000;

        /// <summary>
        /// Copies a document's file (a folder's: the files of its documents) into destinationDir through the DMS server API,
        /// checked out where the flags ask for a lock, and records where each copy went.
        /// </summary>
        protected unsafe void DoRetrieveFile(IECInstance instance, string destinationDir, uint flags, LoadModifiers loadModifiers,
            IExecutionStatusController delayedExceptionHandler, StreamSetThread transferThread, ref IEnumerable<IECInstance> references)
        {
            DMSSession dmsSession = DMSRepositoryProvider.GetDMSSession(m_connection, true);
            bool export = 0 != (flags & (ExportFlag | LockedExportFlag));
            // An export happens when ExportFlag or LockedExportFlag is set, and it locks only with
            // LockedExportFlag. Otherwise a lock needs CheckOutFlag without NoLockFlag. For
            // example, 0x8000 checks out, 0x8002 copies out, and 0x20001 exports with a lock.
            bool obtainLock = export ? 0 != (flags & LockedExportFlag) : 0 != (flags & CheckOutFlag) && 0 == (flags & NoLockFlag);
            if (instance.ClassDefinition.Name.Equals("DMSFolder"))
            {
                // A folder is passed on as its integer id to FetchFolderHierarchy, which does the
                // whole retrieval; nothing below runs for it.
                FetchFolderHierarchy(dmsSession, instance, destinationDir, null, destinationDir, int.Parse(instance.InstanceId, CultureInfo.InvariantCulture),
                    flags, loadModifiers, delayedExceptionHandler, transferThread, ref references);
                return;
            }
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            // The target directory is chosen in this order: PWTargetPath if set, else the
            // directory part of the relative document path (non-exports only), else
            // destinationDir. For example, a relative path a\b\file gives destinationDir\a\b.
            string targetDir = destinationDir;
            string targetPath = instance.ExtendedData.GetValueAs<string>("PWTargetPath", null);
            if (!export)
            {
                string relative = GetRelativeDocumentPath(m_connection, instance);
                if (null != relative)
                    targetDir = Path.Combine(destinationDir, Path.GetDirectoryName(relative));
            }
            if (null != targetPath)
                targetDir = targetPath;
            // CreateDirectory also creates any missing parent directories and does nothing where
            // the directory already exists.
            Directory.CreateDirectory(targetDir);
            char[] localPath = new char[4096];
            // The set is created before the copy. On failure it is freed before ThrowOnError
            // throws; on success it is handed to UpdateProcessedInstance.
            void* chklSet = Module1.dmsChklSetCreate();
            fixed (char* local = localPath)
            {
                // The API writes the local path of the copy into the fixed 4096-character buffer.
                // A result of 0 means the copy failed.
                int copied = obtainLock ? Module1.aaApi_CheckOutDocument(projectId, documentId, targetDir, local, localPath.Length)
                    : Module1.aaApi_CopyOutDocument(projectId, documentId, targetDir, local, localPath.Length);
                if (0 == copied)
                {
                    Module1.dmsChklSetFree(chklSet);
                    Utilities.ThrowOnError(dmsSession, DMSInstance.CommitFailed, false);
                }
                // new string(local) reads the path up to its terminating NUL. The last argument
                // records the mode: 2 for an export, 1 for a locked check-out, 0 for a plain copy.
                Module1.dmsChklSetAdd(chklSet, projectId, documentId, new string(local), export ? 2 : obtainLock ? 1 : 0);
            }
            if (obtainLock)
                NamedValueAccessor<LockDescriptor, LockDescriptor>.SetIn(instance.ExtendedDataValueSetter, new LockDescriptor(m_connection.RepositoryIdentifier.ECPluginID, LockState.Locked));
            // references is replaced only by a non-empty result, so the caller's value survives
            // when nothing was processed.
            ArrayListDataSupplier processed = UpdateProcessedInstance(instance, chklSet, loadModifiers, false);
            if (null != processed && processed.Count > 0)
                references = processed;
        }

        /// <summary>Prepares a folder's retrieval: its documents, to be fetched with it.</summary>
        public void PrepareRetrieveOperation(IECInstance instance, string operationName, bool needsLock, LoadModifiers loadModifiers, IList<IECInstance> currentSet)
        {
            // Only folders need preparing; the call returns at once for any other class.
            if (!instance.ClassDefinition.Name.Equals("DMSFolder"))
                return;
            IECSchema schema = instance.ClassDefinition.Schema;
            ECQuery query = QueryHelper.CreateQuery(schema, "DMSDocument");
            query.SelectClause.SelectAllProperties = true;
            WhereCriteria parent = new WhereCriteria();
            parent.Add(new ECInstanceIdExpression(instance.InstanceId));
            // The query selects every DMSDocument related through DocumentParent, in the forward
            // direction, to the DMSFolder with this instance id.
            query.WhereClause.Add(new RelatedCriterion(new RelatedClassSpecifier(schema["DocumentParent"] as IECRelationshipClass, RelatedInstanceDirection.Forward, schema["DMSFolder"]), parent));
            ArrayListDataSupplier documents = new ArrayListDataSupplier();
            // The using block disposes the query results once they have been copied into the
            // supplier.
            using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(m_connection, query, -1))
                documents.AddRange(results);
            instance.ExtendedDataValueSetter["PreparedInstances"] = documents;
        }

        /// <summary>Deletes the local copy of the instance's file (and its backups) and forgets it.</summary>
        public void PurgeFile(IECInstance instance, PurgeLocalBackingFileOperation operation, LoadModifiers loadModifiers, ref IEnumerable<IECInstance> references)
        {
            // The path must be read before the descriptor is removed below, because
            // GetRelativeDocumentPath prefers the descriptor's recorded path.
            string relativePath = GetRelativeDocumentPath(m_connection, instance);
            ResourceManager.PurgeBackups(instance);
            // The file is deleted only when a path was found and the file exists at that path
            // under the working directory.
            if (null != relativePath && File.Exists(Path.Combine(ResourceManager.WorkingDirectory, relativePath)))
                File.Delete(Path.Combine(ResourceManager.WorkingDirectory, relativePath));
            NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.RemoveFrom(instance.ExtendedData);
        }

        /// <summary>Removes the document's file from the data source.</summary>
        public void RemoveFile(IECInstance instance, RemoveBackingFileOperation operation)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            Utilities.ThrowOnError(DMSRepositoryProvider.GetDMSSession(m_connection, true), 0 != Module1.aaApi_RemoveDocumentFile(projectId, documentId) ? 0 : DMSInstance.CommitFailed, false);
        }

        /// <summary>
        /// Sends the local copy back to the data source (promote: the copy the instance was retrieved to, else the one at
        /// the place it was checked out to) and, with release, checks the document in.
        /// </summary>
        protected void PutFile(IECInstance instance, bool promotePrivateWorkingCopy, bool releaseLock, string comments, LoadModifiers loadModifiers, IExtendedParameters contextData, ref IEnumerable<IECInstance> references)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            FileBackedDescriptor descriptor;
            // There are three cases. Without promote, localFile is "". With promote and a
            // descriptor, it is that copy under the working directory. With promote and no
            // descriptor, it is null.
            string localFile = !promotePrivateWorkingCopy ? "" : NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(instance.ExtendedData, out descriptor)
                ? Path.Combine(ResourceManager.WorkingDirectory, descriptor.RelativePath) : null;
            Utilities.ThrowOnError(DMSRepositoryProvider.GetDMSSession(m_connection, true),
                0 != Module1.aaApi_CheckInDocument(projectId, documentId, localFile, releaseLock ? 1 : 0) ? 0 : DMSInstance.CommitFailed, false);
            // The lock state becomes None only after a check-in that released the lock succeeded.
            if (releaseLock)
                NamedValueAccessor<LockDescriptor, LockDescriptor>.SetIn(instance.ExtendedDataValueSetter, new LockDescriptor(m_connection.RepositoryIdentifier.ECPluginID, LockState.None));
        }

        /// <summary>The client's host the context names ("PWClientHost"), without its domain; null where client and server are one.</summary>
        protected static string GetTargetHost(RepositoryConnection connection, IExtendedParameters contextData, bool withDomain)
        {
            // A null context or a missing "PWClientHost" value yields null, the same as a client
            // on the server.
            string host = null == contextData ? null : contextData.GetValueAs<string>("PWClientHost", null);
            // Both names go through GetHostName and are compared ignoring case. A client that
            // matches this machine's name gets null.
            if (null == host || string.Equals(GetHostName(host), GetHostName(Environment.MachineName), StringComparison.OrdinalIgnoreCase))
                return null;
            return withDomain ? host : GetHostName(host);
        }

        /// <summary>The documents a document references: rows of the data source's table "references" (master's folder and id, reference's folder and id).</summary>
        protected static unsafe ArrayListDataSupplier GetDependentInstances(RepositoryConnection connection, IECInstance instance, IExtendedParameters contextData, bool includeDependencies)
        {
            int projectId, documentId;
            DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            List<string> keys = new List<string>();
            // The filter names the master document's folder and id in columns 1 and 2. Each
            // matching row's columns 3 and 4 are turned into a document key.
            _DMSBUFFER* rows = Module1.aaApi_SelectTableFiltered("references", string.Format(CultureInfo.InvariantCulture, "1={0};2={1}", projectId, documentId));
            try
            {
                for (int i = 0; i < Module1.aaApi_DmsDataBufferGetCount(rows); i++)
                    keys.Add(DmsUtilities.CreateDocumentKey(Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 3, i), Module1.aaApi_DmsDataBufferGetNumericProperty(rows, 4, i)));
            }
            finally
            {
                Module1.aaApi_DmsDataBufferFree(rows);
            }
            ArrayListDataSupplier references = new ArrayListDataSupplier(keys.Count);
            // With no reference rows, the empty supplier is returned without running a query.
            if (0 == keys.Count)
                return references;
            ECQuery query = QueryHelper.CreateQuery(instance.ClassDefinition.Schema, "DMSDocument");
            query.SelectClause.SelectAllProperties = true;
            // A single id expression holding all the collected keys fetches the referenced
            // documents in one query.
            query.WhereClause.Add(new ECInstanceIdExpression(keys.ToArray()));
            using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(connection, query, -1))
                references.AddRange(results);
            return references;
        }

        /// <summary>Where the instance's file lies below the working directory: as retrieved, else made from its folder, version and file name.</summary>
        protected static string GetRelativeDocumentPath(RepositoryConnection connection, IECInstance instance)
        {
            FileBackedDescriptor descriptor;
            // A path recorded at retrieval wins over one built from the instance's properties.
            if (NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(instance.ExtendedData, out descriptor))
                return descriptor.RelativePath;
            int projectId, documentId;
            try
            {
                DmsUtilities.ParseDocumentKey(instance.InstanceId, out projectId, out documentId);
            }
            catch (Exception)
            {
                // A key that cannot be parsed yields null instead of an exception. The callers
                // then use their fallback directory or skip the delete.
                return null;
            }
            // Each property is read only when the class defines it. A missing file name stays
            // null, and a missing or null OriginalNo or VersionNo counts as 0.
            string fileName = instance.ClassDefinition["FileName"] == null ? null : instance.GetAsString("FileName");
            int original = instance.ClassDefinition["OriginalNo"] == null || null == instance.GetPropertyValue("OriginalNo") ? 0 : instance["OriginalNo"].IntValue;
            int version = instance.ClassDefinition["VersionNo"] == null || null == instance.GetPropertyValue("VersionNo") ? 0 : instance["VersionNo"].IntValue;
            return GetRelativeDocumentPath(projectId, documentId, null, original, version, fileName);
        }

        /// <summary>
        /// Retrieves a file that the instance already has a local copy of: the copy stays where it is current (not older
        /// than the data source's file), else the file is fetched again.
        /// </summary>
        private class FileRetrievalController
        {
            private readonly FileAccessHelper m_helper;
            private readonly IECInstance m_instance;
            private readonly FileResourceManager m_resourceManager;
            private readonly bool m_obtainLock;
            private readonly LoadModifiers m_loadModifiers;

            public FileRetrievalController(FileAccessHelper helper, IECInstance instance, FileResourceManager resourceManager, RetrieveBackingFileOperation operation, bool obtainLock, LoadModifiers loadModifiers)
            {
                m_helper = helper;
                m_instance = instance;
                m_resourceManager = resourceManager;
                m_obtainLock = obtainLock;
                m_loadModifiers = loadModifiers;
            }

            public unsafe void Run()
            {
                // GetFrom is used rather than TryGetFrom, since this controller runs only for
                // instances that already have a descriptor.
                FileBackedDescriptor descriptor = NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.GetFrom(m_instance.ExtendedData);
                string local = Path.Combine(m_resourceManager.WorkingDirectory, descriptor.RelativePath);
                int projectId, documentId;
                DmsUtilities.ParseDocumentKey(m_instance.InstanceId, out projectId, out documentId);
                char[] stored = new char[4096];
                fixed (char* path = stored)
                {
                    // The local copy is current only if no lock is wanted, the local file exists,
                    // the API gives the stored file's path, and the stored file was last written
                    // no later than the local copy. For example, stored at 10:00 and local at
                    // 10:05 keeps the copy. If any condition fails, the file is fetched again.
                    bool current = !m_obtainLock && File.Exists(local) && 0 != Module1.aaApi_GetDocumentStoragePath(projectId, documentId, path, stored.Length)
                        && File.GetLastWriteTimeUtc(new string(path)) <= File.GetLastWriteTimeUtc(local);
                    if (current)
                        return;
                }
                // The old descriptor is removed so that the new retrieval records the new copy's
                // location instead.
                NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.RemoveFrom(m_instance.ExtendedDataValueSetter);
                IEnumerable<IECInstance> references = null;
                // 0x8000 sets CheckOutFlag alone, so DoRetrieveFile checks out with a lock. 0x8022
                // has neither export flag and includes NoLockFlag, so it copies out without a
                // lock.
                m_helper.DoRetrieveFile(m_instance, m_resourceManager.WorkingDirectory, m_obtainLock ? 0x8000u : 0x8022u, m_loadModifiers, null, null, ref references);
            }
        }
    }
}
