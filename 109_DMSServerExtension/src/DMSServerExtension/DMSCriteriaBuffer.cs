/*
 * Wraps a native criteria buffer pointer together with a session handle, and copies criteria entry
 * by entry from another buffer into a chosen group. The pointer starts null and is reached only
 * through GetBuffer, which throws once the object is disposed. Dispose passes straight through to
 * DisposeUnmanagedObjects whatever the disposing flag is.
 */
using System;

namespace DMSServerExtension
{

    internal unsafe partial class DmsCriteriaBuffer : IDisposable
        {
        #region Private member data

        protected ulong        m_dmsH;
        _DMSBUFFER*    m_hBuffer;

        bool            m_disposed;
        bool            m_owned;

        #endregion
        #region Constructor/Destructor

        public DmsCriteriaBuffer ( ulong dmsH )
            {
            m_dmsH = dmsH;
            m_hBuffer = null;

            m_disposed = false;
            m_owned = true;
            }

        public virtual _DMSBUFFER* GetBuffer()
            {
            if (m_disposed)
                {
                throw new ObjectDisposedException("DmsBuffer");
                }
            return m_hBuffer;
            }

        /// <summary>
        /// The source count is read again on every pass. Properties 4 to 10 of entry i go to
        /// AddCriterion in that order, all under the same groupIndex, so source order is kept.
        /// </summary>
        public void CopyFrom(DmsCriteriaBuffer sourceBuffer, int groupIndex)
            {
            for ( uint i=0; i<sourceBuffer.GetCount(); i++)
                {
                AddCriterion( groupIndex,
                    sourceBuffer.GetNumericProperty( 4, i ),
                    sourceBuffer.GetGuidProperty( 5, i),
                    sourceBuffer.GetStringProperty( 6, i),
                    sourceBuffer.GetNumericProperty( 7, i),
                    sourceBuffer.GetNumericProperty( 8, i),
                    sourceBuffer.GetNumericProperty( 9, i),
                    sourceBuffer.GetStringProperty( 10, i));
                }
            }

        #region IDisposable Implementation

        protected virtual void Dispose(bool disposing)
            {
            DisposeUnmanagedObjects();
            }
        public void Dispose()
            {
            Dispose( true );
            GC.SuppressFinalize( this );
            }
        #endregion

        #endregion
        }


}
