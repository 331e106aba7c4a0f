using Bentley.CONNECT.Analytics.UploadClient;
using System;

namespace Bentley.CONNECT.Analytics.UploadPluginCommon
    {
    /// <summary>
    /// Interface for a connected source.
    /// </summary>
    public interface IConnectedSource : IDisposable
        {
        /// <summary>
        /// Runs the named scheduled task.
        /// </summary>
        /// <param name="taskName">
        /// The task to run.
        /// </param>
        /// <param name="statusProvider">
        /// Interface for communicating with the project service.
        /// </param>
        /// <param name="taskIsComplete">
        /// Returns true if the task is finished.
        /// If false, will be called again to continue the task.
        /// </param>
        void RunScheduledTask(string taskName, IProjectServiceStatusProvider statusProvider, out bool taskIsComplete);
        /// <summary>
        /// Pops some outgoing items from the plugin.
        /// </summary>
        /// <param name="maxCount">
        /// Maximum number of items to return.
        /// </param>
        /// <param name="sink">
        /// Payload sink to push the items into.
        /// </param>
        /// <param name="eos">
        /// Indication whether all available items have been popped.
        /// </param>
        void PopOutgoingItems(uint maxCount, IPayloadSink sink, out bool eos);
        /// <summary>
        /// ConnectED product ID.
        /// </summary>
        int BentleyProductId { get; }
        /// <summary>
        /// ConnectED site ID.
        /// </summary>
        long BentleySiteId { get; }
        }
    }
