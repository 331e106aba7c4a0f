using System;
using System.IO;
using CefSharp;

namespace Bentley.Deliverables.WebUI.Downloads.FileDownload
{
    internal class FileDownloadItemJs
    {
        public FileDownloadItemJs(DownloadItem downloadItem, ActiveDownload activeDownload)
        {
            IsInProgress = downloadItem.IsInProgress;
            IsComplete = downloadItem.IsComplete;
            IsCancelled = downloadItem.IsCancelled;
            CurrentSpeed = downloadItem.CurrentSpeed;
            PercentComplete = downloadItem.PercentComplete;
            TotalBytes = downloadItem.TotalBytes;
            ReceivedBytes = downloadItem.ReceivedBytes;
            StartTime = downloadItem.StartTime;
            EndTime = downloadItem.EndTime;
            FullPath = downloadItem.FullPath;
            Id = downloadItem.Id;
            Url = downloadItem.Url;
            OriginalUrl = downloadItem.OriginalUrl;
            FileName = Path.GetFileName(downloadItem.FullPath);
            SuggestedFileName = downloadItem.SuggestedFileName;
            Status = activeDownload?.Status?? ActiveDownloadStatus.Cancelled;
            IsPaused = activeDownload?.IsPaused ?? false;
        }

        /// <summary>
        /// Is Download in Progress
        /// </summary>
        public bool IsInProgress { get; set; }
        /// <summary>
        /// Is Download complete
        /// </summary>
        public bool IsComplete { get; set; }
        /// <summary>
        /// Is Download cancelled
        /// </summary>
        public bool IsCancelled { get; set; }
        /// <summary>
        /// Download speed in bytes/s.
        /// </summary>
        public long CurrentSpeed { get; set; }
        /// <summary>
        /// Progress 0-100. Updated even if PercentComplete hasn't changed, check ReceivedBytes if you need to
        /// determine if the number of bytes received has changed.
        /// </summary>
        public int PercentComplete { get; set; }
        /// <summary>
        /// Total number of bytes.
        /// </summary>
        public long TotalBytes { get; set; }
        /// <summary>
        /// The number of received bytes.
        /// </summary>
        public long ReceivedBytes { get; set; }
        /// <summary>
        /// Date and time download started.
        /// </summary>
        public DateTime? StartTime { get; set; }
        /// <summary>
        /// Date and time download completed (only populated if successful).
        /// </summary>
        public DateTime? EndTime { get; set; }
        /// <summary>
        /// Full path of downloaded file
        /// </summary>
        public string FullPath { get; set; }
        /// <summary>
        /// Unique Id of the ongoing download
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// URL for the File
        /// </summary>
        public string Url { get; set; }
        /// <summary>
        /// Original URL of the File
        /// </summary>
        public string OriginalUrl { get; set; }
        /// <summary>
        /// File name only
        /// </summary>
        public string FileName { get; set; }
        /// <summary>
        /// Suggested file name, on Windows this would be the remote file name and is provided in the <see cref="DownloadItem" />.
        /// Use Path.Combine(downloadItem.FullPath, downloadItem.SuggestedFileName) to get the full suggested path.
        /// </summary>
        public string SuggestedFileName { get; set; }
        /// <summary>
        /// Download status
        /// </summary>
        public ActiveDownloadStatus Status { get; set; }
        /// <summary>
        /// Is download paused
        /// </summary>
        public bool IsPaused { get; set; }
    }
}
