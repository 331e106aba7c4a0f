/*
 * Declares a serializable exception type with the four usual constructors (none, message, message
 * with inner exception, and protected serialization), each passing straight to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Exception class for representing syn DocumentSnap exception
    /// </summary>
    [Serializable]
    public class InvalidSyncSnapshotException : Exception
    {
        public InvalidSyncSnapshotException() { }
        public InvalidSyncSnapshotException(string message) : base(message) { }
        public InvalidSyncSnapshotException(string message, Exception innerException) : base(message, innerException) { }
        protected InvalidSyncSnapshotException(SerializationInfo info, StreamingContext context) : base(info, context) { }
    }
}
