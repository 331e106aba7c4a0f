using System.Threading;
using System.Threading.Tasks;
using SupplyChain.Authentication.TokenProviders;

namespace WSGSharp.Authentication
{
    /// <summary>
    /// The token of the user signed in to the desktop client, the input of OIDC token delegation.
    /// The client hands it in through <see cref="Token.TokenDelegate"/>.
    /// </summary>
    public class OidcUserTokenProvider : IUserTokenProvider
    {
        public Task<string> GetTokenAsync(CancellationToken cancellationToken)
        {
            return Task.FromResult(WSGSharp.Token.CurrentUserToken(false));
        }
    }
}
