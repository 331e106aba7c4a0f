/*
 * Holds the identifiers used to find a package document for download. PackageId pairs a key string
 * with a Guid and turns them into one text token. DownloadFileUri carries the file URL along with
 * the incoming flag and the package and document identifiers that go into a download link.
 */
using System;
using System.Runtime.InteropServices;
using Bentley.Deliverables.Gateway.Properties;
using Microsoft.Extensions.Logging;
using Bentley.Deliverables.Common;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway
{
    public class PackageId
    {
        public String BentleyConnectKey;
        public Guid Id;

        public static PackageId Create(string bcKey, Guid id)
        {
            return new PackageId { BentleyConnectKey = bcKey, Id = id };
        }

        /// <summary>
        /// Joins key and Guid with a colon: key "abc" gives "abc:" followed by the hyphenated Guid,
        /// and a null key leaves only the colon and the Guid.
        /// </summary>
        public override string ToString()
        {
            return string.Format("{0}:{1}", BentleyConnectKey, Id);
        }
    }

    public class DownloadFileUri
    {
        /// <summary>
        /// Based on those properties Portal creates the redirection link like:
        ///
        ///    http://localhost/PortalEB/Package/DownloadFile?
        ///       FileUrl=http%3A%2F%2Flocalhost%3A41000%2Fprojectwisedocumentindex%2F01eac3409d2a4fd78dba8e61e211dced/file0.dgn
        ///       &IsIncoming=False
        ///       &PackageId=%7BA23CE393-31DE-405F-8A52-5DF81794D684%7D
        ///       &DocumentId=%7B01DA0A84-6264-44EC-BC6C-68D971B48857%7D
        /// </summary>
        public string FileUrl;
        public bool IsIncoming;
        public PackageId PackageId;
        public Guid DocumentId;

        public DownloadFileUri(string url)
        {
            FileUrl = url;
        }

        public DownloadFileUri() { }
    }
}
