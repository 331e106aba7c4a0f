/*
 * Holds a download URL with optional package and document identity, all set directly through
 * public fields.
 */
using System;
using System.Security;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    public class DownloadFileUri
    {
        public string FileUrl;
        public bool IsIncoming;
        public PackageId PackageId;
        public Guid DocumentId;

        public DownloadFileUri(string url)
        {
            FileUrl = url;
        }

        /// <summary>
        /// Leaves every field at its default, so FileUrl stays null until a caller assigns it.
        /// </summary>
        public DownloadFileUri()
        { }

    }
}
