// Stand-in for the maker's discovery client (BUDDI), added by H16: the client is disposable (120 disposes it);
// the stand-in holds nothing to release.
using System;

namespace Bentley.Discovery.Buddi.Client
{
    public partial class BUDDIClient : IDisposable
    {
        public void Dispose()
        {
        }
    }
}
