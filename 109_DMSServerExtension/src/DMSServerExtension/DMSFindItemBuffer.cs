/*
 * Gives reference-counted access to a native find-items result. The constructor takes a reference
 * on the WrappedFindItemsData and copies its result, column and column-count fields, and disposal
 * releases that reference. The first int of the shared block is the count, changed through
 * Interlocked; the buffer that drops it to zero destroys and frees the block. initialize, which
 * completes once, builds a map from property id to result column. GetCount reads the entry count
 * from the results when they are present.
 */
using System;
using Bentley.ECSystem.Extensibility;
using System.Threading;

namespace DMSServerExtension
    {

    [ECExtension]
    public unsafe partial class DmsFindItemBuffer : IDmsBuffer, IDisposable
        {
        #region private data members

        private ulong                  m_dmsH;
        private _FINDDOC_RESULTS      *m_hResults;
        private _ItemPropertyReference   *m_resultColumns;
        private uint                       m_resultColumnCount;    
        private WrappedFindItemsData     *m_findItemsData;
        private ValueType[]                   m_propToColumn;
        private uint                      m_propCount;
        private bool                      m_disposed;
        private bool                      m_initialized;


        #endregion
        #region Constructor/Destructor

        public DmsFindItemBuffer ( ulong dmsH, WrappedFindItemsData* findItemsData)
            {            
            m_findItemsData = null;
            m_hResults = null;
            m_resultColumns = null;
            m_resultColumnCount = 0u;

            // A null findItemsData leaves results and columns null, so GetCount returns 0 and
            // initialize does nothing.
            if (! (null == findItemsData))
                {                         
                    m_findItemsData = findItemsData;
                    // Treats the first four bytes of the shared block as its reference count; this
                    // increment is paired with the decrement in DisposeObject.
                    Interlocked.Increment( ref *(int*)findItemsData );
                    m_hResults = findItemsData->hResults;
                    m_resultColumns = findItemsData->resultColumns;
                    m_resultColumnCount = ( uint)findItemsData->uiResultColumnCount;                    

                }

            m_dmsH = dmsH;
            m_disposed = false;
            m_propToColumn = null;
            m_propCount = 0u;
            }

        public virtual _DMSBUFFER* GetBuffer()
            {
            return null;
            }


        public virtual uint GetCount()
            {
            _FINDDOC_RESULTS *findResults = m_hResults;
            if ( !( findResults == null ) )
                {
                return findResults->ulCount;
                }
            return 0u;
            }

        public _FINDDOC_RESULTS* GetResultBuffer()
            {
            return m_hResults;
            }

        public _ItemPropertyReference* GetResultColumns()
            {
            return m_resultColumns;
            }

        public uint GetResultColumnCount()
            {
            return m_resultColumnCount;
            }

        protected void initialize()
            {
            if ( !m_initialized )
                {
                if ( !( m_hResults == null ) )
                    {
                    _ItemPropertyReference *properties = m_resultColumns;
                    if ( !( properties == null ) )
                        {
                        uint i = 0u;
                        if ( 0u < m_resultColumnCount )
                            {
                            // Each _ItemPropertyReference entry is read as 16 bytes, with its
                            // property id as an int at offset 8. This first pass finds the largest
                            // id, so the map gets largest id + 1 slots; for example, ids 3, 0 and
                            // 7 give m_propCount 8.
                            byte *propsPtr = ( byte *)properties + 8;
                            do
                                {
                                uint propertyId = (uint)*(int*)propsPtr;
                                if ( m_propCount <= propertyId )
                                    {
                                    m_propCount = propertyId + 1u;
                                    }
                                ++i;
                                propsPtr += 16;
                                }
                            while ( i < m_resultColumnCount );
                            }
                        // Slots start at -1 so ids with no column stand apart. Each present id
                        // then gets its column position, so ids 3, 0 and 7 put 0 in slot 3, 1 in
                        // slot 0 and 2 in slot 7. When an id repeats, the later column wins.
                        ValueType[] propToColumn = new ValueType[m_propCount];
                        m_propToColumn = propToColumn;
                        int property = 0;
                        if ( 0 < propToColumn.Length )
                            {
                            do
                                {
                                m_propToColumn[property] = -1;
                                ++property;
                                }
                            while ( property < m_propToColumn.Length );
                            }
                        uint column = 0u;
                        if ( 0u < m_resultColumnCount )
                            {
                            byte *propsPtr = ( byte *)m_resultColumns + 8;
                            do
                                {
                                m_propToColumn[*(int*)propsPtr] = System.Convert.ToInt32( column );
                                ++column;
                                propsPtr += 16;
                                }
                            while ( column < m_resultColumnCount );
                            }
                        // Set only when both results and columns are present; otherwise a later
                        // call tries again.
                        m_initialized = true;
                        }
                    }
                }
            }
        #endregion

        #region IDisposable Implementation

        void DisposeObject ( )
            {
            if ( false==m_disposed )
                {
                WrappedFindItemsData* findItemsData = m_findItemsData;
                if ( !( findItemsData == null ) )
                    {
                    WrappedFindItemsData* p = findItemsData;
                    // Only the buffer whose decrement reaches zero runs Destroy and frees the
                    // block; the others just drop their pointer.
                    int result = 
                    Interlocked.Decrement( ref *(int *)p );
                    if ( 0 == result && !( p == null) )                         
                        {
                            WrappedFindItemsData.Destroy(p);
                            new_delete.operator_delete(p);
                        }
                    m_findItemsData = null;
                    }
                m_hResults = null;
                m_resultColumns = null;
                GC.SuppressFinalize( this );
                m_disposed = true;
                }

            }


        protected virtual void Dispose(bool disposing)
            {
            DisposeObject();
            }

        #region IDisposable Members

        public void Dispose()
            {
             Dispose(true);
            GC.SuppressFinalize( this );        
            }

        #endregion

        #endregion
        }

    }
