/*
 * Holds a username, a password and an integer token lifetime whose unit this type does not fix.
 */
namespace SupplyChain.Authentication.Options {
    public class ImsTokenProviderOptions {
        public string Username { get; set; }
        public string Password { get; set; }
        public int TokenLifetime { get; set; }
    }
}
