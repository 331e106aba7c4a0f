using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    ///     Provides callback interface to retrieve the client credentials in REST dataset provider.
    /// </summary>
    public interface IAuthenticationHeaderValueProvider
    {
        /// <summary>
        ///     Asynchronously retrieves the authentication header value.
        /// </summary>
        /// <returns>
        ///     A <see cref="Task{TResult}" /> whose result will be the retrieved <see cref="AuthenticationHeaderValue" />.
        /// </returns>
        Task<AuthenticationHeaderValue> GetAuthenticationHeaderValueAsync();
    }
}
