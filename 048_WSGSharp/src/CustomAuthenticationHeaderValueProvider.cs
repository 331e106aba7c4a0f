using System;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    ///     An implementation of the <see cref="IAuthenticationHeaderValueProvider" /> that uses custom function to generate client credentials.
    /// </summary>
    /// <seealso cref="IAuthenticationHeaderValueProvider" />
    public class CustomAuthenticationHeaderValueProvider : AuthenticationHeaderValueProviderBase, IAuthenticationHeaderValueProvider
    {
        private readonly Func<Task<AuthenticationHeaderValue>> m_getAuthenticationHeaderValueAsyncFunc;

        /// <summary>
        ///     Initializes a new instance of the <see cref="CustomAuthenticationHeaderValueProvider" /> class.
        /// </summary>
        /// <param name="getAuthenticationHeaderValueAsyncFunc">The get authentication header value asynchronous function.</param>
        public CustomAuthenticationHeaderValueProvider(Func<Task<AuthenticationHeaderValue>> getAuthenticationHeaderValueAsyncFunc)
        {
            m_getAuthenticationHeaderValueAsyncFunc = getAuthenticationHeaderValueAsyncFunc;
        }

        /// <summary>
        ///     Asynchronously retrieves the authentication header value.
        /// </summary>
        /// <returns>
        ///     A <see cref="Task{TResult}" /> whose result will be the retrieved <see cref="AuthenticationHeaderValue" />.
        /// </returns>
        public override Task<AuthenticationHeaderValue> GetAuthenticationHeaderValueAsync()
        {
            return m_getAuthenticationHeaderValueAsyncFunc();
        }
    }
}
