using Bentley.CONNECT.Analytics.UploadClient;
using System;
using System.Collections.Generic;

namespace Bentley.CONNECT.Analytics.UploadPluginCommon
    {
    /// <summary>
    /// Interface for a payload sink.
    /// </summary>
    public interface IPayloadSink : IDisposable
        {
        /// <summary>
        /// Push items into the sink.
        /// </summary>
        /// <param name="contents">
        /// Items to push into upload sink.
        /// </param>
        /// <param name="containerFactory">
        /// System-provided factory function to make a container from specified
        /// payload.
        /// </param>
        void PushItems(IList<UploadClient.IUploadItem> contents, Func<IList<IUploadItem>, IUploadContainer> containerFactory);
        }
    }
