/*
 * Acts as a one-entry IDmsBuffer describing a folder under a given parent. The constructor stores
 * the handle and parent id and then calls CalculateInheritedProperties with the connection, so
 * that call runs before any getter can be used. GetNumericProperty reports the storage, workflow,
 * environment and parent folder ids under fixed property ids. Every other property reads as zero
 * or null, and disposal only sets a flag.
 */
using System;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;

namespace DMSServerExtension
    {

    [ECExtension]
    unsafe internal partial class DmsFolderTemplateBuffer : IDmsBuffer, IDisposable
        {
        #region Private member variables

        ulong        m_dmsH;
        int m_parentFolderId;
        int m_environmentId;
        int m_workflowId;
        int m_storageId;
        bool m_disposed;
        #endregion

        #region  Finalizer / Dispose
        public DmsFolderTemplateBuffer(RepositoryConnection connection, ulong dmsH, int parentFolderId)
            {
            m_dmsH = dmsH;
            m_disposed = false;
            m_parentFolderId = parentFolderId;
            // Runs last, so m_dmsH and m_parentFolderId are already set when it executes.
            CalculateInheritedProperties(connection, dmsH, parentFolderId);
            }
        void DisposeObject()
            {
            if ( false==m_disposed )
                {
                m_disposed = true;
                }

            }
        void DisposeUnmanagedObjects()
            {
            DisposeObject();
            }
        protected virtual void Dispose(bool disposing)
            {
            if ( disposing )
                {
                DisposeObject();
                }
            else
                {
                DisposeUnmanagedObjects();
                }           
            }
        #endregion

        #region IDmsBuffer Members


        /// <summary>
        /// Null because the values live in fields rather than in a native buffer.
        /// </summary>
        public virtual _DMSBUFFER* GetBuffer()
            {
            return null;
            }

        public virtual uint GetCount()
            {

            return 1;
            }

        /// <summary>
        /// ulIdx is ignored because the buffer holds one entry. Ids 4, 7, 21 and 22 return the
        /// storage, workflow, environment and parent folder ids; any other id returns 0.
        /// </summary>
        public virtual int GetNumericProperty(int lPropId, uint ulIdx)
            {
            switch ( lPropId )
                {
                case 4:
                    {
                    return m_storageId;
                    }
                case 7:
                    {
                    return m_workflowId;
                    }
                case 21:
                    {
                    return m_environmentId;
                    }
                case 22:
                    {
                    return m_parentFolderId;
                    }
                default:
                    break;
                }

            return 0;

            }

        /// <summary>
        /// Value kinds the buffer does not hold report 0 or null for every id.
        /// </summary>
        public virtual ulong GetUint64Property(int lPropId, uint ulIdx)
            {
                return 0;
            }

        public virtual char* GetStringProperty(int lPropId, uint ulIdx)
            {
            return null;
            }

        public virtual _GUID* GetGuidProperty(int lPropId, uint ulIdx)
            {
                return null;
            }

        #region IDisposable Members
        public void Dispose ()
            {
            Dispose( true );
            GC.SuppressFinalize( this );
            }


        #endregion
        #endregion

        }
    }
