/*
 * Plain data holder with public fields only and no behavior, so any field left unset keeps the CLR
 * default: null for the strings, the lists and the claims map, and false for fetchUserInfo and
 * validateAudience.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Linq;

namespace Bentley
{
    #region Authority options
    /// <summary>
    /// The data class parsed from buddi file containing the authority info
    /// </summary>
    internal class AuthorityOptions
    {
        public string clientRegisteredName;
        public string clientSecret;
        public string scope;
        public List<string> audience;
        public List<string> issuerUrl;
        public List<string> endpointUrl;
        public string imsSearchUrl;
        public bool fetchUserInfo;
        /// <summary>
        /// Each key maps to a list of strings; nothing here limits the keys, and an empty or null
        /// list is allowed.
        /// </summary>
        public Dictionary<string, List<string>> claimsMap;
        public List<string> clientIdClaim;
        public List<string> scopeClaim;
        public List<string> clientNameClaim;
        public List<string> clientIdScope;
        public bool validateAudience;
    }  
    #endregion
}
