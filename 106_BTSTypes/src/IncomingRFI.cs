/*
 * An incoming request for information, modelled as a Package. It carries acknowledge and response
 * due dates with reminder days, issue and recall data, an archive flag, and relations to a
 * project, attributes, two kinds of recipients, questions and outgoing RFIs.
 */
using System;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingRFI: Package
    {
        public DateTime AcknowledgeDueDate { get; set; }
	    public int? AcknowledgeDueReminderDaysCount { get; set; }
	    public DateTime ResponseDueDate { get; set; }
	    public int? ResponseDueReminderDaysCount { get; set; }
	    public DateTime IssuedDate { get; set; }
	    public DateTime? RecalledDate { get; set; }
	    public ExternalRecipientInfo IssuedBy;
	    private string m_issuedByInfo;
	    /// <summary>
	    /// Setting IssuedByInfo calls ExternalRecipientInfo.GetObject and stores the result in
	    /// IssuedBy. Reading returns IssuedBy.Email, or the stored string when IssuedBy is null.
	    /// </summary>
	    public string IssuedByInfo
	    {
	        get { return IssuedBy == null ? m_issuedByInfo : IssuedBy.Email; }
	        set
	        {
	            m_issuedByInfo = value;
	            IssuedBy = ExternalRecipientInfo.GetObject(m_issuedByInfo);
	        }
	    }
	    public ExternalRecipientInfo RecalledBy;
	    private string m_recalledByInfo;
	    /// <summary>
	    /// Follows the same pairing as IssuedByInfo, applied to RecalledBy.
	    /// </summary>
	    public string RecalledByInfo
	    {
	        get { return RecalledBy == null ? m_recalledByInfo : RecalledBy.Email; }
	        set
	        {
	            m_recalledByInfo = value;
	            RecalledBy = ExternalRecipientInfo.GetObject(m_recalledByInfo);
	        }
	    }
	    public string RecallReason { get; set; }
	    public bool IsArchived { get; set; }

        [RelatedClass("Proj_IncRfis", "Proj", Direction.One)]
        public Project Project { get; set; }
        
        /// <summary>
        /// Reuses IncomingPackageAttribute as the element type, but under the relationship
        /// IncRfi_Attrs rather than IP_Attrs.
        /// </summary>
        [RelatedClass("IncRfi_Attrs", "Attr", Direction.Many)]
		public IncomingPackageAttribute[] Attributes { get; set; }
        
        public TemplatableProperty[] TemplatableProperties { get; set; }
        
        /// <summary>
        /// Recipients appear twice: package recipients through IncRfi_IPRecips here, and RFI
        /// recipients through IncRfi_IncRfiRecips below.
        /// </summary>
        [RelatedClass("IncRfi_IPRecips", "IPRecip", Direction.Many)]
        public IncomingPackageRecipient[] PackageRecipients { get; set; }
        
        [RelatedClass("IncRfi_IncRfiRecips", "IncRfiRecip", Direction.Many)]
        public IncomingRfiRecipient[] RfiRecipients { get; set; }

        [RelatedClass("IncRfi_IncRfiQstns", "IncRfiQstn", Direction.Many)]
        public IncomingRFIQuestion[] Questions { get; set; }

        [RelatedClass("IncRfi_OutRFIs_ForwardedFrom", "OutRFI", Direction.Many)]
        public OutgoingRFI[] ForwarderRfis { get; set; }
    }
}
