using OutgoingRecipientInfo = BTSTypes.Operation.GetDraft.OutgoingRecipientInfo;
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using BRIRIBEX.Model.Enum;
	using BTSTypes;
	using BTSTypes.Operation.GetIncomingPackage;
	using BTSTypes.Operation.GetOutgoingPackage;
	using static BTSTypes.Operations;
	using Deliverables.Gateway.Helpers;
	using Deliverables.Gateway.Properties;
	using System;

    /// <summary>
    /// Transmittal specific person object simmilar to PWPerson
    /// </summary>
    public class PWTrExternalPerson
	{
		/// <summary>
		/// Gets or sets FirstName of person
		/// </summary>
		public string FirstName;

		/// <summary>
		/// Gets or sets LastName of person
		/// </summary>
		public string LastName;

		/// <summary>
		/// Gets or sets a value indicating whether this person has portal access.
		/// </summary>
		public bool HasPortalAccess;

		/// <summary>
		/// Gets or sets portal login name of person
		/// </summary>
		public string PortalLoginName;

		/// <summary>
		/// Gets or sets email of person
		/// </summary>
		public string Email;

		/// <summary>
		/// Gets or sets membership of the person in organizations
		/// </summary>
		public PWTrOrgMember[] Membership;

		/// <summary>
		/// Gets or sets TransmittalApp app specific roles of the person in this package/item
		/// </summary>
		public ProjectParticipantRole? Role;

		/// <summary>
		/// Gets or sets ProjectLinkId of the person
		/// </summary>
		public Guid? ProjectLinkId;

		/// <summary>
		/// Gets or sets LinkInviteId of the person
		/// </summary>
		public Guid? LinkInviteId;

		/// <summary>
		/// Gets or sets RecipientId of the person
		/// </summary>
		public Guid? RecipientId;

		/// <summary>
		/// Gets or sets ProjectLinkName of the person
		/// </summary>
		public string ProjectLinkName;

        /// <summary>
        /// Gets or sets ProjectLinkCode of the person.
        /// </summary>
        public string ProjectLinkCode;

		/// <summary>
		/// Gets or sets a value indicating whether this person is internal
		/// </summary>
		public bool IsInternal;

		/// <summary>
		/// Gets or sets InviteStatus of the person's Link
		/// </summary>
		public ProjectLinkStatus? InviteStatus;

		/// <summary>
		/// Gets or sets Uri of the person's Account
		/// </summary>
		public string Uri { get; set; }

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		public PWTrExternalPerson()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="email">Email of Person</param>
		/// <param name="firstName">FirstName of Person</param>
		/// <param name="lastName">LastName of Person</param>
		/// <param name="hasAccess">Determines if person has portal Access</param>
		public PWTrExternalPerson(string email, string firstName, string lastName, bool hasAccess)
		{
			this.Email = email;
			this.FirstName = firstName;
			this.LastName = lastName;
			this.PortalLoginName = email;
			this.HasPortalAccess = hasAccess;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="link">Link information</param>
		public PWTrExternalPerson(ProjectLinkOrInvite link)
			: this(
				link.InviteRecipientsEmail,
				null,
				null,
				true)
		{
			this.Membership = new[]
			{
				new PWTrOrgMember
				{
					JobTitle = string.Empty,
					OrgName = link.LinkedProjectInfo == null || string.IsNullOrEmpty(link.LinkedProjectInfo.OrganizationName)
						? Resources.Pending_User_Company
						: link.LinkedProjectInfo.OrganizationName
				}
			};

			this.LinkInviteId = link.Id;
			this.ProjectLinkName = link.LinkedProjectInfo == null || string.IsNullOrEmpty(link.LinkedProjectInfo.Name)
				? Resources.Pending_User_Project
				: link.LinkedProjectInfo.Name;
			this.ProjectLinkCode = link.LinkedProjectInfo?.Code;
			this.IsInternal = false;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="x">PersonInfo from DB</param>
		public PWTrExternalPerson(BTSTypes.Operations.PersonInfo x)
			: this(
				x.PersonEmail,
				x.PersonName,
				x.PersonSurname,
				true)
		{
			this.Membership = new[]
			{
				!x.ProjectLinkId.HasValue
					? new PWTrOrgMember { JobTitle = string.Empty, OrgName = Resources.Pending_User_Company }
					: new PWTrOrgMember { JobTitle = x.PersonRoleTitle, OrgName = x.ProjectLinkCompanyName }
			};

			this.Role = x.PersonRole;

			this.ProjectLinkId = x.ProjectLinkId;
			this.LinkInviteId = x.LinkInviteId;
			this.ProjectLinkName = !x.ProjectLinkId.HasValue ? Resources.Pending_User_Project : x.ProjectLinkName;
			this.ProjectLinkCode = x.ProjectLinkCode;
			this.IsInternal = x.IsInternal;
			this.Uri = x.PersonUri;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="x">GetPossibleAdditionalReviewers_ParticipantInfo from DB.</param>
		public PWTrExternalPerson(GetPossibleAdditionalReviewers_ParticipantInfo x)
			: this(
				x.PersonEmail,
				x.PersonName,
				x.PersonSurname,
				true)
		{
			this.Membership = new[]
			{
				new PWTrOrgMember { JobTitle = x.PersonRoleTitle, OrgName = string.Empty }
			};

			this.ProjectLinkId = x.ProjectParticipantId;
			this.IsInternal = true;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class based on the possible answer reviewers.
		/// </summary>
		/// <param name="x">GetPossibleAnswerReviewersResponse from DB.</param>
		public PWTrExternalPerson(BTSTypes.Operations.GetPossibleAnswerReviewersResponse.ProjectParticipantInfo x)
			: this(
				x.PersonEmail,
				x.PersonName,
				x.PersonSurname,
				true)
		{
			this.Membership = new[]
			{
				new PWTrOrgMember { JobTitle = x.PersonRoleTitle, OrgName = string.Empty }
			};

			this.RecipientId = x.ProjectParticipantId;
			this.IsInternal = true;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class based on the list of possible incoming/outgoing package recipients.
		/// </summary>
		/// <param name="x">GetPossibleIncomingPackageRecipients from DB.</param>
		public PWTrExternalPerson(BTSTypes.Operations.GetPossibleIncomingPackageRecipientsDelegatesOperationClass.OperationOutput.ParticipantInfo x)
			: this(
				x.PersonEmail,
				x.PersonName,
				x.PersonSurname,
				true)
		{
			this.Membership = new[]
			{
				new PWTrOrgMember { JobTitle = x.PersonRoleTitle, OrgName = string.Empty }
			};

			this.ProjectLinkId = x.ProjectParticipantId;
			this.IsInternal = true;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="x">GetPossibleAnswerAdvisors from DB.</param>
		public PWTrExternalPerson(BTSTypes.Operations.GetPossibleAnswerAdvisors_ParticipantInfo x)
			: this(
				x.PersonEmail,
				x.PersonName,
				x.PersonSurname,
				true)
		{
			this.Membership = new[]
			{
				new PWTrOrgMember { JobTitle = x.PersonRoleTitle, OrgName = string.Empty }
			};
			this.ProjectLinkId = x.ProjectParticipantId;
			this.IsInternal = true;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="x">OutgoingPackageRecipient from DB</param>
		public PWTrExternalPerson(OutgoingPackageRecipient x)
			: this(
				x.UserInfo.Email,
				x.UserInfo.FirstName,
				x.UserInfo.LastName,
				true)
		{
			this.ProjectLinkId = x.ProjectLink != null
				? x.ProjectLink.Id
				: (Guid?)null;

			this.LinkInviteId = x.ProjectLinkInvite != null
				? x.ProjectLinkInvite.Id
				: (Guid?)null;

			this.RecipientId = x.Id;
			this.ProjectLinkName = x.ProjectLink == null
				? Resources.Pending_User_Project
				: x.ProjectLink.LinkedProjectInfo.Name;
			this.ProjectLinkCode = x.ProjectLink?.LinkedProjectInfo.Code;
			this.InviteStatus = x.ProjectLinkInvite != null
				? ConvertResolutionToStatus(x.ProjectLinkInvite.Resolution)
				: null;

			this.Role = x.RecipientRole;
			this.Membership = new[]
			{
				new PWTrOrgMember
				{
					JobTitle = x.RecipientRoleTitle,
					OrgName = x.ProjectLink == null
						? Resources.Pending_User_Company
						: x.ProjectLink.LinkedProjectInfo.OrganizationName
				}
			};
			this.Uri = x.RecipientUri;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="account">Account object to copy information from</param>
		/// <param name="hasAccess">Determines if person has portal Access</param>
		public PWTrExternalPerson(UserInfo account, bool hasAccess)
			: this(
				account.Email,
				account.FirstName,
				account.LastName,
				hasAccess)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="recipient">Recepient object to copy information from</param>
		/// <param name="hasAccess">Determines if person has portal Access</param>
		public PWTrExternalPerson(ExternalRecipientInfo recipient, bool hasAccess)
			: this(
				recipient.Email,
				recipient.Name,
				recipient.Surname,
				hasAccess)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="x">OutgoingRecipientInfo from DB</param>
		public PWTrExternalPerson(OutgoingRecipientInfo x)
			: this(
				x.PersonEmail,
				x.PersonName,
				x.PersonSurname,
				true)
		{
			this.ProjectLinkId = x.ProjectLinkId;
			this.LinkInviteId = x.LinkInviteId;
			this.RecipientId = x.Id;
			this.ProjectLinkName = x.ProjectName;
			this.InviteStatus = ConvertInviteStatus(x.LinkInviteStatus);
			this.Role = x.PersonRole;
			this.Membership = new[]
			{
				new PWTrOrgMember { JobTitle = x.PersonRoleTitle, OrgName = x.PersonCompanyName }
			};
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="personInfo">Person details from DB</param>
		public PWTrExternalPerson(BTSTypes.Operation.GetDraft.PersonInfo personInfo)
			: this(
				personInfo.PersonEmail,
				personInfo.PersonName,
				personInfo.PersonSurname,
				true)
		{
			this.Uri = personInfo.PersonUri;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="projectParticipant">ProjectParticipant details from DB</param>
		public PWTrExternalPerson(ProjectParticipant projectParticipant)
			: this(
				projectParticipant.UserInfo?.Email,
				projectParticipant.UserInfo?.FirstName,
				projectParticipant.UserInfo?.LastName,
				true)
		{
			this.Role = projectParticipant.Role;
			this.ProjectLinkName = projectParticipant.Project == null
				? Resources.Pending_User_Project
				: projectParticipant.Project.Name;
			this.ProjectLinkCode = projectParticipant.Project?.Code;
			this.Membership = new[]
			{
				new PWTrOrgMember
				{
					JobTitle = projectParticipant.RoleTitle,
					OrgName = projectParticipant.UserInfo != null
						? projectParticipant.UserInfo.OrganizationName
						: null
				}
			};
			this.Uri = projectParticipant.AccountUri;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="personInfo">IncomingPackageRecipient PersonInfo from DB</param>
		public PWTrExternalPerson(global::BTSTypes.Operation.GetIncomingPackage.PersonInfo personInfo)
			: this(
				personInfo.PersonEmail,
				personInfo.PersonName,
				personInfo.PersonSurname,
				true)
		{
			this.Membership = new[]
			{
				new PWTrOrgMember { OrgName = personInfo.PersonCompanyName }
			};
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PWTrExternalPerson"/> class.
		/// </summary>
		/// <param name="personInfo">IncomingPackageRecipient from DB</param>
		public PWTrExternalPerson(global::BTSTypes.Operation.GetIncomingPackage.IncomingRecipientInfo personInfo)
			: this(
				personInfo.PersonEmail,
				personInfo.PersonName,
				personInfo.PersonSurname,
				true)
		{
			this.RecipientId = personInfo.Id;
			this.Role = personInfo.PersonRole;
			this.ProjectLinkName = personInfo.ProjectName;
			this.Membership = new[]
			{
				new PWTrOrgMember { JobTitle = personInfo.PersonRoleTitle, OrgName = personInfo.PersonCompanyName }
			};
		}

		internal static PWTrExternalPerson Create(ProjectParticipant participant, bool hasAccess)
		{
			if (participant == null || participant.UserInfo == null)
			{
				return null;
			}

			return new PWTrExternalPerson(participant.UserInfo, hasAccess);
		}

		internal static PWTrExternalPerson Create(ExternalRecipientInfo recipient, bool hasAccess)
		{
			if (recipient == null)
			{
				return null;
			}

			return new PWTrExternalPerson(recipient, hasAccess);
		}

		internal static PWTrExternalPerson Create(BTSTypes.Operation.GetDraft.PersonInfo personInfo)
		{
			if (personInfo == null)
			{
				return null;
			}

			return new PWTrExternalPerson(personInfo);
		}

		internal static ProjectLinkStatus? ConvertResolutionToStatus(ProjectLinkInviteResolution? resolution)
		{
			if (!resolution.HasValue)
			{
				return ProjectLinkStatus.Pending;
			}

			switch (resolution.Value)
			{
				case ProjectLinkInviteResolution.Accepted:
					return ProjectLinkStatus.Accepted;
				case ProjectLinkInviteResolution.Cancelled:
					return ProjectLinkStatus.Deleted;
				case ProjectLinkInviteResolution.Overdue:
					return ProjectLinkStatus.Overdue;
				case ProjectLinkInviteResolution.Rejected:
					return ProjectLinkStatus.Rejected;
			}

			throw new NotSupportedException();
		}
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

		internal static PWTrExternalPerson Create(global::BTSTypes.Operation.GetIncomingPackage.PersonInfo recalledBy)
		{
			if (recalledBy == null)
			{
                return null;
			}

			return new PWTrExternalPerson(recalledBy);
		}
	}
}
