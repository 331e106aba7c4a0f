using System;

namespace Bentley.Deliverables.WebUI
{
    /// <summary>
    /// The host's DMS session, made current by <see cref="ISessionManager.Activate"/> for the calls on this thread;
    /// disposing it gives the previous session back.
    /// </summary>
    public interface ISession : IDisposable
    {
    }
}
