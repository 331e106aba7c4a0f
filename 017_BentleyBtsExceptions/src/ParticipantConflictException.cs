using System;

namespace Bentley.Bts.Exceptions
{
    /// <summary>
    /// Exception thrown when BTSAccessToken cannot be parsed because two participants have the same empowermentId.
    /// </summary>
    public class ParticipantConflictException : AccessTokenException
    {
        /// <summary>
        /// Constructor.
        /// </summary>
        public ParticipantConflictException(string message = "Two or more participants are in conflict.", Exception innerException = null, object obj = null)
            : base(message, innerException, obj)
        {
        }
    }
}
