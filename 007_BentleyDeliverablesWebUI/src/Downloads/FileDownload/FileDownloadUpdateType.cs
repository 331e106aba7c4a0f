namespace Bentley.Deliverables.WebUI.Downloads.FileDownload
{
    /// <summary>
    /// <para>
    /// Represents the action to be taken when a signal for an update
    /// to the current downloading status is given to the PWDM connector.
    /// </para>
    /// <para>
    /// Set to <c>internal</c> to ensure JS code cannot alter status of
    /// downloads arbitrarily, e.g. resume all downloads while none are
    /// paused (<c>Resume</c> is a case in a switch handing this status,
    /// proudly doing nothing if executed while no downloads are still
    /// paused).
    /// </para>
    /// </summary>
    internal enum FileDownloadUpdateType
    {
        Resume = 0,
        Pause = 1,
        Cancel = 2
    }
}
