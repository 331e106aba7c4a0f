using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
	// ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Class SaveProjectParticipantsRequest.
        /// Represents a run of the "Save Project Participants" operation.
        /// </summary>
        public class SaveProjectParticipantsRequest : IOperationRequest
        {
            /// <summary>
            /// The ec class name
            /// </summary>
            internal const string EcClassName = "SaveProjParticipants";

            /// <summary>
            /// Initializes a new instance of the <see cref="SaveProjectParticipantsRequest"/> class.
            /// </summary>
            public SaveProjectParticipantsRequest()
            {
                CreateRequests = new List<CreateDto>();
                UpdateRequests = new List<UpdateDto>();
                DeleteRequests = new List<DeleteDto>();
            }

            /// <summary>
            /// Gets or sets a value indicating whether to send notifications or not.
            /// </summary>
            /// <value><c>true</c> if send notifications; otherwise, <c>false</c>.</value>
            public bool SendNotifications { get; set; }

            /// <summary>
            /// Gets or sets the create requests. Bindings to the create.
            /// </summary>
            /// <value>The create requests.</value>
            public ICollection<CreateDto> CreateRequests { get; set; }

            /// <summary>
            /// Gets or sets the update requests. Bindings to the update.
            /// </summary>
            /// <value>The update requests.</value>
            public ICollection<UpdateDto> UpdateRequests { get; set; }

            /// <summary>
            /// Gets or sets the delete requests.
            /// </summary>
            /// <value>The delete requests.</value>
            public ICollection<DeleteDto> DeleteRequests { get; set; }

            /// <summary>
            /// Gets or sets the response if the operation completes successfully.
            /// </summary>
            /// <value>The response.</value>
            [RelatedClass("SaveProjParticipants_Resp", "SaveProjParticipantsResp", Direction.Forward, false, null)]
            public SaveProjectParticipantsResponse Response { get; set; }

            /// <summary>
            /// Adds the create request.
            /// </summary>
            /// <param name="createDto">The dto.</param>
            public void AddCreateRequest(CreateDto createDto)
            {
                CreateRequests.Add(createDto);
            }

            /// <summary>
            /// Adds the create request.
            /// </summary>
            /// <param name="email">The email.</param>
            /// <param name="canIssue">if set to <c>true</c> [can issue].</param>
            /// <param name="canReceive">if set to <c>true</c> [can receive].</param>
            /// <param name="canReview">if set to <c>true</c> [can review].</param>
            /// <param name="canReviewAnswer">if set to <c>true</c> [can review answer].</param>
            /// <param name="role">The role.</param>
            /// <param name="roleTitle">The role title.</param>
            public void AddCreateRequest(string email, bool canIssue, bool canReceive, bool canReview, bool canReviewAnswer, BRIRIBEX.Model.Enum.ProjectParticipantRole role, string roleTitle)
            {
                CreateRequests.Add(new CreateDto { Email = email, Role = role, RoleTitle = roleTitle, CanIssue = canIssue, CanReview = canReview, CanReviewAnswer = canReviewAnswer, CanReceive = canReceive });
            }

            /// <summary>
            /// Adds the create requests.
            /// </summary>
            /// <param name="createDtos">The create dtos.</param>
            public void AddCreateRequests(IEnumerable<CreateDto> createDtos)
            {
                foreach (var dto in createDtos)
                {
                    CreateRequests.Add(dto);
                }
            }

            /// <summary>
            /// Adds the update request.
            /// </summary>
            /// <param name="updateDto">The update dto.</param>
            public void AddUpdateRequest(UpdateDto updateDto)
            {
                UpdateRequests.Add(updateDto);
            }

            /// <summary>
            /// Adds the update request for a participant.
            /// </summary>
            /// <param name="participant">The participant.</param>
            public void AddUpdateRequest(ProjectParticipant participant)
            {
                UpdateRequests.Add(new UpdateDto { Id = participant.Id, Role = participant.Role, RoleTitle = participant.RoleTitle, CanIssue = participant.CanIssue, CanReview = participant.CanReview, CanReviewAnswer = participant.CanReviewAnswer, CanReceive = participant.CanReceive });
            }

            /// <summary>
            /// Adds the update requests.
            /// </summary>
            /// <param name="participants">The participants.</param>
            public void AddUpdateRequests(IEnumerable<ProjectParticipant> participants)
            {
                foreach (var participant in participants)
                {
                    UpdateRequests.Add(new UpdateDto { Id = participant.Id, Role = participant.Role, RoleTitle = participant.RoleTitle, CanIssue = participant.CanIssue, CanReview = participant.CanReview, CanReviewAnswer = participant.CanReviewAnswer, CanReceive = participant.CanReceive });
                }
            }

            /// <summary>
            /// Adds the update requests.
            /// </summary>
            /// <param name="updateDtos">The update dtos.</param>
            public void AddUpdateRequests(IEnumerable<UpdateDto> updateDtos)
            {
                foreach (var dto in updateDtos)
                {
                    UpdateRequests.Add(dto);
                }
            }

            /// <summary>
            /// Adds the delete request.
            /// </summary>
            /// <param name="id">The identifier.</param>
            public void AddDeleteRequest(Guid id)
            {
                DeleteRequests.Add(new DeleteDto { Id = id });
            }

            /// <summary>
            /// Adds the delete requests.
            /// </summary>
            /// <param name="ids">The ids.</param>
            public void AddDeleteRequests(IEnumerable<Guid> ids)
            {
                foreach (var id in ids)
                {
                    DeleteRequests.Add(new DeleteDto { Id = id });
                }
            }

            /// <summary>
            /// Class CreateDto.
            /// </summary>
            public class CreateDto
            {
                /// <summary>
                /// Gets or sets the email address to add as a project participant.
                /// </summary>
                /// <value>The email address.</value>
                public string Email { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can issue packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca issue packages; otherwise, <c>false</c>.</value>
                public bool CanIssue { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review packages that were sent to the project participant.
                /// </summary>
                /// <value><c>true</c> if this instance can review; otherwise, <c>false</c>.</value>
                public bool CanReview { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review answers to RFI questions that the project participant sent.
                /// </summary>
                /// <value><c>true</c> if this instance can review answer; otherwise, <c>false</c>.</value>
                public bool CanReviewAnswer { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can receive packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca receive packages; otherwise, <c>false</c>.</value>
                public bool CanReceive { get; set; }

                /// <summary>
                /// Gets or sets the role.
                /// </summary>
                /// <value>The role.</value>
                public BRIRIBEX.Model.Enum.ProjectParticipantRole Role { get; set; }

                /// <summary>
                /// Gets or sets the title of the role.
                /// </summary>
                /// <value>The role title.</value>
                public string RoleTitle { get; set; }
            }

            /// <summary>
            /// Class UpdateDto.
            /// </summary>
            public class UpdateDto
            {
                /// <summary>
                /// Gets or sets the identifier.
                /// </summary>
                /// <value>The identifier.</value>
                public Guid Id { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can issue packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca issue packages; otherwise, <c>false</c>.</value>
                public bool? CanIssue { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review packages that were sent to the project participant.
                /// </summary>
                /// <value><c>true</c> if this instance can review; otherwise, <c>false</c>.</value>
                public bool? CanReview { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review answers to RFI questions that the project participant sent.
                /// </summary>
                /// <value><c>true</c> if this instance can review answer; otherwise, <c>false</c>.</value>
                public bool? CanReviewAnswer { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can receive packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca receive packages; otherwise, <c>false</c>.</value>
                public bool? CanReceive { get; set; }

                /// <summary>
                /// Gets or sets the role.
                /// </summary>
                /// <value>The role.</value>
                public BRIRIBEX.Model.Enum.ProjectParticipantRole? Role { get; set; }

                /// <summary>
                /// Gets or sets the title of the role.
                /// </summary>
                /// <value>The role title.</value>
                public string RoleTitle { get; set; }
            }

            /// <summary>
            /// Class DeleteDto.
            /// </summary>
            public class DeleteDto
            {
                /// <summary>
                /// Gets or sets the identifier.
                /// </summary>
                /// <value>The identifier.</value>
                public Guid Id { get; set; }
            }
        }

        /// <summary>
        /// Represents the response to the "Save Project Participants" operation.
        /// </summary>
        public class SaveProjectParticipantsResponse
        {
            /// <summary>
            /// The ec class name
            /// </summary>
            internal const string EcClassName = "SaveProjParticipantsResp";

            /// <summary>
            /// Initializes a new instance of the <see cref="SaveProjectParticipantsResponse"/> class.
            /// </summary>
            public SaveProjectParticipantsResponse()
            {
                CreateResponses = new List<CreateDto>();
                UpdateResponses = new List<UpdateDto>();
                DeleteResponses = new List<DeleteDto>();
            }

            /// <summary>
            /// Gets or sets the create requests in this operation request.
            /// </summary>
            /// <value>The create requests.</value>
            public ICollection<CreateDto> CreateResponses { get; set; }

            /// <summary>
            /// Gets or sets the filter update requests in the request and their status.
            /// </summary>
            /// <value>The update requests.</value>
            public ICollection<UpdateDto> UpdateResponses { get; set; }

            /// <summary>
            /// Gets or sets the filter delete requests and their status.
            /// </summary>
            /// <value>The delete requests.</value>
            public ICollection<DeleteDto> DeleteResponses { get; set; }

            /// <summary>
            /// Class CreateDto.
            /// </summary>
            public class CreateDto
            {
                /// <summary>
                /// Gets or sets the request.
                /// </summary>
                /// <value>The request.</value>
                public SaveProjectParticipantsRequest.CreateDto Request { get; set; }

                /// <summary>
                /// Gets or sets the error.
                /// </summary>
                /// <value>The error.</value>
                public string Error { get; set; }

                /// <summary>
                /// Gets or sets the identifier.
                /// </summary>
                /// <value>The identifier.</value>
                public Guid Id { get; set; }

                /// <summary>
                /// Gets or sets the uri.
                /// </summary>
                /// <value>The uri.</value>
                public string Uri { get; set; }
            }

            /// <summary>
            /// Class UpdateDto.
            /// </summary>
            public class UpdateDto
            {
                /// <summary>
                /// Gets or sets the request.
                /// </summary>
                /// <value>The request.</value>
                public SaveProjectParticipantsRequest.UpdateDto Request { get; set; }

                /// <summary>
                /// Gets or sets the error.
                /// </summary>
                /// <value>The error.</value>
                public string Error { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this <see cref="UpdateDto"/> is updated.
                /// </summary>
                /// <value><c>true</c> if updated; otherwise, <c>false</c>.</value>
                public bool Updated { get; set; }

                /// <summary>
                /// Gets or sets the participant.
                /// </summary>
                /// <value>The participant.</value>
                public Participant Participant { get; set; }
            }

            /// <summary>
            /// Class Participant.
            /// </summary>
            public class Participant
            {
                /// <summary>
                /// Gets or sets the identifier.
                /// </summary>
                /// <value>The identifier.</value>
                public Guid Id { get; set; }

                /// <summary>
                /// Gets or sets the email address to add as a project participant.
                /// </summary>
                /// <value>The email address.</value>
                public string Email { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this instance is active.
                /// </summary>
                /// <value><c>true</c> if this instance is active; otherwise, <c>false</c>.</value>
                public bool IsActive { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can issue packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca issue packages; otherwise, <c>false</c>.</value>
                public bool CanIssue { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review packages that were sent to the project participant.
                /// </summary>
                /// <value><c>true</c> if this instance can review; otherwise, <c>false</c>.</value>
                public bool CanReview { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review answers to RFI questions that the project participant sent.
                /// </summary>
                /// <value><c>true</c> if this instance can review answer; otherwise, <c>false</c>.</value>
                public bool CanReviewAnswer { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can receive packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca receive packages; otherwise, <c>false</c>.</value>
                public bool CanReceive { get; set; }

                /// <summary>
                /// Gets or sets the role.
                /// </summary>
                /// <value>The role.</value>
                public BRIRIBEX.Model.Enum.ProjectParticipantRole Role { get; set; }

                /// <summary>
                /// Gets or sets the title of the role.
                /// </summary>
                /// <value>The role title.</value>
                public string RoleTitle { get; set; }
            }

            /// <summary>
            /// Class DeleteDto.
            /// </summary>
            public class DeleteDto
            {
                /// <summary>
                /// Gets or sets the request.
                /// </summary>
                /// <value>The request.</value>
                public SaveProjectParticipantsRequest.DeleteDto Request { get; set; }

                /// <summary>
                /// Gets or sets the error.
                /// </summary>
                /// <value>The error.</value>
                public string Error { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this <see cref="DeleteDto"/> is deleted.
                /// </summary>
                /// <value><c>true</c> if deleted; otherwise, <c>false</c>.</value>
                public bool Deleted { get; set; }
            }

            /// <summary>
            /// Class ProjectParticipantClass.
            /// </summary>
            public class ProjectParticipantClass
            {
                /// <summary>
                /// Gets or sets the identifier.
                /// </summary>
                /// <value>The identifier.</value>
                public Guid Id { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can issue packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca issue packages; otherwise, <c>false</c>.</value>
                public bool CanIssue { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can receive packages.
                /// </summary>
                /// <value><c>true</c> if this project participant ca receive packages; otherwise, <c>false</c>.</value>
                public bool CanReceive { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review packages that were sent to the project participant.
                /// </summary>
                /// <value><c>true</c> if this instance can review; otherwise, <c>false</c>.</value>
                public bool CanReview { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this project participant can review answers to RFI questions that the project participant sent.
                /// </summary>
                /// <value><c>true</c> if this instance can review answer; otherwise, <c>false</c>.</value>
                public bool CanReviewAnswer { get; set; }

                /// <summary>
                /// Gets or sets the title of the role.
                /// </summary>
                /// <value>The role title.</value>
                public string RoleTitle { get; set; }

                /// <summary>
                /// Gets or sets the role.
                /// </summary>
                /// <value>The role.</value>
                public BRIRIBEX.Model.Enum.ProjectParticipantRole Role { get; set; }
            }
        }
    }
}
