using System;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;

using Bentley.Collections;
using Bentley.ECSystem.Configuration;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECOM;
using Bentley.ECOM.ProjectWiseProvider;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.Exceptions;
using DmsUtility;
using DMSServerExtension;


namespace DMSServerExtension
{
	/// <summary>
	/// Contains the file part of the RepositoryOperationsProvider functions.
	/// </summary>
    public partial class FileAccessHelper
    {
        #region Construction

        private static bool s_defaultSimplified = false;

        // from the controlling RepositoryOperationsProvider
        private RepositoryConnection m_connection;
        private BatchExecutionController<IECInstance> m_executionController;
        private FileResourceManager m_resourceManager;
        private IExtendedParameters m_contextData;

        // from processing
        private bool m_simplified;

        static FileAccessHelper()
        {
            // Evaluate the AppSetting once
            s_defaultSimplified = Convert.ToBoolean(ConfigurationRoot.GetAppSetting("ProjectWiseProvider_SimpleFileRepositoryHandling"));
        }

        /// <summary>
        /// Initializes a new instance of the FileAccessHelper class.
        /// </summary>
        public FileAccessHelper(RepositoryConnection connection, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters contextData)
        {
            m_connection = connection;
            m_executionController = batchExecutionController;
            m_resourceManager = null;
            m_contextData = contextData;

            IExtendedParameters extraParams = m_contextData;
            if (null == extraParams || !extraParams.TryGetValueAs("PWSimplifiedFileRetrieval", out m_simplified))
            {
                m_simplified = s_defaultSimplified;
            }
        }

        /// <summary>
        /// Gets the value of the file resource manager.
        /// </summary>
        protected virtual FileResourceManager ResourceManager
        {
            get
            {
                if (null == m_resourceManager)
                {
                    m_resourceManager = new FileResourceManager(m_connection);
                }
                return m_resourceManager;
            }
        }
        #endregion

        #region Public file retrieval

        /// <summary>
        /// Copies the document file into the specified export path.
        /// </summary>
        /// <param name="instance">The document instance</param>
        /// <param name="operation">The ExportBackingFileOperation instance passed to the Provider</param>
        /// <param name="obtainLock">True if the file must be locked when the operation is not view-only</param>
        /// <param name="loadModifiers">An enum representing the provider options passed in the ExecutionModifiers</param>
        /// <param name="delayedExceptionHandler">A delayed exception handler</param>
        /// <param name="references">Returns the secondary results</param>
        public void RetrieveFile(IECInstance instance, ExportBackingFileOperation operation, bool obtainLock, LoadModifiers loadModifiers, IExecutionStatusController delayedExceptionHandler, ref IEnumerable<IECInstance> references)
        {
            const uint LockedExportFlags = 0x1;
            const uint UnlockedExportFlags = 0x20000;
            const uint ForceZipUnzipFlag = 0x40000;

            uint flags = obtainLock ? LockedExportFlags : UnlockedExportFlags;
            if (operation is ExportViewedFileOperation) flags |= ForceZipUnzipFlag;

            DoRetrieveFile(instance, operation.ExportPath, flags, loadModifiers, delayedExceptionHandler, null, ref references);
        }

        /// <summary>
        /// Copies the document file into the specified export path.
        /// </summary>
        /// <param name="instance">The document instance</param>
        /// <param name="operation">The RetrieveBackingFileOperation instance passed to the Provider</param>
        /// <param name="obtainLock">True if the file must be locked when the operation is not view-only</param>
        /// <param name="loadModifiers">An enum representing the provider options passed in the ExecutionModifiers</param>
        /// <param name="delayedExceptionHandler">A delayed exception handler</param>
        /// <param name="references">Returns the secondary results</param>
        public void RetrieveFile(IECInstance instance, RetrieveBackingFileOperation operation, bool obtainLock, LoadModifiers loadModifiers, IExecutionStatusController delayedExceptionHandler, ref IEnumerable<IECInstance> references)
        {
            FileBackedDescriptor dissection = null;
            if (!m_simplified && NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.TryGetFrom(instance.ExtendedData, out dissection))
            {
                FileRetrievalController retrievalController = new FileRetrievalController(this, instance, ResourceManager, operation, obtainLock, loadModifiers);
                retrievalController.Run();
            }
            else
            {
                const uint LockedRetrievalFlags = 0x8000;
                const uint UnlockedRetrievalFlags = 0x8022;
                const uint ForceZipUnzipFlag = 0x40000;

                uint flags = obtainLock ? LockedRetrievalFlags : UnlockedRetrievalFlags;
                if (operation is CopyOutViewedFileOperation) flags |= ForceZipUnzipFlag;
                DoRetrieveFile(instance, ResourceManager.WorkingDirectory, flags, loadModifiers, delayedExceptionHandler, null, ref references);
            }
        }
        #endregion

        #region Public lock management

        /// <summary>
        /// Manages the lock status of the described document.
        /// </summary>
        /// <param name="instance">The document instance</param>
        /// <param name="operation">The ManageLockOperation instance passed to the Provider</param>
        /// <param name="comments">The check-in comment</param>
        /// <param name="loadModifiers">An enum representing the provider options passed in the ExecutionModifiers</param>
        /// <param name="contextData">Key-value pairs that were submitted from client for this operation.</param>
        /// <param name="references">Returns the secondary results</param>
        public void ManageLock(IECInstance instance, ManageLockOperation operation, string comments, LoadModifiers loadModifiers, IExtendedParameters contextData, ref IEnumerable<IECInstance> references)
        {
            LockDescriptor lockDescriptor = null;
            // If we're only supposed to execute in the 'locked' 
            if ((operation.OnlyExecuteIfLockHeld
                 && NamedValueAccessor<LockDescriptor, LockDescriptor>.TryGetFrom(instance.ExtendedData, out lockDescriptor)
                 && LockState.None == lockDescriptor.CurrentState)
                || (!operation.PromotePrivateWorkingCopy && !operation.ReleaseLock)) // Did the client request us to do anything?
                return;

            PutFile(instance, operation.PromotePrivateWorkingCopy, operation.ReleaseLock, comments, loadModifiers, contextData, ref references);
        }
        #endregion

        #region Helper functions
        /// <summary>
        /// Return the relative path of the named document by concatenating the specified project code (or project id), the 
        /// version of the original document (if the document id and original document ids do not match) and the given file name.
        /// </summary>
        /// <param name="projectId">the DMSProject.ProjetNo</param>
        /// <param name="documentId">the DMSDocument.DocumentNo (may be 0 or the same as the originalDocId if it has no versions)</param>
        /// <param name="projectCode">the DMSProject.Code (may be null or empty)</param>
        /// <param name="originalDocumentId">the DMSDocument.OriginalDocumentNo (the DocumentNo of the first version of the document)</param>
        /// <param name="versionNo">the DMSDocument.VersionNo (ignored if originalDocId is the same as docId)</param>
        /// <param name="fileName">the DMSDocument.FileName</param>
        /// <returns>The relative document path</returns>
        protected static string GetRelativeDocumentPath(int projectId, int documentId, string /*nullable*/projectCode, int originalDocumentId, int versionNo, string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                return null;
            }

            string folder = projectCode;

            if (string.IsNullOrEmpty(projectCode))
            {
                if (projectId >= 100000)
                {
                    folder = projectId.ToString(@"'d'0000000");
                }
                else
                {
                    folder = projectId.ToString(@"'dms'00000");
                }
            }

            if (0 != originalDocumentId)
            {
                // there is a versions hierarchy
                string versionPart = versionNo.ToString("ver00000");
                folder = Path.Combine(folder, versionPart);
            }

            string path = Path.Combine(folder, fileName);

            return path;
        }

        /// <summary>
        /// Combines two file path
        /// </summary>
        /// <param name="path1">Parent path</param>
        /// <param name="path2">File path</param>
        public static string PathCombine(string path1, string path2)
        {
            if (path1.EndsWith(":")) path1 = path1 + @"\";
            return Path.Combine(path1, path2);
        }

        /// <summary>
        /// Return the hostname only (without the server domain)
        /// </summary>
        public static string GetHostName(string hostName)
        {
            if (null == hostName) return null;
            int index = hostName.IndexOf('.');
            if (index > 0) hostName = hostName.Substring(0, index);
            return hostName.ToLower();
        }

        /// <summary>
        /// Returns the host name for the client machine or null if client and server co-habitate for this RepositoryConnection and contextData.
        /// The string may reflect the name specified by the client in the RepositoryConnection or the host specified in the contextData parameters.
        /// </summary>
        protected string GetClientHost()
        {
            return GetTargetHost(m_connection, m_contextData, false);
        }

        /// <summary>
        /// Represents a path segment and its project Id.
        /// </summary>
        protected class SubfolderPath
        {
            public int ProjectId;
            public string Path;
        }

        /// <summary>
        /// Analyses the DMSCheckoutLocationSet to prepare all documents for processing.  Applies purgeBackups flag.
        /// </summary>
        protected unsafe ArrayListDataSupplier UpdateProcessedInstance(IECInstance instance, void* hChklSet, LoadModifiers loadModifiers, bool purgeBackups)
        {
            using (ChklSetAccessor chklSet = new ChklSetAccessor(DMSRepositoryProvider.GetDMSSession(m_connection, true), hChklSet))
            {
                // No entries means no files
                int totalCountProcessed = chklSet.GetCount();
                if (0 >= totalCountProcessed)
                {
                    NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.RemoveFrom(instance.ExtendedData);
                    instance.ExtendedData.Remove("PWTargetLocation");
                    return null;
                }

                IECClass documentClass = instance.ClassDefinition.Schema.GetClass("DMSDocument");
                bool needsTargetLocation = false;
                if (null != m_contextData && 
                    !m_contextData.TryGetValueAs("PWNeedsTargetLocation", out needsTargetLocation))
                {
                    needsTargetLocation = false;
                }
                ArrayListDataSupplier arrayList = null;
                if (0 != (loadModifiers & LoadModifiers.PrepareAdditionalInstances))
                {
                    arrayList = new ArrayListDataSupplier();
                }

                for (int index = 0; index < totalCountProcessed; ++index)
                {
                    int documentProjectId = chklSet.GetProjectId(index);
                    int documentId = chklSet.GetDocumentId(index);
                    string documentInstanceId = DmsUtility.Utilities.CreateDocumentKey(documentProjectId, documentId);

                    IECInstance prepareInstance;
                    if (documentInstanceId == instance.InstanceId)
                    {
                        // the original instance will be at the top of the list       
                        prepareInstance = instance;
                    }
                    else
                    {
                        prepareInstance = documentClass.CreateInstance();
                        prepareInstance.InstanceId = documentInstanceId;

                        if (null != arrayList)
                        {
                            arrayList.Add(prepareInstance);
                        }
                    }

                    chklSet.PrepareCheckoutLocation(m_connection, ResourceManager, prepareInstance, index, /*setAsSynchronized*/ false, needsTargetLocation);

                    if (purgeBackups)
                    {
                        ResourceManager.PurgeBackups(prepareInstance);
                    }

                    string relativePath = GetRelativeDocumentPath(m_connection, prepareInstance);
                    if (null != relativePath)
                    {
                        string fullPath = Path.Combine(ResourceManager.WorkingDirectory, relativePath);
                        FileResourceManager.Purge(fullPath);
                    }
                }
                return arrayList;
            }
        }

        protected unsafe void FetchFolderHierarchy(
            DMSSession dmsSession,
            IECInstance instance, string destinationDir,
            char* clientHost,
            string clientDestinationDir, int projectId,
            uint flags, LoadModifiers loadModifiers,
            IExecutionStatusController delayedExceptionHandler,
            StreamSetThread transferThread,
            ref IEnumerable<IECInstance> references)
        {
            // Prepare the exported documents (folder thumbnails)
            ArrayListDataSupplier preparedInstances = null;

            if (((IReadAndRemoveNamedValues<object>)instance.ExtendedData)
                .TryGetValueAs("PreparedInstances", out preparedInstances)
                && null != preparedInstances)
            {
                List<IECInstance> secondaryResults = new List<IECInstance>();
                foreach (IECInstance relatedInstance in preparedInstances.Items)
                {
                    try
                    {
                        // Fetch other related files as additional instances
                        IEnumerable<IECInstance> innerReferences = null;
                        DoRetrieveFile(relatedInstance, destinationDir, flags, loadModifiers, delayedExceptionHandler, transferThread, ref innerReferences);
                        if (null != innerReferences)
                        {
                            secondaryResults.AddRange(innerReferences);
                        }
                    }
                    catch (BaseException ex)
                    {
                        ((IAddAndSetNamedValues<object>)relatedInstance.ExtendedDataValueSetter)["PWError"] = ex.Message;  
                    }
                    references = secondaryResults;
                }
            }
        }

        /// <summary>
        /// Reduce the display name to a reasonable path segment.
        /// </summary>
        protected unsafe string FolderNameToDirectoryName(bool showDescriptions, char* name, char* description)
        {
            if (0 != (nint)description)
            {
                // Trim the description
                uint ch = *(ushort*)description;
                if (0 < ch)
                {
                    while (' ' >= ch)
                    {
                        description += 1;
                        ch = *(ushort*)description;
                        if (0 >= ch) break;
                    }
                }
            }

            if (showDescriptions && 0 != (nint)description && 0 != *(ushort*)description)
            {
                // Use the description if we're told to and if there is one
                name = description;
            }

            // The normalized folder name
            return ReplaceInvalidPathChars(new string(name));
        }

        protected void PrepareSubfolderRelativePaths(
            DMSSession dmsSession,
            int projectId,
            Dictionary<int, List<int>> parentToChildren,
            Dictionary<int, string> folderNames,
            string parentPath, bool rootFolder,
            List<SubfolderPath> collectedPaths)
        {
            if (!folderNames.ContainsKey(projectId))
            {
                Log.Logger.error("Exported folder not found");
                DmsUtility.Utilities.ThrowOnError(dmsSession, 100, false);
            }
            else
            {
                SubfolderPath path = new SubfolderPath();
                path.ProjectId = projectId;

                string folderPath = null;
                if (!string.IsNullOrEmpty(parentPath))
                {
                    folderPath = string.Format(@"{0}\{1}", parentPath, folderNames[projectId]);
                }
                else if (!rootFolder)
                {
                    folderPath = folderNames[projectId];
                }
                path.Path = folderPath;
                collectedPaths.Add(path);

                // Dig into the next level if there is one
                if (parentToChildren.ContainsKey(projectId))
                {
                    foreach (int ch in parentToChildren[projectId])
                    {
                        this.PrepareSubfolderRelativePaths(dmsSession, ch, parentToChildren, folderNames, folderPath, false, collectedPaths);
                    }
                }
            }
        }

        protected void CollectExportedDocumentReferences(IECInstance instance, string path, bool createSubfolders, ICollection<int> exportedFolders)
        {
            // Collect the referenced instances we need
            ArrayListDataSupplier instances = GetDependentInstances(m_connection, instance, m_contextData, /*includeDependencies?*/ false);
            if (null != instances && 0 != instances.Count)
            {
                string modifiedFilename;
                int projectId;

                // Allocate the size of the final collection using the total initially
                ArrayListDataSupplier finalInstances = new ArrayListDataSupplier(instances.Count);

                // Semantically, it's not meaningful for exportedFolders to be null unless createSubfolders is true
                bool skipSiblingFolders = null != exportedFolders;

                // Determine whether anything would be exported if we exported the earlier sibling directories
                foreach (IECInstance reference in instances)
                {
                    // Determine whether anything would be exported if we exported the earlier sibling directories
                    projectId = reference["ProjectID"].IntValue;

                    if (skipSiblingFolders && exportedFolders.Contains(projectId)) continue;

                    if (reference["FileName"].IsNull) continue;
                    
                    if (skipSiblingFolders)
                    {
                        // Will export subfolder -- give the fetch operation to the collector
                        reference.ExtendedDataValueSetter["GiveOutOnFetch"] = true;
                    }
                    else
                    {
                        // Will not export subfolder -- retrieve the document without fetching references
                        reference.ExtendedDataValueSetter["SkipFetch"] = true;
                    }

                    modifiedFilename = reference["FileName"].StringValue;

                    string fullPath;
                    if (createSubfolders)
                    {
                        // Target path includes a subpath from the instance document key such that the filename is not included
                        int versionNo = reference["VersionNo"].IntValue;
                        int originalNo = reference["OriginalNo"].IntValue;
                        fullPath = PathCombine(path, GetRelativeDocumentPath(projectId, 0, null, originalNo, versionNo, modifiedFilename));
                        string subfolderPath = System.IO.Path.GetDirectoryName(fullPath);
                        reference.ExtendedDataValueSetter["PWTargetPath"] = subfolderPath;
                    }
                    else
                    {
                        // Target path excludes a subpath from the instance document key.  
                        // This is used to support ExportFile which exports into a single destination directory.
                        // If we fetch references into the same directory, we may be overwritting files that we previously fetched.
                        string trimmedPath = path;
                        if (path.EndsWith(@":")) trimmedPath = trimmedPath + @"\";
                        fullPath = Path.Combine(trimmedPath, modifiedFilename);

                        // Avoid infinite recursion
                        if (reference.ExtendedData.ContainsKey("PWTargetLocation"))
                        {
                            if (0 == String.Compare(fullPath, reference.ExtendedData["PWTargetLocation"] as string, true /* ignoreCase */))
                            {
                                continue;
                            }

                            // Always handle self references after the fact 
                            reference.ExtendedDataValueSetter["GiveOutOnFetch"] = true;
                            reference.ExtendedData.Remove("SkipFetch");
                        }

                        // Recurse into the references of this reference, without sharing the exported folders
                        CollectExportedDocumentReferences(reference, path, true, null);
                    }
                    reference.ExtendedDataValueSetter["PWTargetLocation"] = fullPath;
                    finalInstances.Add(reference);
                }

                // Provide the instances to FetchFolderHierarchy and update the files
                instance.ExtendedDataValueSetter["PreparedInstances"] = finalInstances;
            }
        }

        /// <summary>
        /// Creates a unique path in the given directory by replacing the current file name with the DMSDocument.FileName and, 
        /// only optionally, DMSDocument.VersionString.
        /// </summary>
        protected string GenerateUniqueDownloadPath(DMSSession dmsSession, IECInstance instance, string basePath, IList<IECInstance> currentSet, string fileName, uint flags)
        {
            const uint UniqueNameFlags = 0x20001;

            // Generate a new, unique target path for the current file based on the current ".vRevision" 
            if (0 != (flags & UniqueNameFlags) && null != currentSet)
            {
                if (null == instance.FindPropertyValue("VersionString", false, false, false))
                {
                    System.Diagnostics.Debug.Fail("Required properties are not set in the exported instance");
                    return PathCombine(basePath, fileName);
                }

                // The ".vRevision"
                string versionString = instance["VersionString"].IsNull ? null : instance["VersionString"].StringValue;

                // Only modify the downloaded name if the current file isn't already downloaded
                string suffixedName = fileName;
                bool modifyName = false;

                if (!string.IsNullOrEmpty(versionString))
                {
                    // Tentative downloaded name
                    suffixedName = string.Format("{0} ({1}){2}", System.IO.Path.GetFileNameWithoutExtension(fileName), versionString, System.IO.Path.GetExtension(fileName));
                }

                foreach (IECInstance priorInstance in currentSet)
                {
                    if (!((IECNamed)priorInstance.ClassDefinition).Name.Equals("DMSDocument") || priorInstance.InstanceId == instance.InstanceId || priorInstance["FileName"].IsNull || null == priorInstance.FindPropertyValue("VersionString", false, false, false)) continue;

                    string priorFileName = priorInstance["FileName"].StringValue;
                    if (fileName != priorFileName)
                    {
                        // Would the new name clash with the name of a different fetched file
                        if (!string.IsNullOrEmpty(suffixedName) && suffixedName == priorFileName)
                        {
                            DmsUtility.Utilities.ThrowOnError(dmsSession, 20093, false);
                        }
                    }
                    else
                    {
                        // Does the new name clash with the name of the fetched file that has the  same version string
                        string priorVersionString = priorInstance["VersionString"].IsNull ? null : priorInstance["VersionString"].StringValue;
                        if (priorVersionString == versionString)
                        {
                            DmsUtility.Utilities.ThrowOnError(dmsSession, 20093, false);
                        }

                        modifyName = true;
                    }
                }

                // Change the name
                if (modifyName)
                {
                    fileName = suffixedName;
                }
            }

            string trimmedBasePath = basePath;
            if (basePath.EndsWith(@":")) trimmedBasePath = trimmedBasePath + @"\";
            return Path.Combine(trimmedBasePath, fileName);
        }

        /// <summary>
        /// Escapes the invalid file name characters and the percent sign in the specified path.
        /// </summary>
        protected string ReplaceInvalidPathChars(string path)
        {
            char[] fileNameChars = Path.GetInvalidFileNameChars();
            char[] invalidPathChars = new char[fileNameChars.Length + 1];
            Array.Copy(fileNameChars, invalidPathChars, fileNameChars.Length);
            // The escape character itself must be escaped as well
            invalidPathChars[fileNameChars.Length] = '%';

            int escapeCharIndex = path.IndexOfAny(invalidPathChars, 0);
            if (escapeCharIndex >= 0)
            {
                do
                {
                    // Convert the UTF-32 character code into hex characters
                    int escapeChar = Char.ConvertToUtf32(path, escapeCharIndex);
                    path = string.Format("{0}%{1}{2}", path.Substring(0, escapeCharIndex), escapeChar.ToString("X2"), path.Substring(escapeCharIndex + 1));
                    escapeCharIndex = path.IndexOfAny(invalidPathChars, escapeCharIndex + 1);
                }
                while (escapeCharIndex >= 0);
            }

            return path;
        }
        #endregion
    }
}
