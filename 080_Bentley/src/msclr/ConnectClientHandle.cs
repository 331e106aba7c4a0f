/*
 * Wraps a ConnectClientAPI instance, reachable through op_MemberSelection, and disposes it with
 * the wrapper. Dispose calls Dispose(true), which releases the wrapped instance by calling its
 * Dispose when it implements IDisposable, then suppresses finalization. Dispose(false) releases
 * nothing.
 */
using Bentley.Connect.Client.API.V1;
using System;

namespace msclr
{
    /// <summary>
    /// Owns a <see cref="ConnectClientAPI"/> instance and disposes it.
    /// </summary>
    internal class ConnectClientHandle : IDisposable
    {
        private ConnectClientAPI m_handle;

        public ConnectClientHandle(ConnectClientAPI handle)
        {
            this.m_handle = handle;
        }

        public ConnectClientAPI op_MemberSelection()
        {
            return this.m_handle;
        }

        private void Release()
        {
            ConnectClientAPI handle = this.m_handle;
            // A null handle is skipped, so wrapping null is allowed and disposing such a wrapper
            // does nothing.
            if (handle != null)
            {
                IDisposable disposable = handle as IDisposable;
                if (disposable != null)
                {
                    disposable.Dispose();
                }
            }
        }

        private bool valid()
        {
            return this.m_handle != null;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                this.Release();
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
