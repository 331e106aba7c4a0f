using System.Security.Permissions;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Feedback for code that executes on separate STA thread, and provides callbacks to calling thread.
    /// </summary>
    [System.Security.SecuritySafeCritical]
    public interface ICancellationListener
    {
        void SetCanceled();
    }
}
