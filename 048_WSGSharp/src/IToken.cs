using System;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    /// Security token used to access the WSG server.
    /// </summary>
    public interface IToken
    {
        /// <summary>
        /// The token with its "Token" scheme, ready for the Authorization header.
        /// </summary>
        string Base64 { get; }

        /// <summary>
        /// The token without its scheme.
        /// </summary>
        string PlainBase64 { get; }

        Task<string> GetTokenBase64Async();

        Task<IAuthenticationToken> GetTokenAsync();

        /// <summary>
        /// The IMS server and the credentials from which a token is requested.
        /// </summary>
        Uri ImsAddress { set; }

        string Username { set; }

        string Password { set; }
    }
}
