/*
 * Keeps a remoting object alive by sponsoring its lease: it registers itself on the object's lease
 * and renews it on request until disposed, at which point the lease can expire.
 */
using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Lifetime;

namespace PWAssemblyHosting
{
    class RemotingSponsor : MarshalByRefObject, ISponsor, IDisposable
    {
        private ILease _lease;

        public RemotingSponsor(MarshalByRefObject mbro)
        {
            _lease = (ILease)RemotingServices.GetLifetimeService(mbro);
            // Objects without a lease are rejected here, before any registration.
            if (_lease == null) throw new NotSupportedException("Lease instance for MarshalByRefObject is NULL");
            _lease.Register(this); 

        }

        public TimeSpan Renewal(ILease lease)
        {
            // Renews for the lease's initial time while registered; after Dispose _lease is null,
            // so it returns zero and the lease can run out.
            return _lease != null ? lease.InitialLeaseTime : TimeSpan.Zero;
        }

        public void Dispose()
        {
            if (_lease != null)
            {
                // Unregistering and clearing _lease makes a second Dispose do nothing.
                _lease.Unregister(this);
                _lease = null;
            }
        }

        /// <summary>
        /// Infinite lifetime of the sponsor
        /// </summary>
        /// <returns>null</returns>
        public override object InitializeLifetimeService()
        {
            return null;
        }
    }
}
