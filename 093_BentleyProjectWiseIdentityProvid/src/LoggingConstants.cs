/*
 * Holds the root prefix that LogUtils puts before every logging namespace it builds.
 */
namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class LoggingConstants
    {
        /// <summary>
        /// LogUtils also matches type names against this value, ignoring case.
        /// </summary>
        public const string DefaultNamespace = "pwise.security.sts";
    }
}
