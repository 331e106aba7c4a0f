/*
 * Records one tracked user's permissions at the last synchronization, together with group
 * membership, original role, external id, account URI and portal email, as kept in
 * SyncSnapshot.UsersTracked. The external id is tied to the project id of the record. That project
 * id is not serialized and is restored through Initialize after loading, so GetExternalId returns
 * the id only for that project.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.Deliverables.Gateway.Helpers
{
    class UserPermissionsWithMembership : TransmittalTypes.InternalUserPermissions
    {
        public UserPermissionsWithMembership()
        {
        }

        public UserPermissionsWithMembership( Guid linkedProjectId, TransmittalTypes.PWTrInternalPerson participant )
            : this( linkedProjectId, participant, participant.PartOf, participant.OriginalRole, participant.ExplicitlyAdded, participant.ExternalID, participant.AccountUri, participant.PortalEmail )
        {
        }

        /// <summary>
        /// An empty project id is rejected with ArgumentNullException. A null partOf becomes an
        /// empty list, so PartOf is not null after this constructor.
        /// </summary>
        public UserPermissionsWithMembership( Guid projectWiseProjectId, TransmittalTypes.InternalUserPermissions other,
            IEnumerable<string> partOf, string originalRole, bool explicitlyAdded, string projectWiseExternalID, string accountUri, string portalEmail )
        {
            if (Guid.Empty == projectWiseProjectId)
            {
                throw new ArgumentNullException( "projectWiseProjectId" );
            }

            this.IsAdmin = other.IsAdmin;
            this.IsRightPublishTransmittal = other.IsRightPublishTransmittal;
            this.IsRightReceiveSubmittal = other.IsRightReceiveSubmittal;
            this.IsRightReviewAnswer = other.IsRightReviewAnswer;
            this.IsRightViewPackage = other.IsRightViewPackage;
            this.PartOf = (partOf ?? new string[] {}).ToList();
            OriginalRole = originalRole;
            ExplicitlyAdded = explicitlyAdded;
            ExternalID = projectWiseExternalID;
            ExternalProjectId = projectWiseProjectId;
            AccountUri = accountUri;
            PortalEmail = portalEmail;
        }

        public List<string> PartOf { get; set; }

        public string OriginalRole { get; set; }

        public bool ExplicitlyAdded { get; set; }

        public string ExternalID { get; set; }

        /// <summary>
        /// Not written to JSON; it is set by the constructor or by Initialize.
        /// </summary>
        [Newtonsoft.Json.JsonIgnore]
        private Guid ExternalProjectId { get; set; }

        public void Initialize( SyncSnapshot parentSnapshot )
        {
            ExternalProjectId = parentSnapshot.LinkedProjectId;
        }

        /// <summary>
        /// Example: a record for project A returns its ExternalID when asked for A and null when
        /// asked for B.
        /// </summary>
        public string GetExternalId( Guid projectId )
        {
            return projectId != ExternalProjectId
                ? null
                : ExternalID;
        }

        public string AccountUri { get; set; }

        public string PortalEmail { get; set; }
    }
}
