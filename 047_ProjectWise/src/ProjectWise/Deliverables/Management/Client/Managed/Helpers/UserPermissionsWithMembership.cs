/*
 * Pairs a user's five permission flags with the names of the groups or roles the user is part of,
 * an original role, an explicit-add flag and account identifiers. The single-argument constructor
 * pulls all of these from a PWTrInternalPerson and hands them to the full constructor, which
 * copies the flags and builds its own list.
 */
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using System.Collections.Generic;
using System.Linq;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    internal class UserPermissionsWithMembership : InternalUserPermissions
    {
        public UserPermissionsWithMembership() { }

        /// <summary>
        /// participant supplies both the permission flags and every other field, so it must not be
        /// null.
        /// </summary>
        public UserPermissionsWithMembership(PWTrInternalPerson participant) : this(participant, participant.PartOf, participant.OriginalRole, participant.ExplicitlyAdded, participant.ExternalID, participant.AccountUri, participant.PortalEmail) { }

        public UserPermissionsWithMembership(InternalUserPermissions other, IEnumerable<string> partOf, string originalRole, bool explicitlyAdded, string projectWiseExternalID, string accountUri, string portalEmail)
        {
            IsAdmin = other.IsAdmin;
            IsRightPublishTransmittal = other.IsRightPublishTransmittal;
            IsRightReceiveSubmittal = other.IsRightReceiveSubmittal;
            IsRightReviewAnswer = other.IsRightReviewAnswer;
            IsRightViewPackage = other.IsRightViewPackage;
            // A null partOf becomes an empty list, so PartOf is never null after this constructor.
            // A non-null sequence is copied into a new list, so later changes to the caller's
            // collection do not reach it.
            PartOf = (partOf == null ? new string[0] : partOf).ToList();
            OriginalRole = originalRole;
            ExplicitlyAdded = explicitlyAdded;
            ExternalID = projectWiseExternalID;
            AccountUri = accountUri;
            PortalEmail = portalEmail;
        }

        public List<string> PartOf { get; set; }
        public string OriginalRole { get; set; }
        public bool ExplicitlyAdded { get; set; }
        public string ExternalID { get; set; }
        public string AccountUri { get; set; }
        public string PortalEmail { get; set; }
    }
}
