using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
	// ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Class SendQuestionAnswerOperation.
        /// Represents the "Send Question Answer" operation.
        /// </summary>
        private class SendQuestionAnswerOperation : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the incoming question recipient answer that is being sent.
            /// </summary>
            /// <value>The recipient answer.</value>
            [RelatedClass("SendQuestionAnswer_IncRFIQstnRcpntAnswr", "IncRFIQstnRcpntAnswr", Direction.Forward, false, null)]
            public IncomingRfiQuestionRecipientAnswer IncomingRFIQuestionRecipientAnswer { get; set; }
        }
    }
}
