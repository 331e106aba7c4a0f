using BRIRIBEX.Model.Enum;
using System;
using System.Linq;
using WSGSharp;

namespace BTSTypes
{
    public class ProjectLinkOrInvite : BtsEntity
    {
        /// <summary>
        /// Gets or sets the URI of the linked project.
        /// </summary>
        public string? LinkedProjectUri { get; set; }

        /// <summary>
        /// Gets the invite Id corresponding to this link.
        /// </summary>
        public Guid? InviteId { get; set; }

        /// <summary>
        /// Gets the email of the invitation.
        /// </summary>
        public string? InviteRecipientsEmail { get; set; }

        /// <summary>
        /// For querying the Project Link from the API.
        /// To match the query parameter to the property.
        /// </summary>
        public ProjectInfo? LinkedProjectInfo { get; set; }

        /// <summary>
        /// Gets / sets the status for a request.
        /// </summary>
        public ProjectLinkStatus Status { get; set; }

        /// <summary>
        /// Gets the owning Project instance.
        /// </summary>
        [RelatedClass("Proj_ProjLnkProjOInvs", "Proj", Direction.Backward)]
        public Project? Project { get; set; }

        /// <summary>
        /// Gets the project participant who created the link.
        /// </summary>
        [RelatedClass("ProjParticipant_ProjLnkProjOInvs__CreatedBy", "ProjParticipant", Direction.Backward)]
        public ProjectParticipant? CreatedBy { get; set; }
    }

    /// <summary>
    /// ProjectLinkOrInvite class.
    /// </summary>
    public class ProjectLinkOrInviteClass : GetClass<ProjectLinkOrInvite>, IProjectLinkOrInviteClass
    {
        /// <summary>
        /// Construct an instance of ProjectLinkOrInviteClass.
        /// </summary>
        public ProjectLinkOrInviteClass(Client client, string className) : base(client, className)
        {
        }
    }
}
