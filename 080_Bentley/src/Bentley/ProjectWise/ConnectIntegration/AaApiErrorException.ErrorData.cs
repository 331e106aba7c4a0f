using System;

namespace Bentley.ProjectWise.ConnectIntegration
{
    partial class AaApiErrorException
    {
        public AaApiErrorException(int errorId, string message, string detail) : base(message)
        {
            ErrorId = errorId;
            Detail = detail;
        }

        /// <summary>
        /// The DMS client's error id.
        /// </summary>
        public int ErrorId { get; private set; }

        /// <summary>
        /// The DMS client's error detail.
        /// </summary>
        public string Detail { get; private set; }
    }
}
