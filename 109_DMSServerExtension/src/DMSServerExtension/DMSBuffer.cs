/*
 * Wraps a native DMS buffer pointer together with the handle it came from, and releases it through
 * FreeBuffer on Dispose or from the finalizer. An ownership flag records whether the buffer
 * belongs to this wrapper, and GetBuffer hands out the raw pointer after checking the disposed
 * flag.
 */
namespace DMSServerExtension
{
    using System;
    using Bentley.ECSystem.Extensibility;

    [ECExtension]
    internal unsafe partial class DmsBuffer : IDmsBuffer, IDisposable
    {
        protected ulong m_dmsH;
        private _DMSBUFFER* m_hBuffer;
        private bool m_disposed;
        /// <summary>
        /// Whether this wrapper is responsible for the native buffer; the two-argument constructor
        /// sets it to true.
        /// </summary>
        private bool m_owned;

        public DmsBuffer(ulong dmsH, _DMSBUFFER* hBuffer, bool owns)
        {
            m_hBuffer = hBuffer;
            m_dmsH = dmsH;
            m_disposed = false;
            m_owned = owns;
        }

        /// <summary>
        /// Same as the three-argument constructor with owns set to true.
        /// </summary>
        public DmsBuffer(ulong dmsH, _DMSBUFFER* hBuffer)
        {
            m_hBuffer = hBuffer;
            m_dmsH = dmsH;
            m_disposed = false;
            m_owned = true;
        }

        ~DmsBuffer()
        {
            Dispose(false);
        }

        private void DisposeManaged()
        {
            FreeBuffer();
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
        /// Both branches end in FreeBuffer; the disposing path only routes it through
        /// DisposeManaged.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                DisposeManaged();
            }
            else
            {
                FreeBuffer();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // Suppressing finalization after an explicit Dispose keeps the finalizer from running
            // Dispose(false) and calling FreeBuffer again.
            GC.SuppressFinalize(this);
        }
    }
}
