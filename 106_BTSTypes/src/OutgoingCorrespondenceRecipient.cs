/*
 * Models one recipient of an outgoing correspondence: whether acknowledgement and response are
 * required, the resulting dates or rejection, and a comment. The recipient is described by
 * UserInfo, a RecipientUri, an optional role and role title, and optional links to a ProjectLink
 * or a ProjectLinkInvite. It points back to its correspondence and holds a single Response.
 */
using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingCorrespondenceRecipient : BtsEntity
    {
        public bool IsAcknowledgeRequired { get; set; }
        public bool IsResponseRequired { get; set; }
        public DateTime? AcknowledgedDate { get; set; }
        public DateTime? RespondedDate { get; set; }
        public DateTime? RejectedDate { get; set; }
        public string RejectReason { get; set; }
        public string Comment { get; set; }
        public UserInfo UserInfo { get; set; }
        public string RecipientUri { get; set; }
        /// <summary>
        /// RecipientRole is nullable, so a recipient can carry a URI or UserInfo with no role set.
        /// </summary>
        public ProjectParticipantRole? RecipientRole { get; set; }
        public string RecipientRoleTitle { get; set; }
        [RelatedClass("ProjLnk_OutCorrRecips", "ProjLnkProj", Direction.One)]
        public ProjectLink ProjectLink { get; set; }
        [RelatedClass("ProjLnkInv_OutCorrRecips", "ProjLnkInv", Direction.One)]
        public ProjectLinkInvite ProjectLinkInvite { get; set; }
        [RelatedClass("OutCorr_OutCorrRecips", "OutCorr", Direction.One)]
        public OutgoingCorrespondence Correspondence { get; set; }
        /// <summary>
        /// Response is a single object, and its relationship name OutCorr_OutCorrResp also appears
        /// on OutgoingCorrespondenceResponse.Recipient.
        /// </summary>
        [RelatedClass("OutCorr_OutCorrResp", "OutCorrResp", Direction.Many)]
        public OutgoingCorrespondenceResponse Response { get; set; }
    }

    public class OutgoingCorrespondenceRecipientClass : GetClass<OutgoingCorrespondenceRecipient>, IOutgoingCorrespondenceRecipientClass
    {
        public OutgoingCorrespondenceRecipientClass(Client client, string className)
            : base(client, className)
        { }
    }
}
