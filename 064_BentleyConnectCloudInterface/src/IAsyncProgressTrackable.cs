/*
 * Exposes a settable Guid an object carries for asynchronous progress tracking.
 */
using System;

namespace Bentley.Connect.Cloud.Interface
{
    public interface IAsyncProgressTrackable
    {
        Guid ProgresssTrackingId { get; set; }
    }
}
