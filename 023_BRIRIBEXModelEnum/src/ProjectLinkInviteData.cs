/*
 * A plain data holder for a project link invitation, with settable properties and no behavior. The
 * first group of string properties defaults to null, while the second group starts as empty
 * strings.
 */
using System;

namespace BRIRIBEX.Model.Enum
{
    public class ProjectLinkInviteData
    {
        #region Properties

        public string InviteId { get; set; }

        public string InviterBentleyConnectKey { get; set; }

        public string InviterUltimateSiteId { get; set; }

        public string ProjectName { get; set; }

        public string OrganizationName { get; set; }

        public string RecipientsEmail { get; set; }

        public string SenderEmail { get; set; }

        public string SenderFirstName { get; set; }

        public string SenderLastName { get; set; }

        /// <summary>
        /// Status starts at the numeric zero of its enum until it is set.
        /// </summary>
        public ProjectLinkStatus Status { get; set; }

        /// <summary>
        /// Nullable, so an unset date stays null rather than DateTime.MinValue.
        /// </summary>
        public DateTime? LastModifiedDate { get; set; }

        #endregion

        /// <summary>
        /// From here on each string starts empty, so a check for null alone will not detect an
        /// unset value.
        /// </summary>
        public string LinkedBentleyConnectKey { get; set; } = "";

        public string LinkedUltimateSiteId { get; set; } = "";

        public string InviterUltimateSiteRefId { get; set; } = "";

        public string LinkedUltimateSiteRefId { get; set; } = "";

        public string AcceptedByFirstName { get; set; } = "";

        public string AcceptedByLastName { get; set; } = "";

        public string AcceptedByEmail { get; set; } = "";

        public string AcceptedByOrganizationName { get; set; } = "";

        public string JoinedToInviteId { get; set; } = "";

        public string NotificationId { get; set; } = "";
    }
}
