/*
 * Invitation record holding the creator's id, the recipients' email text and an optional
 * resolution.
 */
using BRIRIBEX.Model.Enum;
using System;

namespace BTSTypes
{
    public class ProjectLinkInvite : BtsEntity
    {
        public Guid CreatedById { get; set; }
        public string RecipientsEmail { get; set; }
        public ProjectLinkInviteResolution? Resolution { get; set; }
        public ProjectLinkInvite() : base() { }
    }
    
}
