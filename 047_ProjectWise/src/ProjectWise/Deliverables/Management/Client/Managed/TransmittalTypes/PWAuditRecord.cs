/*
 * Plain data holder for one audit entry: who did which action, when, and any extra details.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using System;

    public class PWAuditRecord
    {
        public string User { get; set; }

        public string Action { get; set; }

        public DateTime DateTime { get; set; }

        public string Details { get; set; }
    }
}
