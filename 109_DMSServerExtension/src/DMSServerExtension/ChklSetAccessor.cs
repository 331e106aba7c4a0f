using DmsUtility;

using System;
using System.IO;

using Bentley.EC.Persistence;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;


namespace DMSServerExtension
{
    /// <summary>
    /// Provides access to a DMSCheckoutLocationSet instance
    /// </summary>
    internal partial class ChklSetAccessor : CheckoutLocationAccessor
    {
        #region Infrastructure
        unsafe void* m_chklSet;

        ~ChklSetAccessor()
        {
            Dispose(false);
        }

        /// <summary>
        /// Releases the native checkout location set.
        /// </summary>
        /// <param name="disposing"></param>
        protected override unsafe void Dispose(bool disposing)
        {
            try
            {
                if (m_chklSet != null)
                {
                    Module1.dmsChklSetFree(m_chklSet);
                    m_chklSet = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        #endregion

        #region Query
        /// <summary>
        /// Number of items in the set
        /// </summary>
        public override unsafe int GetCount()
        {
            return Module1.dmsChklSetGetCount(m_chklSet);
        }

        /// <summary>
        /// ID of the folder of the specified document
        /// </summary>
        public override unsafe int GetProjectId(int row)
        {
            return Module1.dmsChklSetGetProjectId(m_chklSet, row);
        }

        /// <summary>
        /// ID of the version of the document
        /// </summary>
        public override unsafe int GetDocumentId(int row)
        {
            return Module1.dmsChklSetGetDocumentId(m_chklSet, row);
        }

        /// <summary>
        /// Whether the current version of the file is the version expected by the caller 
        /// </summary>
        public override unsafe int GetCheckOutType(int row)
        {
            return Module1.dmsChklSetGetCheckOutType(m_chklSet, row);
        }

        /// <summary>
        /// Unique ID of the document over all folders and versions
        /// </summary>
        public override unsafe _GUID* GetDocumentGuid(int row)
        {
            return Module1.dmsChklSetGetDocumentGuid(m_chklSet, row);
        }

        /// <summary>
        /// File name of the specified document
        /// </summary>
        public override unsafe char* GetLocalFileName(int row)
        {
            return Module1.dmsChklSetGetLocalFileName(m_chklSet, row);
        }

        /// <summary>
        /// Full path to the directory where the specified version of the document was downloaded
        /// </summary>
        public override unsafe char* GetLocalDirectory(int row)
        {
            return Module1.dmsChklSetGetLocalDirectory(m_chklSet, row);
        }
        #endregion

        /// <summary>
        /// Records the relative path of the downloaded document in the instance and either marks it as
        /// synchronized with the repository or attaches a file descriptor to it.
        /// </summary>
        protected override unsafe void SetDescriptor(RepositoryConnection connection, FileResourceManager resourceManager, IECInstance instance, int index, string fileName, DateTime lastUpdateTimeAtDownload, bool setAsSynchronized)
        {
            string relativePath = new string(Module1.dmsChklSetGetLocalSubDirectoryPart(m_chklSet, index)).Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
            relativePath = FileAccessHelper.PathCombine(relativePath, fileName);

            instance.ExtendedDataValueSetter["RelativePath"] = relativePath;

            if (setAsSynchronized)
            {
                resourceManager.SetAsSynchronizedWithRepository(instance, connection.RepositoryIdentifier.ECPluginID, relativePath, lastUpdateTimeAtDownload);
            }
            else
            {
                FileBackedDescriptor descriptor = new FileBackedDescriptor(connection.RepositoryIdentifier.ECPluginID, relativePath, lastUpdateTimeAtDownload);
                NamedValueAccessor<FileBackedDescriptor, FileBackedDescriptor>.SetIn(instance.ExtendedDataValueSetter, descriptor);
            }
        }
    }
}
