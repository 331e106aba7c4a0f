using System;
using System.Threading;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Implementation of mutual exclusion locks.
    /// </summary>
    public class Lock : IDisposable
    {
        private object m_object;

        /// <summary>
        /// Initializes a new instance of the <see cref="Lock"/> class.
        /// </summary>
        /// <param name="obj">The object to get a lock on.</param>
        public Lock(object obj)
        {
            m_object = obj;
            Monitor.Enter(m_object);
        }

        /// <summary>
        /// Finalizes the instance; the lock is only released by Dispose.
        /// </summary>
        ~Lock()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Releases the lock.
        /// </summary>
        /// <param name="disposing">True if manually disposed.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && m_object != null)
            {
                Monitor.Exit(m_object);
                m_object = null;
            }
        }

        /// <summary>
        /// Releases the lock.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
    }
}
