/*
 * Acts as a one-entry IDmsBuffer built from a handle and a parent folder id, with no native buffer
 * behind it. The only value it reports is the parent folder id, under numeric property 29; every
 * other property reads as zero or null. Disposal only sets a flag, so both Dispose paths end the
 * same way.
 */
using System;
using Bentley.ECSystem.Extensibility;

namespace DMSServerExtension
    {

    [ECExtension]
    unsafe internal class DmsDocumentTemplateBuffer : IDmsBuffer, IDisposable
        {
        #region Private member variables

        ulong        m_dmsH;
        int m_parentFolderId;
        bool m_disposed;
        #endregion

        #region  Finalizer / Dispose
        public DmsDocumentTemplateBuffer ( ulong dmsH, int parentFolderId)
            {
            m_dmsH = dmsH;
            m_disposed = false;
            m_parentFolderId = parentFolderId;
            }
        /// <summary>
        /// Only flips the disposed flag; nothing is held in memory, so a second call changes
        /// nothing.
        /// </summary>
        void DisposeObject()
            {
            if ( false==m_disposed)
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

        public void Dispose()
            {
            Dispose( true );
            GC.SuppressFinalize( this );
            }
        #endregion

        #region IDmsBuffer members


        /// <summary>
        /// Null because the values live in fields rather than in a native buffer.
        /// </summary>
        public virtual _DMSBUFFER* GetBuffer()
            {
            return null;
            }

        public virtual uint GetCount()
            {

            // The count is fixed at one, so the index arguments to the getters are ignored.
            return 1;
            }

        public virtual int GetNumericProperty(int lPropId, uint ulIdx)
            {
            // ulIdx is ignored; property 29 yields the parent folder id and any other id yields 0.
            if ( 29 == lPropId )
                return m_parentFolderId;

            return 0;
            }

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

        #endregion
          }
    }
