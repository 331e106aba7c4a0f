using System;
using System.Linq.Expressions;
using WSGSharp;



namespace BTSTypes
{
    // ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Class SendForReviewOperation.
        /// Represents the "Send for Review" operation.
        /// </summary>
        private class SendForReviewOperation : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the package id.
            /// </summary>
            /// <value>The package id.</value>
            public Guid PackageId { get; set; }

            /// <summary>
            /// Gets or sets the project participant id.
            /// </summary>
            /// <value>The project participant id.</value>
            public Guid ProjectParticipantId { get; set; }

            /// <summary>
            /// Gets or sets the comment.
            /// </summary>
            /// <value>The comment.</value>
            public string Comment { get; set; }
        }
    }
}
