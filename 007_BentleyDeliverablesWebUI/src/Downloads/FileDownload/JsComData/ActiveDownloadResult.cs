using Bentley.Deliverables.WebUI.JSCommunicationData;

namespace Bentley.Deliverables.WebUI.Downloads.FileDownload.JsComData
{
    internal class ActiveDownloadResult
    {
        /// <summary>
        /// Active download unique identifier
        /// </summary>
        public int Id { get; set; }
        
        /// <summary>
        /// If true, will run successfully downloaded document
        /// </summary>
        public bool RunOnDownload { get; set; }

        /// <summary>
        /// Download status
        /// </summary>
        public ActiveDownloadStatus Status { get; set; }

        public bool IsPaused { get; set; }

        /// <summary>
        /// Name of the file, can be updated by user input
        /// </summary>
        public string FileName { get; set; }
    }
}
