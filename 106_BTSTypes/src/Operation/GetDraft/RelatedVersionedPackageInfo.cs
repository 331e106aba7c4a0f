/*
 * Plain settable data carrier for a related package's identity, naming, version, issue details and
 * item entries.
 */
using System;
using System.Collections.Generic;

namespace BTSTypes.Operation.GetDraft
{
    public sealed class RelatedVersionedPackageInfo
    {
        public Guid Id { get; set; }
        public String Name { get; set; }
        public String Code { get; set; }
        public int PackageVersion { get; set; }
        public DateTime? IssuedDate { get; set; }
        public BRIRIBEX.Model.Enum.IssueStatus IssueStatus { get; set; }
        public String VersionCode { get; set; }
        /// <summary>
        /// Starts as an empty list, so new instances can be iterated without a null check.
        /// </summary>
        public ICollection<ItemInfo> Items { get; set; } = new List<ItemInfo>();
    }
}
