/*
 * Recipient of either an outgoing package or an outgoing RFI, reached through a project link or a
 * project link invite. Item responses and recipient attributes hang off it as backward relations.
 * The create methods in OutgoingPackageRecipientClass fill in either Transmittal or RFI, and
 * either ProjectLink or ProjectLinkInvite.
 */
using BRIRIBEX.Model.Enum;
using System.Collections.Generic;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageRecipient : PackageRecipient
    {
        #region Relations

        [RelatedClass("ProjLnk_OPRecps", "ProjLnkProj", Direction.Forward, false)]
        public ProjectLink ProjectLink { get; set; }
        [RelatedClass("ProjLnkInv_OPRecps", "ProjLnkInv", Direction.Forward, false)]
        public ProjectLinkInvite ProjectLinkInvite { get; set; }
        [RelatedClass("OP_OPRecps", "OP", Direction.Forward, false)]
        public OutgoingPackage Transmittal { get; set; }
        [RelatedClass("OutRFI_OPRecips", "OutRFI", Direction.Forward, false)]
        public OutgoingRFI RFI { get; set; }
        [RelatedClass("OPRecp_OPItemResps", "OPItemResp", Direction.Backward, false)]
        public OutgoingPackageItemResponse[] Responses { get; set; }
        /// <summary>
        /// Shares the OPResp_Attrs relation name with
        /// OutgoingPackageRecipientAttribute.PackageRecipient, which is declared Forward.
        /// </summary>
        [RelatedClass("OPResp_Attrs", "Attr", Direction.Backward, false)]
        public OutgoingPackageRecipientAttribute[] Attributes { get; set; }

        #endregion
        public bool FromDxM { get; set; }

        public UserInfo UserInfo { get; set; }

        /// <summary>
        /// OutgoingPackageRecipientClass sets these four recipient fields only in its
        /// ProjectLink-based create methods; the invite-based methods leave them unset.
        /// </summary>
        public string RecipientUri { get; set; }
        public string RecipientEmail { get; set; }
        public ProjectParticipantRole? RecipientRole { get; set; }
        public string RecipientRoleTitle { get; set; }
        public IEnumerable<AdditionalReviewer> AdditionalReviewers { get; set; }

        public OutgoingPackageRecipient() : base()
        {
        }
    }
}
