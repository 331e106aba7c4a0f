/*
 * Adds an assertion and a scope to the library's base token request fields.
 */
using IdentityModel.Client;

namespace SupplyChain.Authentication.Messages {
    public class AssertionRequest : TokenRequest {
        public string Assertion { get; set; }
        public string Scope { get; set; }
    }
}
