using System;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Callback to get progress updates.
    /// </summary>
    public interface IFileProgressCallback
    {
        void Progress(string fileUri, long bytesDownloaded, long filesTotal);
    }
}
