/*
 * Holds fixed OpenID Connect sign-in settings: client id, requested scopes, and a localhost
 * redirect address built from a port and path.
 */
namespace Bentley.Deliverables.Login
{
    public static class OIDCLoginDetails
    {
        public static string ClientId => "<client-id>";
        public static string Scope => "openid email offline_access projectwise-deliverables-management-service project-insights";
        public static int RedirectPort => 32560;
        public static string RedirectPath => "oidc-signin/";
        public static string RedirectUri => $"http://localhost:{RedirectPort}/{RedirectPath}";
    }
}
