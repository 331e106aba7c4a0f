/*
 * Models a recipient of an incoming RFI. It holds one RFI, acknowledgement, response and rejection
 * dates, a delegate flag and an RFIRecipientType, plus the answers that point back through
 * IncRfiRecip_IncRFIQstnAnswrs. Info keeps a raw string and a parsed ExternalRecipientInfo
 * together.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRfiRecipient : BtsEntity
    {
        [RelatedClass("IncRfi_IncRfiRecips", "IncRfi", Direction.One)]
        public IncomingRFI RFI { get; set; }
        public ExternalRecipientInfo Recipient;
        private string m_info;
        public string Info {
            // Reads Recipient.Email when Recipient is set, and falls back to the raw string when
            // it is null.
            get
            {
                return Recipient == null ? m_info : Recipient.Email;
            }
            // Stores the raw value first, then replaces Recipient with the result of GetObject.
            // Writing the public Recipient field directly bypasses m_info.
            set
            {
                m_info = value;
                Recipient = ExternalRecipientInfo.GetObject(m_info);
            }
        }
        public DateTime? AcknowledgedDate { get; set; }
        public DateTime? RespondedDate { get; set; }
        public DateTime? RejectedDate { get; set; }
        public string RejectReason { get; set; }
        public bool IsDelegate { get; set; }
        public RFIRecipientType Type { get; set; }

        [RelatedClass("IncRfiRecip_IncRFIQstnAnswrs", "IncRFIQstnAnswr", Direction.Many)]
        public IncomingRFIQuestionAnswer[] Answers { get; set; }
    }

    public class IncomingRfiRecipientClass : GetClass<IncomingRfiRecipient>, IIncomingRfiRecipientClass
    {
        public IncomingRfiRecipientClass(Client client, string className)
            : base(client, className)
        { }
    }
}
