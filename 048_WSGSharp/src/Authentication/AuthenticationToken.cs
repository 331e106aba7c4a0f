using System;
using System.IdentityModel.Tokens;
using System.Text;
using WSGSharp.Helper;

namespace WSGSharp.Authentication
{
    /// <summary>
    /// An IMS security token (SAML) in the form WSG takes it.
    /// </summary>
    public class AuthenticationToken : IAuthenticationToken
    {
        public AuthenticationToken(SecurityToken securityToken)
        {
            SecurityToken = securityToken;
            Base64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(SecurityTokenSerializer.Serialize(securityToken)));
        }

        public SecurityToken SecurityToken { get; }

        public string Base64 { get; }

        public DateTime ValidTo => SecurityToken.ValidTo;
    }
}
