/*
 * A recipient of an incoming package or incoming RFI. It links to its package, RFI, item
 * responses, RFI answers and project participant, and carries advisory, standard, delegate and
 * carbon copy flags. Delegation is a self-relation: DelegatedTo and DelegatedFrom share the
 * relationship IPRecip_IPRecips, one direction each.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageRecipient : PackageRecipient
    {
        
        /// <summary>
        /// Named Transmittal but typed IncomingPackage; it is the package end of IP_IPRecps.
        /// </summary>
        [RelatedClass("IP_IPRecps", "IP", Direction.One)]
        public IncomingPackage Transmittal { get; set; }

        [RelatedClass("IncRfi_IPRecips", "IncRfi", Direction.One)]
        public IncomingRFI RFI { get; set; }

        [RelatedClass("IPRecip_IPItemResps", "IPItemResp", Direction.Many)]
        public IncomingPackageItemResponse[] Responses { get; set; }

        [RelatedClass("IPRecip_IncRFIQstnRcpntAnswrs", "IncRFIQstnRcpntAnswr", Direction.Many)]
        public IncomingRfiQuestionRecipientAnswer[] Answers { get; set; }

        [RelatedClass("ProjPart_IPRecps", "ProjParticipant", Direction.One)]
        public ProjectParticipant ProjectParticipant { get; set; }

        public bool IsAdvisoryRecipient { get; set; }

        public bool IsStandartRecipient { get; set; }

        public bool IsDelegate { get; set; }

        [RelatedClass("IPRecip_IPRecips", "IPRecip", Direction.One)]
        public IncomingPackageRecipient DelegatedTo { get;set; }

        [RelatedClass("IPRecip_IPRecips", "IPRecip", Direction.Many)]
        public System.Collections.Generic.ICollection<IncomingPackageRecipient> DelegatedFrom {get; set; }

        public Guid SourcePackageRecipientId { get; set; }

        public bool CarbonCopy {get; set;}

        public UserInfo UserInfo { get; set; }
    }
}
