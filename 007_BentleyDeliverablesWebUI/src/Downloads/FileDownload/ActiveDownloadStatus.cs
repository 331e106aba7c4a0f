/*
 * States of a file download, from awaiting a location to finished or cancelled.
 */
namespace Bentley.Deliverables.WebUI.Downloads.FileDownload
{
    public enum ActiveDownloadStatus
    {
        WaitingForLocation = 0,
        Downloading = 1,
        Finished = 2,
        Cancelled = 3
    }
}
