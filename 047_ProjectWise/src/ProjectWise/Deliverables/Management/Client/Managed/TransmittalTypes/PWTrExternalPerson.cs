/*
 * Builds a single person record, internal or external, from many different service types. Every
 * copying constructor chains, directly or through the UserInfo constructor, to the (email,
 * firstName, lastName, hasAccess) constructor. Most then fill in link ids, role, and a one-element
 * Membership array whose organization and job title come from the source. Where there is no
 * project link, Resources supply pending company and project names. The static Create methods
 * return null for null input instead of constructing, and two converters map invite resolutions
 * and service link statuses onto ProjectLinkStatus.
 */
using System;
using BTSTypes.Operation.GetIncomingPackage;
using BTSTypes.Operation.GetOutgoingPackage;
using BTSTypes;
using BTSTypes.Operations;
using BRIRIBEX.Model.Enum;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using Properties;

    public class PWTrExternalPerson
    {
        public string FirstName;
        public string LastName;
        public bool HasPortalAccess;
        public string PortalLoginName;
        public string Email;
        public PWTrOrgMember[] Membership;
        public ProjectParticipantRole? Role;
        public Guid? ProjectLinkId;
        public Guid? LinkInviteId;
        public Guid? RecipientId;    //Transhipper's recipient ID
        public string ProjectLinkName;
        public bool IsInternal;
        public ProjectLinkStatus? InviteStatus;

        #region Constructors
        public PWTrExternalPerson()
        {
        }

        /// <summary>
        /// The email doubles as the portal login name. Names may be null, as the invite constructor
        /// passes them.
        /// </summary>
        public PWTrExternalPerson(string email, string firstName, string lastName, bool hasAccess)
        {
            Email = email;
            FirstName = firstName;
            LastName = lastName;
            PortalLoginName = email;
            HasPortalAccess = hasAccess;
        }

        /// <summary>
        /// Only the invite email is known here, so both names stay null. Missing linked-project
        /// info, or an empty organization or project name, falls back to the pending resource
        /// strings, and IsInternal is set false explicitly.
        /// </summary>
        public PWTrExternalPerson(ProjectLinkOrInvite link)
            : this(link.InviteRecipientsEmail, null, null, true)
        {
            Membership = new PWTrOrgMember[]
            {
                new PWTrOrgMember
                {
                    JobTitle = "",
                    OrgName = (link.LinkedProjectInfo == null || String.IsNullOrEmpty(link.LinkedProjectInfo.OrganizationName))
                                ? Resources.Pending_User_Company
                                : link.LinkedProjectInfo.OrganizationName
                }
            };
            LinkInviteId = link.Id;
            ProjectLinkName =
                (link.LinkedProjectInfo == null || String.IsNullOrEmpty(link.LinkedProjectInfo.Name))
                    ? Resources.Pending_User_Project
                    : link.LinkedProjectInfo.Name;
            IsInternal = false;
        }

        /// <summary>
        /// Without a project link id, membership gets the pending company and an empty job title,
        /// and the project name is the pending resource. With one, role title, company and link
        /// name come from the source.
        /// </summary>
        public PWTrExternalPerson(BTSTypes.Operations.PersonInfo x)
            : this(x.PersonEmail, x.PersonName, x.PersonSurname, true)
        {
            Membership = new PWTrOrgMember[]
            {
                !x.ProjectLinkId.HasValue
                    ? new PWTrOrgMember{ JobTitle = "", OrgName = Resources.Pending_User_Company}
                    : new PWTrOrgMember{ JobTitle = x.PersonRoleTitle, OrgName = x.ProjectLinkCompanyName}
            };
            Role = x.PersonRole;
            ProjectLinkId = x.ProjectLinkId;
            LinkInviteId = x.LinkInviteId;
            ProjectLinkName = !x.ProjectLinkId.HasValue ? Resources.Pending_User_Project : x.ProjectLinkName;
            IsInternal = x.IsInternal;
        }

        /// <summary>
        /// Participant-based constructors mark the person internal, leave OrgName empty and store
        /// the participant id in ProjectLinkId.
        /// </summary>
        public PWTrExternalPerson(GetPosibleAdditionalReviewers_ParticipantInfo x)
            : this(x.PersonEmail, x.PersonName, x.PersonSurname, true)
        {
            Membership = new[]
            {
                new PWTrOrgMember
                {
                    JobTitle = x.PersonRoleTitle,
                    OrgName = ""
                }
            };
            ProjectLinkId = x.ProjectParticipantId;
            IsInternal = true;
        }

        /// <summary>
        /// Unlike the other participant constructors, this one puts the participant id in
        /// RecipientId and leaves ProjectLinkId null.
        /// </summary>
        public PWTrExternalPerson(GetPossibleAnswerReviewersResponse.ProjectParticipantInfo x)
            : this(x.PersonEmail, x.PersonName, x.PersonSurname, true)
        {
            Membership = new[]
            {
                new PWTrOrgMember
                {
                    JobTitle = x.PersonRoleTitle,
                    OrgName = ""
                }
            };
            RecipientId = x.ProjectParticipantId;
            IsInternal = true;
        }

        /// <summary>
        /// Same mapping as the additional-reviewer constructor: participant id into ProjectLinkId,
        /// internal, empty organization.
        /// </summary>
        public PWTrExternalPerson(GetPosibleIncomingPackageRecipientsDelegatesOperationClass.OperationOutput.ParticipantInfo x)
            : this(x.PersonEmail, x.PersonName, x.PersonSurname, true)
        {
            Membership = new[]
            {
                new PWTrOrgMember
                {
                    JobTitle = x.PersonRoleTitle,
                    OrgName = ""
                }
            };
            ProjectLinkId = x.ProjectParticipantId;
            IsInternal = true;
        }
        public PWTrExternalPerson(GetPosibleAnswerAdvisors_ParticipantInfo x)
            : this(x.PersonEmail, x.PersonName, x.PersonSurname, true)
        {
            Membership = new[]
            {
                new PWTrOrgMember
                {
                    JobTitle = x.PersonRoleTitle,
                    OrgName = ""
                }
            };
            ProjectLinkId = x.ProjectParticipantId;
            IsInternal = true;
        }
        /// <summary>
        /// A null ProjectLink or ProjectLinkInvite leaves the matching id null. A null ProjectLink
        /// also gives the pending project and company names. The name arguments come from
        /// x.UserInfo in the chained call.
        /// </summary>
        public PWTrExternalPerson(OutgoingPackageRecipient x)
            : this(x.UserInfo.Email, x.UserInfo.FirstName, x.UserInfo.LastName, true)
        {
            ProjectLinkId = x.ProjectLink?.Id;
            LinkInviteId = x.ProjectLinkInvite?.Id;
            RecipientId = x.Id;
            ProjectLinkName = x.ProjectLink == null ? Resources.Pending_User_Project : x.ProjectLink.LinkedProjectInfo.Name;
            // No invite leaves InviteStatus null. An invite with no resolution becomes Pending,
            // and Accepted becomes Accepted, through ConvertResolutionToStatus.
            InviteStatus = x.ProjectLinkInvite == null ? null : (ProjectLinkStatus?)ConvertResolutionToStatus(x.ProjectLinkInvite.Resolution);
            Role = x.RecipientRole;
            Membership = new PWTrOrgMember[]
            {
                new PWTrOrgMember
                {
                    JobTitle = x.RecipientRoleTitle,
                    OrgName = x.ProjectLink == null ? Resources.Pending_User_Company : x.ProjectLink.LinkedProjectInfo.OrganizationName
                }
            };
        }

        /// <summary>
        /// Copies only contact fields and passes hasAccess through instead of fixing it at true;
        /// membership, role and link ids stay unset.
        /// </summary>
        public PWTrExternalPerson(UserInfo account, bool hasAccess)
            : this(account.Email, account.FirstName, account.LastName, hasAccess)
        {
        }

        /// <summary>
        /// Like the UserInfo constructor, this one copies only contact fields and passes hasAccess
        /// through.
        /// </summary>
        public PWTrExternalPerson(ExternalRecipientInfo recipient, bool hasAccess)
            : this(recipient.Email, recipient.Name, recipient.Surname, hasAccess)
        {
        }

        /// <summary>
        /// Takes recipient id, link ids, project name, role, role title and company straight from
        /// the source. The link status goes through ConvertInviteStatus.
        /// </summary>
        public PWTrExternalPerson(OutgoingRecipientInfo x)
            : this(x.PersonEmail, x.PersonName, x.PersonSurname, true)
        {
            ProjectLinkId = x.ProjectLinkId;
            LinkInviteId = x.LinkInviteId;
            RecipientId = x.Id;
            ProjectLinkName = x.ProjectName;
            InviteStatus = ConvertInviteStatus(x.LinkInviteStatus);
            Role = x.PersonRole;
            Membership = new PWTrOrgMember[]
            {
                new PWTrOrgMember
                {
                    JobTitle = x.PersonRoleTitle,
                    OrgName = x.PersonCompanyName
                }
            };
        }

        /// <summary>
        /// Copies only email and names; Membership, role and link ids stay unset.
        /// </summary>
        public PWTrExternalPerson(BTSTypes.Operation.GetOutgoingPackage.PersonInfo personInfo)
            : this(personInfo.PersonEmail, personInfo.PersonName, personInfo.PersonSurname, true)
        {
        }

        /// <summary>
        /// Role, role title and project come from the participant. A null Project gives the pending
        /// project name, and a null UserInfo gives a null organization name.
        /// </summary>
        public PWTrExternalPerson(ProjectParticipant projectParticipant)
            : this(projectParticipant.UserInfo, true)
        {
            Role = projectParticipant.Role;
            ProjectLinkName = projectParticipant.Project == null ? Resources.Pending_User_Project : projectParticipant.Project.Name;
            Membership = new PWTrOrgMember[]
            {
                new PWTrOrgMember
                {
                    JobTitle = projectParticipant.RoleTitle,
                    OrgName = projectParticipant.UserInfo == null ? null : projectParticipant.UserInfo.OrganizationName
                }
            };
        }

        /// <summary>
        /// Membership carries only the company name; JobTitle stays null.
        /// </summary>
        public PWTrExternalPerson(BTSTypes.Operation.GetIncomingPackage.PersonInfo personInfo)
            : this(personInfo.PersonEmail, personInfo.PersonName, personInfo.PersonSurname, true)
        {
            Membership = new PWTrOrgMember[]
            {
                    new PWTrOrgMember
                    {
                        OrgName = personInfo.PersonCompanyName
                    }
            };
        }
        /// <summary>
        /// Fills recipient id, role, project name, role title and company; link ids stay unset.
        /// </summary>
        public PWTrExternalPerson(IncomingRecipientInfo personInfo)
            : this(personInfo.PersonEmail, personInfo.PersonName, personInfo.PersonSurname, true)
        {
            RecipientId = personInfo.Id;
            Role = personInfo.PersonRole;
            ProjectLinkName = personInfo.ProjectName;
            Membership = new PWTrOrgMember[]
            {
                    new PWTrOrgMember
                    {
                        JobTitle = personInfo.PersonRoleTitle,
                        OrgName = personInfo.PersonCompanyName
                    }
            };
        }
        #endregion

        #region Factory methods
        /// <summary>
        /// Returns null when the participant or its UserInfo is null, so callers get null instead
        /// of a NullReferenceException from reading Email in the chained constructor.
        /// </summary>
        internal static PWTrExternalPerson Create(ProjectParticipant participant, bool hasAccess)
        {
            if (participant == null || participant.UserInfo == null)
                return null;

            return new PWTrExternalPerson(participant.UserInfo, hasAccess);
        }

        /// <summary>
        /// Null in, null out.
        /// </summary>
        internal static PWTrExternalPerson Create(ExternalRecipientInfo recipient, bool hasAccess)
        {
            if (recipient == null)
                return null;

            return new PWTrExternalPerson(recipient, hasAccess);
        }

        /// <summary>
        /// Null in, null out.
        /// </summary>
        internal static PWTrExternalPerson Create(BTSTypes.Operation.GetOutgoingPackage.PersonInfo personInfo)
        {
            if (personInfo == null)
                return null;

            return new PWTrExternalPerson(personInfo);
        }

        /// <summary>
        /// A missing resolution counts as Pending, and each listed resolution maps to the status of
        /// the same name. Any other value throws NotSupportedException. For example, Overdue
        /// becomes Overdue and null becomes Pending.
        /// </summary>
        internal static ProjectLinkStatus? ConvertResolutionToStatus(ProjectLinkInviteResolution? resolution)
        {
            if (!resolution.HasValue)
                return ProjectLinkStatus.Pending;

            switch (resolution.Value)
            {
                case ProjectLinkInviteResolution.Accepted:
                    return ProjectLinkStatus.Accepted;
                case ProjectLinkInviteResolution.Rejected:
                    return ProjectLinkStatus.Rejected;
                case ProjectLinkInviteResolution.Deleted:
                    return ProjectLinkStatus.Deleted;
                case ProjectLinkInviteResolution.Overdue:
                    return ProjectLinkStatus.Overdue;
            }
            throw new NotSupportedException();
        }

        /// <summary>
        /// Maps the service enum member by member onto ProjectLinkStatus. Values outside the six
        /// listed cases fall back to Pending instead of throwing, unlike ConvertResolutionToStatus.
        /// </summary>
        internal static ProjectLinkStatus ConvertInviteStatus(BRIRIBEX.Model.Enum.ProjectLinkStatus linkInviteStatus)
        {
            switch (linkInviteStatus)
            {
                case BRIRIBEX.Model.Enum.ProjectLinkStatus.Accepted:
                    return ProjectLinkStatus.Accepted;
                case BRIRIBEX.Model.Enum.ProjectLinkStatus.AcceptedJoined:
                    return ProjectLinkStatus.AcceptedJoined;
                case BRIRIBEX.Model.Enum.ProjectLinkStatus.Deleted:
                    return ProjectLinkStatus.Deleted;
                case BRIRIBEX.Model.Enum.ProjectLinkStatus.Overdue:
                    return ProjectLinkStatus.Overdue;
                case BRIRIBEX.Model.Enum.ProjectLinkStatus.Pending:
                    return ProjectLinkStatus.Pending;
                case BRIRIBEX.Model.Enum.ProjectLinkStatus.Rejected:
                    return ProjectLinkStatus.Rejected;
                default:
                    return ProjectLinkStatus.Pending;
            }
        }

        /// <summary>
        /// Null in, null out.
        /// </summary>
        internal static PWTrExternalPerson Create(BTSTypes.Operation.GetIncomingPackage.PersonInfo recalledBy)
        {
            if (recalledBy == null)
                return null;

            return new PWTrExternalPerson(recalledBy);
        }
        #endregion
    }
}
