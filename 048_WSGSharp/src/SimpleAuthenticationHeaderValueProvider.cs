using System;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    ///     An basic implementation of the <see cref="IAuthenticationHeaderValueProvider" /> interface.
    /// </summary>
    /// <seealso cref="IAuthenticationHeaderValueProvider" />
    public class SimpleAuthenticationHeaderValueProvider : AuthenticationHeaderValueProviderBase, IAuthenticationHeaderValueProvider
    {
        private readonly AuthenticationHeaderValue m_authenticationHeaderValue;

        /// <summary>
        ///     Initializes a new instance of the <see cref="SimpleAuthenticationHeaderValueProvider" /> class.
        /// </summary>
        /// <param name="userName">Name of the user.</param>
        /// <param name="password">The password.</param>
        public SimpleAuthenticationHeaderValueProvider(string userName, string password)
        {
            m_authenticationHeaderValue =
                new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes($"{userName}:{password}")));
        }

        /// <summary>
        ///     Asynchronously returns the authentication header value.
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
