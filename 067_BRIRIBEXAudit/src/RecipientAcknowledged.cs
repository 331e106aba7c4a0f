/*
 * Audit record of a recipient's acknowledgement: the users acted for, an error log id, and a block
 * of obsolete fields. OnBehalfOf starts as an empty list, and each obsolete member gives a
 * compiler warning wherever it is used.
 */
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class RecipientAcknowledged : ICalraLiaEntity
    {
        public ICollection<Info.User> OnBehalfOf { get; set; } = new List<Info.User>();

        public string ErrorLogId { get; set; }

        [Obsolete]
        public Guid PackageId { get; set; }
        [Obsolete]
        public Guid RecipientId { get; set; }
        [Obsolete]
        public string RecipientEmail { get; set; }
        [Obsolete]
        public Guid ProjectLinkId { get; set; }
        [Obsolete]
        public string RecipientProjectKey { get; set; }
        [Obsolete]
        public Guid RecipientOrgId { get; set; }
        [Obsolete]
        public string RecipientOrgName { get; set; }
        [Obsolete]
        public string RecipientFullName { get; set; }
    }
}
