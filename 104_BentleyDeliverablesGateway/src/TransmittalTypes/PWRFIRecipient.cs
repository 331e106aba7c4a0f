/*
 * Extends a transmittal recipient with a recipient type and an optional rejection date and reason.
 */
using System;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWRFIRecipient : PWTrRecipient {
        public RFIRecipientType Type;
        public DateTime? RejectedDate { get; set; }
        public string RejectReason { get; set; }
    }
}
