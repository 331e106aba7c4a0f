using System;
using System.IO;

using Bentley.Collections;
using Bentley.EC.Persistence.FileSystemResource;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Repository;
using DmsUtility;

namespace DMSServerExtension
{
    /// <summary>
    /// Provides value to the count and set of DMSCheckoutLocation items returned from a query
    /// </summary>
    public abstract class CheckoutLocationAccessor : IDisposable
    {
        #region Infrastructure
        /// <summary>
        /// Initializes the accessor for the given session.
        /// </summary>
        /// <param name="dmsSession"></param>
        public CheckoutLocationAccessor(DMSSession dmsSession) 
        { 
            m_dmsSession = dmsSession;
        }
        protected DMSSession m_dmsSession;
        #endregion

        #region Query

        /// <summary>
        /// Number of items in the set
        /// </summary>
        public abstract int GetCount();

        /// <summary>
        /// ID of the project which owns the document
        /// </summary>
        public abstract int GetProjectId(int row);

        /// <summary>
        /// ID of the version of the document
        /// </summary>
        public abstract int GetDocumentId(int row);

        /// <summary>
        /// Whether the current version of the file is the version expected by the caller 
        /// </summary>
        public abstract int GetCheckOutType(int row);
        
        /// <summary>
        /// Unique ID of the document over all projects and versions
        /// </summary>
        public abstract unsafe _GUID* GetDocumentGuid(int row);

        /// <summary>
        /// File name of the specified document
        /// </summary>
        public abstract unsafe char* GetLocalFileName(int row);

        /// <summary>
        /// Full path to the directory where the specified version of the document was downloaded
        /// </summary>
        public abstract unsafe char* GetLocalDirectory(int row);
        #endregion

        /// <summary>
        /// Updates the instance with the location and descriptor of the downloaded document.
        /// </summary>
        public unsafe virtual void PrepareCheckoutLocation(RepositoryConnection connection, FileResourceManager ResourceManager, IECInstance instance, int index, bool setAsSynchronized, bool needsTargetLocation)
        {
            string fileName = new string(GetLocalFileName(index));
            DateTime localTimestamp = default(DateTime);
            if (!instance["FileUpdateTime"].IsNull)
            {
                localTimestamp = (DateTime)instance["FileUpdateTime"].NativeValue;
            }
            if (needsTargetLocation)
            {
                string localDirectory = new string(GetLocalDirectory(index));
                localDirectory = FileAccessHelper.PathCombine(localDirectory.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar), fileName);
                if (localDirectory.Length >= 260)
                {
                    throw new Exception(string.Format("Path may not exceed {0} characters.", 260));
                }
                instance.ExtendedDataValueSetter["PWTargetLocation"] = localDirectory;
            }

            SetDescriptor(connection, ResourceManager, instance, index, fileName, localTimestamp, setAsSynchronized);
        }

        /// <summary>
        /// Specific to the type of DMSCheckoutLocationSet being used.
        /// </summary>
        protected abstract unsafe void SetDescriptor(RepositoryConnection connection, FileResourceManager ResourceManager, IECInstance instance, int index, string fileName, DateTime lastUpdateTimeAtDownload, bool setAsSynchronized);


        public virtual void Skip(int index)
        {
            // do nothing
        }

        /// <summary>
        /// Indicates that a collection has been fully analyzed.
        /// </summary>
        public virtual bool IsComplete() { return true; }
		
		#region IDisposable
        /// <summary>
        /// Constructed for deterministic finalization.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
		#endregion
    }
}
