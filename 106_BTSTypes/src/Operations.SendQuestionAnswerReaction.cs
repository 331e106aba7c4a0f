using System;
using System.Linq.Expressions;
using WSGSharp;



namespace BTSTypes
{
    // ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Class SendQuestionAnswerReactionOperation.
        /// Represents a reaction to an answer that was sent.
        /// </summary>
        private class SendQuestionAnswerReactionOperation : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the outgoing question answer.
            /// </summary>
            /// <value>The outgoing question answer.</value>
            [RelatedClass("SendQuestionAnswerReaction_OutRFIQstnAnswr", "OutRFIQstnAnswr", Direction.Forward, false, null)]
            public OutgoingRFIQuestionAnswer OutgoingRFIQuestionAnswer { get; set; }

            /// <summary>
            /// Gets or sets the type of the accept/reject action.
            /// </summary>
            /// <value>Accept or Reject.</value>
            public BRIRIBEX.Model.Enum.PackageQuestionAnswerReactionType ReactionType { get; set; }

            /// <summary>
            /// Gets or sets the reaction's text.
            /// </summary>
            /// <value>The reaction text.</value>
            public string ReactionText { get; set; }
        }

        /// <summary>
		/// Class SendQuestionAnswerReactionV2Operation.
		/// Represents a reaction to an answer that was sent. Special handling if the reaction is to reject, including instructing the answerer of a new deadline to answer the question.
		/// </summary>
		private class SendQuestionAnswerReactionV2Operation : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the outgoing question answer.
            /// </summary>
            /// <value>The outgoing question answer.</value>
            [RelatedClass("SendQuestionAnswerReactionV2_OutRFIQstnAnswr", "OutRFIQstnAnswr", Direction.Forward, false, null)]
            public OutgoingRFIQuestionAnswer OutgoingRFIQuestionAnswer { get; set; }

            /// <summary>
            /// Gets or sets the type of the accept/reject action.
            /// </summary>
            /// <value>Accept or Reject.</value>
            public BRIRIBEX.Model.Enum.PackageQuestionAnswerReactionType ReactionType { get; set; }

            /// <summary>
            /// Gets or sets the reaction's text.
            /// </summary>
            /// <value>The reaction text.</value>
            public string ReactionText { get; set; }

            public DateTime? NewResponseDueDate { get; set; }
        }
    }
}
