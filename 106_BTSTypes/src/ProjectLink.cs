using System;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class ProjectLink : BtsEntity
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
        /// Production quality projects can be linked to production quality projects.
        /// Sandbox quality projects can be linked to both production and sandbox quality projects.
        /// </summary>
        public bool IsEnabled { get; set; }

        /// <summary>
        /// For querying the Project Link from the API.
        /// To match the query parameter to the property.
        /// </summary>
        public ProjectInfo? LinkedProjectInfo { get; set; }

        /// <summary>
        /// Gets the owning Project instance.
        /// </summary>
        [RelatedClass("Proj_ProjLnkProj", "Proj", Direction.Backward)]
        public Project? Project { get; set; }

        /// <summary>
        /// Gets the project participant who created the link.
        /// </summary>
        [RelatedClass("ProjParticipant_ProjLnkProjs__CreatedBy", "ProjParticipant", Direction.Backward)]
        public ProjectParticipant? CreatedBy { get; set; }
    }
}
