/*
 * Data contract holding a single serialized security token as a string.
 */
using System.Runtime.Serialization;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    [DataContract]
    public class TokenResponse
    {
        [DataMember]
        public string RequestedSecurityToken { get; set; }
    }
}
