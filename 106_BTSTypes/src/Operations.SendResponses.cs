using WSGSharp;

namespace BTSTypes
{
    // ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
		/// <summary>
		/// Represents a response to a send responses operation.
		/// </summary>
		private class SendResponsesOperationResponse
		{
			/// <summary>
			/// Gets or sets the responses.
			/// </summary>
			/// <value>The responses.</value>
			[RelatedClass("SendResponsesResp_IPItemResps", "IPItemResp", Direction.Forward, false, null)]
            public System.Collections.Generic.ICollection<IncomingPackageItemResponse> Responses { get; set; }
		}

        /// <summary>
        /// Class SendResponsesOperation.
        /// </summary>
        private class SendResponsesOperation : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the incoming package.
            /// </summary>
            /// <value>The incoming package.</value>
            [RelatedClass("SendResponses_IP", "IP", Direction.Forward, false, null)]
            public IncomingPackage IncomingPackage { get; set; }

            /// <summary>
            /// The package item responses.
            /// </summary>
            /// <value>The responses.</value>
            [RelatedClass("SendResponses_IPItemResps", "IPItemResp", Direction.Forward, false, null)]
            public System.Collections.Generic.ICollection<IncomingPackageItemResponse> Responses { get; set; }

            /// <summary>
            /// Gets or sets the response.
            /// </summary>
            /// <value>The response.</value>
            [RelatedClass("SendResponses_Resp", "SendResponsesResp", Direction.Forward, false, null)]
            public SendResponsesOperationResponse Response { get; set; }
        }
    }
}
