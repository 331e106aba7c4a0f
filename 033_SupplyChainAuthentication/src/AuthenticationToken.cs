using System;

namespace SupplyChain.Authentication
{
    /// <summary>
    /// Represents a token to add as a bearer header in order to authenticate.
    /// </summary>
    public class AuthenticationToken
    {
        /// <summary>
        /// Gets the token.
        /// </summary>
        public string TokenValue { get; }

        /// <summary>
        /// Gets the moment after which this specific token expires.
        /// </summary>
        public DateTime ValidUntil { get; }

        /// <summary>
        /// Initializes a new instance of the <see cref="AuthenticationToken"/> class.
        /// </summary>
        public AuthenticationToken(string tokenValue, DateTime validUntil)
        {
            TokenValue = tokenValue;
            ValidUntil = validUntil;
        }
    }
}
