/*
 * Exposes parallel native arrays of document ids and GUIDs as a set-member buffer with m_count
 * entries. Numeric properties 4 and 5 and GUID property 13 read the slot at index m_count, one
 * after the last counted entry, so the arrays need m_count + 1 slots. Properties 6, 7 and 14 read
 * the entry at ulIdx. Numeric reads of those ids first call InitializeIds, and disposal frees both
 * arrays with the array form of delete, once.
 */
using System;
using Bentley.ECSystem.Extensibility;

namespace DMSServerExtension
    {

    [ECExtension]
    unsafe internal partial class DmsSetMemberBuffer : IDmsBuffer, IDisposable
        {
        #region Private member variables

        _GUID*        m_guids;
        dms_docid_stc*       m_ids;
        ulong                  m_dmsH;
        DmsUtility.DMSSession                    m_session;
        int           m_count;
        bool          m_disposed;
        #endregion

        #region  Finalizer / Dispose
        
        void DisposeObject ()
            {
            // Null arrays are skipped; both pointers are cleared and the flag is set, so a second
            // call frees nothing.
            if ( false==m_disposed)
                {
                if ( !( m_ids == null ) )
                    {
                        new_delete.operator_delete_array(m_ids);
                    }
                if ( !( m_guids == null ) )
                    {
                        new_delete.operator_delete_array(m_guids);
                    }
                m_ids = null;
                m_guids = null;
                m_disposed = true;
                }

            }

        void DisposeUnmanagedObjects ()
            {
                DisposeObject();
            }
        protected virtual void Dispose(bool disposing)
            {
            if ( disposing )
                {
                DisposeUnmanagedObjects();
                }
            else
                {
                DisposeObject();
                }           
            }

        public void Dispose()
            {
            Dispose( true );
            GC.SuppressFinalize( this );
            }
        #endregion

        #region IDmsBuffer Members

        public virtual _DMSBUFFER* GetBuffer()
            {
            return null;
            }

        public virtual uint GetCount()
            {

            return ( uint)m_count;
            }

        public virtual int GetNumericProperty(int lPropId, uint ulIdx)
            {
            // InitializeIds runs on every read of an id-based property, before m_ids is touched.
            if ( 4 == lPropId || 5 == lPropId || 6 == lPropId || 7 == lPropId)
                {
                InitializeIds();
                }
            // With m_count 3, property 4 reads m_ids[3].proj, while property 6 with ulIdx 1 reads
            // m_ids[1].proj.
            switch ( lPropId )
                {
                case 4:
                    {
                    return m_ids[ m_count].proj;
                    }

                case 5:
                    {
                    return m_ids[ m_count].item;
                    }

                case 6:
                    {
                    return m_ids[ ulIdx ].proj;
                    }

                case 7:
                    {
                    return m_ids[ ulIdx ].item;
                    }
                default:
                    break;
                }

            // Any other property id yields -1.
            return -1;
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
                // Returns a pointer into m_guids rather than a copy: at m_count for 13 and at
                // ulIdx for 14.
                switch( lPropId )
                    {
                    case 13:
                        {
                        return m_guids + m_count;
                        }

                    case 14:
                        {
                        return m_guids + ulIdx;
                        }
                    default:
                        break;
                    }

                return null;
            }


        #endregion
        }
    }
