using System;
using System.Collections.Generic;
using WSGSharp;

namespace BTSTypes
{
    // ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
		/// <summary>
		/// Class SaveResponsesOperationRequest.
		/// Represents a request to save a set of response changes on an incoming package.
		/// </summary>
		private class SaveResponsesOperationRequest : IOperationRequest
	    {
		    /// <summary>
		    /// Gets or sets the incoming package.
		    /// </summary>
		    /// <value>The incoming package.</value>
		    [RelatedClass("SaveResponses_IP", "IP", Direction.Forward, false, null)]
		    public IncomingPackage IncomingPackage { get; set; }

		    /// <summary>
		    /// Gets or sets the response(s) being modified.
		    /// </summary>
		    /// <value>The response identifiers and its attachment/value.</value>
		    public ICollection<ResponseChangeSet> ModifiedResponses { get; set; }

		    /// <summary>
		    /// Gets or sets the attachments added per response.
		    /// </summary>
		    /// <value>The response identifiers and its new attachment.</value>
		    public ICollection<ResponseChangeSet> AddedAttachments { get; set; }

		    /// <summary>
		    /// Gets or sets the removed attachments per response.
		    /// </summary>
		    /// <value>The response identifiers and its previous attachment.</value>
		    public ICollection<ResponseChangeSet> RemovedAttachments { get; set; }

            /// <summary>
            /// Gets or sets the forwarded responses.
            /// </summary>
            /// <value>The forwarded responses.</value>
            public ICollection<ForwardedResponseCommitment> ForwardedResponses { get; set; } = new List<ForwardedResponseCommitment>();

		    /// <summary>
		    /// Gets or sets the response.
		    /// </summary>
		    /// <value>The response.</value>
		    [RelatedClass("SaveResponses_Resp", "SaveResponsesResp", Direction.Forward, false, null)]
		    public SaveResponsesOperationResponse Response { get; set; }
	    }

		/// <summary>
		/// Class ResponseChangeSet.
		/// Represents a change to a response.
		/// </summary>
		public class ResponseChangeSet
		{
			/// <summary>
			/// Gets or sets the identifier.
			/// </summary>
			/// <value>The identifier.</value>
			public Guid Id { get; set; }
			/// <summary>
			/// Gets or sets the attachment.
			/// </summary>
			/// <value>The attachment.</value>
			public Guid Attachment { get; set; }
			/// <summary>
			/// Gets or sets the response type id.
			/// </summary>
			/// <value>The response type id.</value>
			public Guid ResponseTypeId { get; set; }
			/// <summary>
			/// Gets or sets the response comment.
			/// </summary>
			/// <value>The response comment.</value>
			public string Comment { get; set; }
		}

        /// <summary>
        /// Class ForwardedResponseCommitment.
        /// </summary>
        public sealed class ForwardedResponseCommitment
        {
            /// <summary>
            /// Gets or sets the forwarded package id.
            /// </summary>
            /// <value>The forwarded package id.</value>
            public Guid ForwardedPackageId { get; set; }

            /// <summary>
            /// Gets or sets the copied responses.
            /// </summary>
            /// <value>The copied responses.</value>
            /// <remarks>The incoming package item ids of the package id identified in ForwardedPackageId.</remarks>
            public ICollection<CopiedResponse> CopiedResponses { get; set; }
        }
        
        /// <summary>
        /// Class CopiedResponse.
        /// </summary>
        public sealed class CopiedResponse
        {
            /// <summary>
            /// Gets or sets the identifier.
            /// </summary>
            /// <value>The identifier.</value>
            public Guid Id { get; set; }

            /// <summary>
            /// Gets or sets the copy date.
            /// </summary>
            /// <value>The copy date.</value>
            public DateTime CopyDate { get; set; }
        }

		/// <summary>
		/// Represents a response to an incoming package item response save operation.
		/// </summary>
		private class SaveResponsesOperationResponse
		{
		}
    }
}
