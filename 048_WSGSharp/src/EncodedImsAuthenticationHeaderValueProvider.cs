using System;
using System.Text;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    ///     An implementation of the <see cref="ImsAuthenticationHeaderValueProvider" /> class that returns token string
    ///     encoded in base64 (useful when implementing ITwin WSG authentication).
    /// </summary>
    /// <seealso cref="ImsAuthenticationHeaderValueProvider" />
    public class EncodedImsAuthenticationHeaderValueProvider : ImsAuthenticationHeaderValueProvider
    {
        /// <summary>
        ///     Initializes a new instance of the <see cref="EncodedImsAuthenticationHeaderValueProvider" /> class.
        /// </summary>
        /// <param name="imsUri">The IMS uri.</param>
        /// <param name="username">The username.</param>
        /// <param name="password">The password.</param>
        /// <param name="appliesToUri">The applies to uri.</param>
        public EncodedImsAuthenticationHeaderValueProvider(Uri imsUri, string username, string password, Uri appliesToUri)
            : base(imsUri, username, password, appliesToUri)
        {
        }

        /// <summary>
        /// Asynchronously gets the security token.
        /// </summary>
        /// <returns>
        /// A <see cref="Task{TResult}" /> whose result will be the <see cref="ImsAuthenticationHeaderValueProvider.GetSecurityTokenOut" />.
        /// </returns>
        protected override async Task<GetSecurityTokenOut> GetSecurityTokenAsync()
        {
            GetSecurityTokenOut result = await base.GetSecurityTokenAsync()
                                                   .ConfigureAwait(false);

            result.TokenString = Convert.ToBase64String(Encoding.UTF8.GetBytes(result.TokenString));

            return result;
        }
    }
}
