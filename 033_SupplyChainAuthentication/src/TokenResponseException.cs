/*
 * Thrown by the token providers when a token endpoint reports an error, carrying its message and
 * inner exception.
 */
using System;

namespace SupplyChain.Authentication
{
    public class TokenResponseException : Exception
    {
        public TokenResponseException()
        {
        }

        public TokenResponseException(string message) : base(message)
        {
        }

        public TokenResponseException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
