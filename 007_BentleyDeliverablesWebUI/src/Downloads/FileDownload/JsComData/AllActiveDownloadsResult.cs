using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.Downloads.FileDownload.JsComData
{
    internal class AllActiveDownloadsResult
    {
        /// <summary>
        /// List of active downloads
        /// </summary>
        public IEnumerable<ActiveDownloadResult> Downloads { get; set; }
    }
}
