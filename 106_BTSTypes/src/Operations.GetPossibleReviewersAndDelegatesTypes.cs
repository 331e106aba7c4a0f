/*
 * Lists the project participants who could act as reviewers, advisors or delegates, and defines
 * the request and response shapes these lookups exchange with the server. Each request class links
 * to its response, and sometimes to a source item, through RelatedClass attributes. The two
 * operation classes build a request and pass the client two projections: one for the fields to
 * send, one for Response and its participant collection to read back. The reviewers operation
 * returns that collection directly. The delegates operation copies it through Cast into its own
 * public OperationOutput type, so the server-side shapes stay private.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BTSTypes;
using WSGSharp;

namespace BTSTypes
{
    public partial class Operations : IOperations
    {
        private partial class GetPossibleAdditionalReviewersResponse
        {
        }

        /// <summary>
        /// Its EcClassName constant and both relationship names share the same prefix spelling, so
        /// a rename has to keep all three consistent.
        /// </summary>
        private class GetPossibleAdditionalReviewersRequest : IOperationRequest
        {
            internal const string EcClassName = "GetPosibleAdditionalReviewers";

            /// <summary>
            /// This links a whole collection of incoming package item responses to the request,
            /// where the advisors request links a single answer.
            /// </summary>
            [RelatedClass("GetPosibleAdditionalReviewers_IPItemResps", "IPItemResp", Direction.Incoming, false, null)]
            public ICollection<IncomingPackageItemResponse> ItemResponses { get; set; }

            /// <summary>
            /// The response comes back through its own relationship, not as a plain property, which
            /// is why the response class is a separate type.
            /// </summary>
            [RelatedClass("GetPosibleAdditionalReviewers_Resp", "GetPosibleAdditionalReviewersResp", Direction.Incoming, false, null)]
            public GetPossibleAdditionalReviewersResponse Response { get; set; }
        }

        /// <summary>
        /// This is public while its response wrapper is private, so callers can hold participant
        /// rows without seeing the wire type. CanActAsAdvisor is carried per participant.
        /// </summary>
        public class GetPossibleAnswerAdvisors_ParticipantInfo
        {
            public Guid ProjectParticipantId { get; set; }

            public string PersonName { get; set; }

            public string PersonSurname { get; set; }

            public string PersonEmail { get; set; }

            public string PersonRoleTitle { get; set; }

            public bool CanActAsAdvisor { get; set; }
        }

        private class GetPossibleAnswerAdvisorsRequest : IOperationRequest
        {
            internal const string EcClassName = "GetPosibleAnswerAdvisors";

            /// <summary>
            /// The request is anchored to exactly one RFI question recipient answer, linked by
            /// relationship.
            /// </summary>
            [RelatedClass("GetPosibleAnswerAdvisors_IncRFIQstnRcpntAnswr", "IncRFIQstnRcpntAnswr", Direction.Incoming, false, null)]
            public IncomingRfiQuestionRecipientAnswer RecipientAnswer { get; set; }

            [RelatedClass("GetPosibleAnswerAdvisors_Resp", "GetPosibleAnswerAdvisorsResp", Direction.Incoming, false, null)]
            public GetPossibleAnswerAdvisorsResponse Response { get; set; }
        }

        private class GetPossibleAnswerAdvisorsResponse
        {
            internal const string EcClassName = "GetPosibleAnswerAdvisorsResp";

            /// <summary>
            /// This has no initializer, so it stays null unless the server fills it.
            /// </summary>
            public ICollection<GetPossibleAnswerAdvisors_ParticipantInfo> Participants { get; set; }
        }

        /// <summary>
        /// Unlike the other requests, this sends its key as the scalar AnswerId rather than through
        /// a related object, and declares no EcClassName constant.
        /// </summary>
        private class GetPossibleAnswerReviewersRequest : IOperationRequest
        {
            public Guid AnswerId { get; set; }

            [RelatedClass("GetPossibleAnswerReviewers_Resp", "GetPossibleAnswerReviewersResp", Direction.Incoming, false, null)]
            public GetPossibleAnswerReviewersResponse Response { get; set; }
        }

        public sealed class GetPossibleAnswerReviewersResponse
        {
            /// <summary>
            /// This starts as an empty list, so a response built in code never has null Reviewers.
            /// A deserialized one may still replace it.
            /// </summary>
            public ICollection<ProjectParticipantInfo> Reviewers { get; set; } = new List<ProjectParticipantInfo>();

            public sealed class ProjectParticipantInfo
            {
                public Guid ProjectParticipantId { get; set; }

                public string PersonName { get; set; }

                public string PersonSurname { get; set; }

                public string PersonEmail { get; set; }

                public string PersonRoleTitle { get; set; }

                public bool CanActAsReviewer { get; set; }
            }
        }

        /// <summary>
        /// This wraps the client captured at construction and sends one reviewers request per call.
        /// It keeps no other state between calls.
        /// </summary>
        public sealed class GetPossibleAnswerReviewersOperationClass : IGetPossibleAnswerReviewersOperationClass
        {
            private readonly Client m_client;

            /// <summary>
            /// The constructor is internal, so only code in this assembly can create the class and
            /// give it a client.
            /// </summary>
            internal GetPossibleAnswerReviewersOperationClass(Client client) => m_client = client;

            /// <summary>
            /// This sends only AnswerId and asks for Response plus its Reviewers navigation, then
            /// returns that collection as-is. It reads Response without a null check, so a reply
            /// lacking it throws NullReferenceException.
            /// </summary>
            public ICollection<GetPossibleAnswerReviewersResponse.ProjectParticipantInfo> Execute(string repositoryId, Guid answerId, string authenticationToken = null) => 
                m_client.Create(new GetPossibleAnswerReviewersRequest
                {
                    AnswerId = answerId
                }, x => new 
                { 
                    AnswerId = x.AnswerId 
                }, x => new
                {
                    x.Response,
                    x.Response.Reviewers
                }, repositoryId, authenticationToken, true).Response
                    .Reviewers;

            /// <summary>
            /// This mirrors Execute through the asynchronous extension. ConfigureAwait(false) lets
            /// the continuation that reads Response.Reviewers run without the caller's
            /// synchronization context.
            /// </summary>
            public async Task<ICollection<GetPossibleAnswerReviewersResponse.ProjectParticipantInfo>> ExecuteAsync(string repositoryId, Guid answerId, string authenticationToken = null, CancellationToken cancellationToken = default) => 
                (await AsynchronousClientExtensions.AsyncOperationExecuteAsync(m_client, repositoryId, new GetPossibleAnswerReviewersRequest
                {
                    AnswerId = answerId
                }, x => new 
                { 
                    AnswerId = x.AnswerId 
                }, x => new
                {
                    x.Response,
                    x.Response.Reviewers
                }, authenticationToken, null, cancellationToken).ConfigureAwait(false)).Response
                    .Reviewers;
        }
        
        private sealed class GetPossibleIncomingPackageRecipientsDelegatesRequest : IOperationRequest
        {
            internal const string EcClassName = "GetPosibleIncomingPackageRecipientsDelegates";

            [RelatedClass("GetPosibleIncomingPackageRecipientsDelegates_IPRecip", "IPRecip", Direction.Incoming, false, null)]
            public IncomingPackageRecipient IncomingPackageRecipient { get; set; }

            [RelatedClass("GetPosibleIncomingPackageRecipientsDelegates_Resp", "GetPosibleIncomingPackageRecipientsDelegatesResp", Direction.Incoming, false, null)]
            public GetPossibleIncomingPackageRecipientsDelegatesResponse Response { get; set; }
        }

        private sealed class GetPossibleIncomingPackageRecipientsDelegatesResponse
        {
            public const string EcClassName = "GetPosibleIncomingPackageRecipientsDelegatesResp";

            /// <summary>
            /// This has no initializer. Cast calls Select on it, so a null here makes Select throw
            /// ArgumentNullException.
            /// </summary>
            public ICollection<ParticipantInfo> Participants { get; set; }

            public sealed class ParticipantInfo
            {
                public Guid ProjectParticipantId { get; set; }

                public string PersonName { get; set; }

                public string PersonSurname { get; set; }

                public string PersonEmail { get; set; }

                public string PersonRoleTitle { get; set; }

                public bool CanActAsDelegate { get; set; }
            }
        }

        public sealed partial class GetPossibleIncomingPackageRecipientsDelegatesOperationClass : IGetPossibleIncomingPackageRecipientsDelegatesOperationClass
        {
            /// <summary>
            /// The client is shared by all four public overloads through the two private helpers.
            /// </summary>
            private readonly Client m_client;

            internal GetPossibleIncomingPackageRecipientsDelegatesOperationClass(Client client) => m_client = client;

            /// <summary>
            /// The Guid is wrapped in a new IncomingPackageRecipient that carries only the Id, so
            /// it matches the object overload.
            /// </summary>
            public OperationOutput Execute(string repositoryId, Guid incomingPackageRecipientId, string authenticationToken = null) => 
                Cast(Execute(repositoryId, new GetPossibleIncomingPackageRecipientsDelegatesRequest
                {
                    IncomingPackageRecipient = new IncomingPackageRecipient
                    {
                        Id = incomingPackageRecipientId
                    }
                }, authenticationToken));

            /// <summary>
            /// Only Id is copied into a fresh recipient, so any other state on the passed object is
            /// never sent. A null recipient throws NullReferenceException at .Id.
            /// </summary>
            public OperationOutput Execute(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, string authenticationToken = null) => 
                Cast(Execute(repositoryId, new GetPossibleIncomingPackageRecipientsDelegatesRequest
                {
                    IncomingPackageRecipient = new IncomingPackageRecipient
                    {
                        Id = incomingPackageRecipient.Id
                    }
                }, authenticationToken));

            /// <summary>
            /// This is the async form of the Guid overload and follows the same wrap, send and Cast
            /// path.
            /// </summary>
            public async Task<OperationOutput> ExecuteAsync(string repositoryId, Guid incomingPackageRecipientId, string authenticationToken = null, CancellationToken cancellationToken = default) => 
                Cast(await ExecuteAsync(repositoryId, new GetPossibleIncomingPackageRecipientsDelegatesRequest
                {
                    IncomingPackageRecipient = new IncomingPackageRecipient
                    {
                        Id = incomingPackageRecipientId
                    }
                }, authenticationToken, cancellationToken).ConfigureAwait(false));

            /// <summary>
            /// This is the async form of the object overload, and it also copies only Id.
            /// </summary>
            public async Task<OperationOutput> ExecuteAsync(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, string authenticationToken = null, CancellationToken cancellationToken = default) =>
                Cast(await ExecuteAsync(repositoryId, new GetPossibleIncomingPackageRecipientsDelegatesRequest
                {
                    IncomingPackageRecipient = new IncomingPackageRecipient
                    {
                        Id = incomingPackageRecipient.Id
                    }
                }, authenticationToken, cancellationToken).ConfigureAwait(false));

            /// <summary>
            /// The send projection nests an anonymous object holding only Id. The read projection
            /// requests Response and Response.Participants so both come back populated.
            /// </summary>
            private GetPossibleIncomingPackageRecipientsDelegatesResponse Execute(string repositoryId, GetPossibleIncomingPackageRecipientsDelegatesRequest request, string authenticationToken) => 
                m_client.Create(request, x => new
                {
                    IncomingPackageRecipient = new
                    {
                        Id = x.IncomingPackageRecipient.Id
                    }
                }, x => new
                {
                    x.Response,
                    x.Response.Participants
                }, repositoryId, authenticationToken, true).Response;

            /// <summary>
            /// The async helper uses the same projections as the synchronous helper, so both paths
            /// send and receive identical fields.
            /// </summary>
            private async Task<GetPossibleIncomingPackageRecipientsDelegatesResponse> ExecuteAsync(string repositoryId, GetPossibleIncomingPackageRecipientsDelegatesRequest request, string authenticationToken, CancellationToken cancellationToken) => 
                (await AsynchronousClientExtensions.AsyncOperationExecuteAsync(m_client, repositoryId, request, x => new
                {
                    IncomingPackageRecipient = new
                    {
                        Id = x.IncomingPackageRecipient.Id
                    }
                }, x => new
                {
                    x.Response,
                    x.Response.Participants
                }, authenticationToken, null, cancellationToken).ConfigureAwait(false)).Response;

            /// <summary>
            /// Each participant is copied field by field into the public ParticipantInfo, and
            /// ToArray runs the query at once. The returned output therefore holds a detached array
            /// rather than a lazy view over the response.
            /// </summary>
            private static OperationOutput Cast(GetPossibleIncomingPackageRecipientsDelegatesResponse input) => new OperationOutput
            {
                Participants = input.Participants.Select(x => new OperationOutput.ParticipantInfo
                {
                    CanActAsDelegate = x.CanActAsDelegate,
                    PersonEmail = x.PersonEmail,
                    PersonName = x.PersonName,
                    PersonRoleTitle = x.PersonRoleTitle,
                    PersonSurname = x.PersonSurname,
                    ProjectParticipantId = x.ProjectParticipantId
                }).ToArray()
            };

            public sealed class OperationOutput
            {
                /// <summary>
                /// The internal constructor keeps code outside the assembly from creating outputs.
                /// Instances come from Cast.
                /// </summary>
                internal OperationOutput() { }

                /// <summary>
                /// This is exposed as IEnumerable, but Cast always assigns an array, so enumerating
                /// it more than once is fine.
                /// </summary>
                public IEnumerable<ParticipantInfo> Participants { get; set; }

                public sealed class ParticipantInfo
                {
                    /// <summary>
                    /// Rows, like their container, can only be built inside the assembly.
                    /// </summary>
                    internal ParticipantInfo() { }

                    public Guid ProjectParticipantId { get; set; }

                    public string PersonName { get; set; }

                    public string PersonSurname { get; set; }

                    public string PersonEmail { get; set; }

                    public string PersonRoleTitle { get; set; }

                    public bool CanActAsDelegate { get; set; }
                }
            }
        }
    }
}
