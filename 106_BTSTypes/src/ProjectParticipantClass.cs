using BRIRIBEX.Model.Enum;
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using WSGSharp;
using static BTSTypes.Operations.SaveProjectParticipantsRequest;

namespace BTSTypes
{
    public class UserInfo
    {
        /// <summary>
        /// Gets or sets User's uri.
        /// </summary>
        public string? UserUri { get; set; }

        /// <summary>
        /// Gets or sets email of the user.
        /// </summary>
        public string? Email { get; set; }

        /// <summary>
        /// Gets or sets first name.
        /// </summary>
        public string? FirstName { get; set; }

        /// <summary>
        /// Gets or sets last name.
        /// </summary>
        public string? LastName { get; set; }

        /// <summary>
        /// Gets or sets organization URI
        /// </summary>
        public string? OrganizationUri { get; set; }

        /// <summary>
        /// Gets or sets the organization name .
        /// </summary>
        public string? OrganizationName { get; set; }
    }

    public class ProjectParticipant : BtsEntity
    {
        /// <summary>
        /// Gets or sets flag indicating user can create interaction with status 'for issuing'.
        /// </summary>
        public Boolean CanIssue { get; set; }
        
        /// <summary>
        /// Gets or sets flag indicating user can create interaction with status 'for review'.
        /// </summary>
        public Boolean CanReview { get; set; }

        /// <summary>
        /// Gets or sets flag indicating user can answer an interaction with a response.
        /// </summary>
        public Boolean CanReviewAnswer { get; set; }

        /// <summary>
        /// Gets or sets flag indicating user is authorized send packages to DocCtrlBox.
        /// </summary>
        public Boolean CanReceive { get; set; }

        /// <summary>
        /// Gets or sets the flag indicating that this instance has been activated.
        /// </summary>
        public bool IsActive { get; set; }

        /// <summary>
        /// Gets or sets the Role of Instance.
        /// </summary>
        public ProjectParticipantRole Role { get; set; }

        /// <summary>
        /// Gets or sets the Title of the Role.
        /// </summary>
        public string? RoleTitle { get; set; }

        /// <summary>
        /// Gets or sets the Account Uri of the Project Participant.
        /// </summary>
        public string? AccountUri { get; set; }

        /// <summary>
        /// Gets or sets the Email address of the Account.
        /// </summary>
        public string? AccountEmail { get; set; }

        /// <summary>
        /// Get or set the User Info.
        /// </summary>
        public UserInfo? UserInfo { get; set; }

        /// <summary>
        /// Gets the owning Project instance.
        /// </summary>
        [RelatedClass("Proj_ProjParts", "Proj", Direction.Backward)]
        public Project? Project { get; set; }

        [RelatedClass("ProjPart_IPRecps", "IPRecip", Direction.Forward)]
        public IncomingPackageRecipient[]? PackageRecipients { get; set; }

        [RelatedClass("ProjPart_OPs_CreatedBy", "OP", Direction.Forward)]
        public OutgoingPackage[]? CreatedPackages { get; set; }

        [RelatedClass("ProjPart_OPs_Sent4RevBy", "OP", Direction.Forward)]
        public OutgoingPackage[]? SentForReviewPackages { get; set; }

        [RelatedClass("ProjPart_OPs_IssBy", "OP", Direction.Forward)]
        public OutgoingPackage[]? IssuedPackages { get; set; }

        [RelatedClass("ProjPart_OPs_RecBy", "OP", Direction.Forward)]
        public OutgoingPackage[]? RecalledPackages { get; set; }
    }

    /// <summary>
    /// ProjectParticipantClass.
    /// </summary>
    public class ProjectParticipantClass : CreateGetUpdateClass<ProjectParticipant>, IProjectParticipantClass
    {
        /// <summary>
        /// Construct an instance of ProjectParticipantClass.
        /// </summary>
        public ProjectParticipantClass(Client client, string className) : base(client, className)
        {
        }

        /// <summary>
        /// Delete an instance of ProjectParticipant.
        /// </summary>
        public void Delete(string repositoryId, Guid id, string? authenticationToken = null)
        {
            var deleteRequest = DeleteRequest(repositoryId, id);
            m_client.ExecuteMultipartRequest(new[] { deleteRequest }, authenticationToken);
        }

        /// <summary>
        /// Create a request to delete an instance of ProjectParticipant.
        /// </summary>
        public ICrudRequestMessage DeleteRequest(string repositoryId, Guid id)
        {
            var request = new Operations.SaveProjectParticipantsRequest
            {
                DeleteRequests = new List<DeleteDto>
                {
                    new DeleteDto{Id = id}
                }
            };

            var propertyAccessExpression = (Expression<Func<Operations.SaveProjectParticipantsRequest, object>>)(rqst => rqst);
            var responseAccessExpression = (Expression<Func<Operations.SaveProjectParticipantsRequest, object>>)(rqst => rqst.Response);

            return m_client.CreateRequest(request,
                                          propertyAccessExpression,
                                          responseAccessExpression,
                                          repositoryId: repositoryId);
        }
    }
}
