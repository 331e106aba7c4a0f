using System;
using System.Collections.Generic;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Storage
{
    /// <summary>
    /// The field triad (project + document GUIDs + filename) that uniquely locates a document.There may be duplicate file names in the same project/folder.
    /// Synched with internal C++ counterpart.
    /// </summary>
    public partial struct ResultRow
    {
        /// <summary>
        /// The project where the document is located.
        /// </summary>
        public int m_projectId;
        /// <summary>
        /// The short name of the document.
        /// </summary>
        public string m_documentName;
        /// <summary>
        /// The name of the file in the project's BCF catalog where the metadata for the document is located.
        /// </summary>
        public string m_fileName;
        /// <summary>
        /// The document revision.
        /// </summary>
        public string m_version;
        /// <summary>
        /// The satellite master flag.
        /// </summary>
        public bool m_isSatelliteMaster;
        /// <summary>
        /// The satellite child flag.
        /// </summary>
        public bool m_isSatelliteChild;
        /// <summary>
        /// The document GUID.
        /// </summary>
        public Guid m_documentGuid;
        /// <summary>
        /// The document original GUID (the GUID of a document prior to a GUID change event)
        /// </summary>
        public Guid m_originalGuid;
        /// <summary>
        /// LockStatus
        /// </summary>
        public DocumentLockedStatus m_lockedStatus;
        
        /// <summary>
        /// Test the equality between this instance and a specified object.
        /// </summary>
        /// <param name="obj">the object to compare</param>
        /// <returns>true if the two instances are equal, false otherwise</returns>
        public override bool Equals(object obj)
        {
            ResultRow rhs = new ResultRow();

            if (null == obj)
                return false;

            try
            {
                rhs = (ResultRow)obj;
            }
            catch (InvalidCastException)
            {
                return false;
            }

            return
                m_projectId     == rhs.m_projectId      &&
                m_documentGuid      == rhs.m_documentGuid       &&
                m_documentName      == rhs.m_documentName       &&
                m_fileName      == rhs.m_fileName       &&
                m_version       == rhs.m_version        &&
                m_originalGuid  == rhs.m_originalGuid;
        }

        /// <summary>
        /// Returns the hash code for this instance.
        /// </summary>
        /// <returns>the hash code for this object instance</returns>
        public override int GetHashCode()
        {
            return ((m_projectId * 397 ^ ((null != m_documentName) ? m_documentName.GetHashCode() : 0)) * 397
                ^ ((null != m_fileName) ? m_fileName.GetHashCode() : 0)) * 397 ^ m_documentGuid.GetHashCode();
        }
    }

    /// <summary>
    /// This class stores an array of ResultRow and wraps the AAPI_DocumentQuery native type.
    /// This class is meant to be subclassed, must NOT be sealed. The methods should be overridden correctly.
    /// </summary>
    public partial class ProjectWiseGetVersionsResult : IStorageDocuments
    {
        private List<ResultRow> m_rows;

        /// <summary>
        /// Default constructor.
        /// </summary>
        public ProjectWiseGetVersionsResult() 
        {
            this.m_rows = new List<ResultRow>();
        }

        /// <summary>
        /// Builds a result object from an AAPI_DocumentQuery buffer.
        /// </summary>
        /// <param name="buffer">the native data buffer</param>
        /// <returns>the result holding one row per buffer entry</returns>
        public static unsafe ProjectWiseGetVersionsResult CreateFromBuffer(void* buffer)
        {
            ProjectWiseGetVersionsResult result = new ProjectWiseGetVersionsResult();

            if (IntPtr.Zero == (IntPtr)buffer)
                return result;
            
            // AAPI_DataBufferGetCount returns -1 on error. See header file for details.
            // if there is no data in the buffer, return an empty list back so casing is consistent.
            int rows = UnsafeNativeMethods.aaApi_DmsDataBufferGetCount(buffer);

            for (int i = 0; i < rows; ++i)
            {
                ResultRow row = new ResultRow(buffer, (uint)i);
                result.m_rows.Add(row);
            }
            
            return result;
        }

        /// <summary>
        /// Returns the rowSet size.
        /// </summary>
        /// <returns>the old result set size</returns>
        public virtual uint GetCount()
        {
            return (uint)(this.m_rows.Count);
        }

        /// <summary>
        /// Adds a row to the collection.
        /// </summary>
        /// <param name="row">the row to add</param>
        protected void AddRow(ResultRow row)
        {
            this.m_rows.Add(row);
        }
    }
}
