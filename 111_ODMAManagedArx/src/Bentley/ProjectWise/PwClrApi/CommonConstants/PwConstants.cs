/*
 * Holds registry key paths for the ProjectWise install tree and its per-product subkeys, relative
 * to a hive that callers choose. Every value is a verbatim string, so each backslash is a literal
 * separator that can be passed straight to a registry API.
 */
namespace Bentley.ProjectWise.PwClrApi.CommonConstants
{
    /// <summary>
    /// With no access modifier the class is internal to its assembly. Its const strings are
    /// compiled into each use site, so a changed value only takes effect once the code that uses it
    /// is rebuilt.
    /// </summary>
    static class PwConstants
    {
        public const string AAREG_KEY_PROJECTWISE_PATH				= @"SOFTWARE\Bentley\ProjectWise";
        /// <summary>
        /// Holds the same path as the key above and as the products base key below, so any of the
        /// three opens the same registry key.
        /// </summary>
        public const string AAREG_KEY_PROJECTWISE					= @"SOFTWARE\Bentley\ProjectWise";
        public const string AAREG_KEY_NETWORK_CONFIG				= @"SOFTWARE\Bentley\ProjectWise\NetworkConfig";
        public const string AAREG_KEY_CUSTOM_MODULES				= @"SOFTWARE\Bentley\ProjectWise\CustomModules";
        public const string AAREG_KEY_INTEGRATIONS					= @"SOFTWARE\Bentley\ProjectWise\Integrations";
        public const string AAREG_KEY_PROJECTWISE_PRODUCTS_BASE     = @"SOFTWARE\Bentley\ProjectWise";
        public const string AAREG_KEY_LOCALIZATION                  = @"SOFTWARE\Bentley\ProjectWise\Localization";
        /// <summary>
        /// Languages is a child of the Localization key on the line above, so it sits one level
        /// deeper than the other keys here.
        /// </summary>
        public const string AAREG_KEY_LANGUAGES                     = @"SOFTWARE\Bentley\ProjectWise\Localization\Languages";
        /// <summary>
        /// Each per-product key from here on is one subkey below the shared ProjectWise root and is
        /// named after its product.
        /// </summary>
        public const string AAREG_KEY_CORE                  = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Core";
        public const string AAREG_KEY_WINCLIENT             = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Explorer";
        public const string AAREG_KEY_ADMIN                 = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Administrator";
        public const string AAREG_KEY_INTEGR                = @"SOFTWARE\Bentley\ProjectWise\ProjectWise iDesktop Integration";
        public const string AAREG_KEY_SERVER                = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Server";
        public const string AAREG_KEY_SHARED                = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Shared Components";

        public const string AAREG_KEY_PROJECTWISE_INTEGRATION_SERVER    = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Integration Server";
        public const string AAREG_KEY_SPATIAL_ADMINISTRATOR             = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Spatial Administrator";
        public const string AAREG_KEY_PREREQUISITE_RUNTIMES             = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Prerequisite Runtimes";
        public const string AAREG_KEY_USER_SYNCHRONIZATION_SERVICE      = @"SOFTWARE\Bentley\ProjectWise\ProjectWise User Synchronization Service";
        public const string AAREG_KEY_EXPLORER_SPATIAL_EXTENSION        = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Explorer Spatial Extension";
        public const string AAREG_KEY_PROJECTWISE_GATEWAY_SERVICE       = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Gateway Service";
        public const string AAREG_KEY_PROJECTWISE_CACHING_SERVER        = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Caching Server";
        public const string AAREG_KEY_PROJECTWISE_DEPENDENCY_SERVICE    = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Dependency Service";
        public const string AAREG_KEY_PROJECTWISE_DB_CHECK              = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Database Check Tool";
        /// <summary>
        /// Unlike its neighbours, this key sits directly under Bentley as a sibling of the
        /// ProjectWise root, not beneath it.
        /// </summary>
        public const string AAREG_KEY_PROJECTWISE_INTERPLOT             = @"SOFTWARE\Bentley\ProjectWise InterPlot";
        public const string AAREG_KEY_WEB_SERVICE_GATEWAY_PLUGIN        = @"SOFTWARE\Bentley\ProjectWise\ProjectWise WebServiceGateway plugin";
    }
}
