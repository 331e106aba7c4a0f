/*
 * Describes a related versioned package, filled from either a draft's or an incoming package's
 * related-version info. The issue status is derived through PWTransmittal.GetTrStatus from the
 * issue date and status, with null and a callback that always returns false passed as the
 * remaining arguments.
 */
using System;
using BTSTypes.Operation;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWRelatedVersion
    {
        public PWRelatedVersion()
        { }

        public PWRelatedVersion(BTSTypes.Operation.GetDraft.RelatedVersionedPackageInfo v)
        {
            Id = v.Id;
            Code = v.Code;
            Name = v.Name;
            PackageVersion = v.PackageVersion;
            IssueStatus = PWTransmittal.GetTrStatus(
              v.IssuedDate,
              v.IssueStatus,
              null,
              () => false);
            IssuedDate = v.IssuedDate;
            VersionCode = v.VersionCode;
        }

        public PWRelatedVersion(BTSTypes.Operation.GetIncomingPackage.RelatedVersionedPackageInfo v)
        {
            Id = v.Id;
            Code = v.Code;
            Name = v.Name;
            PackageVersion = v.PackageVersion;
            IssueStatus = PWTransmittal.GetTrStatus(
              v.IssuedDate,
              BRIRIBEX.Model.Enum.IssueStatus.Issued,
              null,
              () => false);
            IssuedDate = v.IssuedDate;
            VersionCode = v.VersionCode;
        }

        public string Code { get; internal set; }
        public Guid Id { get; internal set; }
        public DateTime? IssuedDate { get; internal set; }
        public TransmittalStatuses IssueStatus { get; internal set; }
        public string Name { get; internal set; }
        public int PackageVersion { get; internal set; }
        public string VersionCode { get; internal set; }
    }
}
