using System;
using System.Runtime.Serialization;

namespace Bentley.Deliverables.Gateway.Helpers
{
    [Serializable]
    public class InvalidSyncSnapshotException : Exception
    {
        public InvalidSyncSnapshotException()
        {
        }

        public InvalidSyncSnapshotException(string message)
            : base(message)
        {
        }

        public InvalidSyncSnapshotException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        // A constructor is needed for serialization when an
        // exception propagates from a remoting server to the client.
        protected InvalidSyncSnapshotException(SerializationInfo info,
            StreamingContext context) : base(info, context)
        {
        }
    }
}
