namespace Bentley.Deliverables.WebUI.Downloads.FileDownload
{
    /// <summary>
    /// Marks the type of client-side dialog the user chose. Define the file download behavior.
    /// </summary>
    internal enum JsShouldShowDialogResult
    {
        DownloadDefault = 0,
        DownloadToTemp = 1
    }
}
