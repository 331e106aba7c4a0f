/*
 * Carries a token request: a relative endpoint address and fixed request and key type URIs as
 * defaults, plus credentials, target and lifetime.
 */
using System;

namespace SupplyChain.Authentication.Messages {
    public class ActiveStsRequest {
        /// <summary>
        /// Relative, so it has to be combined with a base address before use.
        /// </summary>
        public Uri Address { get; set; } = new Uri( "rest/ActiveSTSService/json/IssueEx", UriKind.Relative );
        public string RequestType { get; set; } = "http://schemas.microsoft.com/idfx/requesttype/issue";
        public string KeyType { get; set; } = "http://schemas.microsoft.com/idfx/keytype/symmetric";
        public string Username { get; set; }
        public string Password { get; set; }
        public Uri AppliesTo { get; set; }
        public int Lifetime { get; set; }
    }
}
