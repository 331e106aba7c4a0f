using System;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    ///     An implementation of the <see cref="IAuthenticationHeaderValueProvider" /> interface that uses bootstrap WSG token.
    /// </summary>
    /// <seealso cref="IAuthenticationHeaderValueProvider" />
    public class BootstrapTokenAuthenticationHeaderValueProvider : AuthenticationHeaderValueProviderBase, IAuthenticationHeaderValueProvider
    {
        private readonly AuthenticationHeaderValue m_authenticationHeaderValue;

        /// <summary>
        ///     Initializes a new instance of the <see cref="BootstrapTokenAuthenticationHeaderValueProvider" /> class.
        /// </summary>
        /// <param name="baseAddress">The base address.</param>
        public BootstrapTokenAuthenticationHeaderValueProvider(Uri baseAddress)
        {
            m_authenticationHeaderValue = new AuthenticationHeaderValue("Token", new Token(baseAddress).PlainBase64);
        }

        /// <summary>
        ///     Asynchronously retrieves the authentication header value.
        /// </summary>
        /// <returns>
        ///     A <see cref="Task{TResult}" /> whose result will be the retrieved <see cref="AuthenticationHeaderValue" />.
        /// </returns>
        public override Task<AuthenticationHeaderValue> GetAuthenticationHeaderValueAsync()
        {
            return Task.FromResult(m_authenticationHeaderValue);
        }
    }
}
