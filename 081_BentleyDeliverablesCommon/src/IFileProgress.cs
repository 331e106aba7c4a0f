using System;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Receives the progress of a file transfer (upload or download): the file's key and the bytes transferred so far.
    /// </summary>
    public interface IFileProgress : IProgress<ProgressState>
    {
    }
}
