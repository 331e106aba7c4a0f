/*
 * Contract for downloads keyed by integer id: start to the default or temp location, pause, resume
 * or cancel, set open-after-download, clean up by optional id, list active ones.
 */
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.Downloads.FileDownload
{
    internal interface IFileDownloads
    {
        bool StartDownload(JsShouldShowDialogResult downloadType, int downloadId);

        bool UpdateFileDownload(FileDownloadUpdateType updateType, int downloadId);

        bool OpenAfterDownload(int downloadId, bool openAfterDownload);

        bool CleanupDownload(int? downloadId, bool deleteFiles);

        IDictionary<int, ActiveDownload> GetAllActiveDownloads();
    }
}
