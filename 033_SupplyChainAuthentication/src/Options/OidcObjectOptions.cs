/*
 * Holds a client id and secret; the id also forms part of the client-credentials cache keys.
 */
namespace SupplyChain.Authentication.Options {
    public class OidcObjectOptions {
        public string Id { get; set; }
        public string Secret { get; set; }
    }
}
