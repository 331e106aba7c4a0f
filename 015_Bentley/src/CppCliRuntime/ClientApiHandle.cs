/*
 * Wraps one client API object so that the standard dispose pattern controls its lifetime. Callers
 * reach the object through op_MemberSelection and release it by calling Dispose.
 */
using System;
using Bentley.Connect.Client.API.V1;

namespace CppCliRuntime
{
    // Owns a ConnectClientAPI instance and releases it when disposed.
    internal class ClientApiHandle : IDisposable
    {
        private ConnectClientAPI m_handle;

        public ClientApiHandle(ConnectClientAPI _ptr)
        {
            m_handle = _ptr;
        }

        public ConnectClientAPI op_MemberSelection()
        {
            return m_handle;
        }

        private void ReleaseHandle()
        {
            // A handle built from null is skipped here, so disposing such a wrapper does nothing
            // instead of failing.
            IDisposable disposable = m_handle;
            if (disposable != null)
            {
                disposable.Dispose();
            }
        }

        private bool valid()
        {
            return m_handle != null;
        }

        protected virtual void Dispose(bool disposing)
        {
            // Only a call with true, as made by the public Dispose, releases the wrapped object.
            if (disposing)
            {
                ReleaseHandle();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
