/*
 * RFI recipient that extends PWTrRecipient with an RFI recipient type and an optional rejection
 * date and reason. The empty constructor leaves all members at their defaults.
 */
using BTSTypes;
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using Managed.Properties;
    using BRIRIBEX.Model.Enum;
    using BTSTypes.Operation.GetOutgoingPackage;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using BTSTypes.Operations;
    public class PWRFIRecipient : PWTrRecipient
    {
        public RFIRecipientType Type;
        public DateTime? RejectedDate { get; set; }
        public string RejectReason { get; set; }

        public PWRFIRecipient()
        {
        }
    }
}
