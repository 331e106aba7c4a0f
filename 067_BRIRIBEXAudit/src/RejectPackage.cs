/*
 * Audit record of a package rejection: the reason and a nullable date, plus four obsolete fields
 * whose use gives a compiler warning.
 */
using System;

namespace BRIRIBEX.Audit
{
    public class RejectPackage : ICalraLiaEntity
    {
        [Obsolete]
        public Guid Id { get; set; } // IncomingPackageId

        [Obsolete]
        public Guid ProjectId { get; set; }

        [Obsolete]
        public PackageRecipient RejectedBy { get; set; }

        [Obsolete]
        public Guid RejectedByRecipientId { get; set; }

        public string RejectReason { get; set; }

        public DateTime? RejectedDate { get; set; }
    }
}
