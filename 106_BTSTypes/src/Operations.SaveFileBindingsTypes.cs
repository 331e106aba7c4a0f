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
        /// Class SaveFileBindingsRequest.
        /// Represents a request to save a set of binding for a specific file.
        /// <remarks>
        /// Currently, applicbale only for the file on the base of which CP was built.
        /// </remarks>
        /// </summary>
        public class SaveFileBindingsRequest : IOperationRequest
        {
            /// <summary>
            /// The ec class name
            /// </summary>
            internal const string EcClassName = "SaveBFs";

            /// <summary>
            /// Initializes a new instance of the <see cref="SaveFileBindingsRequest"/> class.
            /// </summary>
            public SaveFileBindingsRequest()
            {
                CreateRequests = new List<CreateDto>();
                UpdateRequests = new List<UpdateDto>();
                DeleteRequests = new List<DeleteDto>();
            }

            /// <summary>
            /// Adds the create request.
            /// </summary>
            /// <param name="fileId">The file identifier.</param>
            /// <param name="bindingUrl">The binding URL.</param>
            /// <param name="bindingType">Type of the binding.</param>
            /// <param name="isSource">if set to <c>true</c> [is source].</param>
            /// <param name="revision">The revision.</param>
            public void AddCreateRequest(Guid fileId, string bindingUrl, BRIRIBEX.Model.Enum.FileSourceType bindingType, bool isSource, int revision)
            {
                CreateRequests.Add(new CreateDto { FileId = fileId, BindingUrl = bindingUrl, BindingType = bindingType, IsSource = isSource, Revision = revision });
            }

            /// <summary>
            /// Adds the update request.
            /// </summary>
            /// <param name="bindingId">The identifier.</param>
            /// <param name="bindingUrl">The binding URL.</param>
            /// <param name="revision">The revision.</param>
            public void AddUpdateRequest(Guid bindingId, string bindingUrl, int? revision)
            {
                UpdateRequests.Add(new UpdateDto { Id = bindingId, BindingUrl = bindingUrl, Revision = revision });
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
            /// Gets or sets the create requests. Binding to the create.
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
            /// <remarks>Null if not executed.</remarks>
            [RelatedClass("SaveBFs_Resp", "SaveBFsResp", Direction.Forward, false, null)]
            public SaveFileBindingsResponse Response { get; set; }

            /// <summary>
            /// Class CreateDto.
            /// </summary>
            public class CreateDto
            {
                /// <summary>
                /// Gets or sets the file identifier.
                /// </summary>
                /// <value>The file identifier.</value>
                public Guid FileId { get; set; }

                /// <summary>
                /// Gets or sets the binding URL.
                /// </summary>
                /// <value>The binding URL.</value>
                public string BindingUrl { get; set; }

                /// <summary>
                /// Gets or sets the type of the binding.
                /// </summary>
                /// <value>The type of the binding.</value>
                public BRIRIBEX.Model.Enum.FileSourceType BindingType { get; set; }

                /// <summary>
                /// Gets or sets a value indicating whether this instance is source.
                /// </summary>
                /// <value><c>true</c> if this instance is source; otherwise, <c>false</c>.</value>
                public bool? IsSource { get; set; }

                public int? Revision { get; set; }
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
                /// Gets or sets the binding URL.
                /// </summary>
                /// <value>The binding URL.</value>
                public string BindingUrl { get; set; }

                public int? Revision { get; set; }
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
        /// Represents an response to a save file binding request.
        /// </summary>
        public class SaveFileBindingsResponse
        {
            /// <summary>
            /// The ec class name
            /// </summary>
            internal const string EcClassName = "SaveBFsResp";

            /// <summary>
            /// Initializes a new instance of the <see cref="SaveFileBindingsResponse"/> class.
            /// </summary>
            public SaveFileBindingsResponse()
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
                public SaveFileBindingsRequest.CreateDto Request { get; set; }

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
                public SaveFileBindingsRequest.UpdateDto Request { get; set; }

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
                public SaveFileBindingsRequest.DeleteDto Request { get; set; }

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
        }
    }
}
