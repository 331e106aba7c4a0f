/*
 * Compile-time string constants for backslash-separated registry key paths, each built by
 * appending onto the root constant AAREG_KEY_PROJECTWISE. Because they are const, the compiler
 * folds every concatenation into one literal, so declaration order does not matter. None carries a
 * hive prefix, so the code that opens a path decides which root hive it is under.
 */
namespace Bentley.ProjectWise.PwClrApi.CommonConstants
{
internal static class PwConstants
{
    /// <summary>
    /// Referring to a constant declared below is legal for const fields. This name and
    /// AAREG_KEY_PROJECTWISE_PRODUCTS_BASE both resolve to exactly the root path.
    /// </summary>
    public const string AAREG_KEY_PROJECTWISE_PATH = PwConstants.AAREG_KEY_PROJECTWISE;
    public const string AAREG_KEY_PROJECTWISE = @"SOFTWARE\Bentley\ProjectWise";
    public const string AAREG_KEY_NETWORK_CONFIG = PwConstants.AAREG_KEY_PROJECTWISE + @"\NetworkConfig";
    public const string AAREG_KEY_CUSTOM_MODULES = PwConstants.AAREG_KEY_PROJECTWISE + @"\CustomModules";
    public const string AAREG_KEY_INTEGRATIONS = PwConstants.AAREG_KEY_PROJECTWISE + @"\Integrations";
    public const string AAREG_KEY_PROJECTWISE_PRODUCTS_BASE = PwConstants.AAREG_KEY_PROJECTWISE;
    public const string AAREG_KEY_LOCALIZATION = PwConstants.AAREG_KEY_PROJECTWISE + @"\Localization";
    /// <summary>
    /// Repeats the Localization segment instead of reusing AAREG_KEY_LOCALIZATION, and still
    /// resolves to its Languages subkey, SOFTWARE\Bentley\ProjectWise\Localization\Languages.
    /// </summary>
    public const string AAREG_KEY_LANGUAGES = PwConstants.AAREG_KEY_PROJECTWISE + @"\Localization\Languages";

    /// <summary>
    /// Each product key is a single subkey directly under the root, e.g.
    /// SOFTWARE\Bentley\ProjectWise\ProjectWise Core.
    /// </summary>
    public const string AAREG_KEY_CORE = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Core";
    public const string AAREG_KEY_WINCLIENT = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Explorer";
    public const string AAREG_KEY_ADMIN = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Administrator";
    public const string AAREG_KEY_INTEGR = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise iDesktop Integration";
    public const string AAREG_KEY_SERVER = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Server";
    public const string AAREG_KEY_SHARED = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Shared Components";
    public const string AAREG_KEY_PROJECTWISE_INTEGRATION_SERVER = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Integration Server";
    public const string AAREG_KEY_SPATIAL_ADMINISTRATOR = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Spatial Administrator";
    public const string AAREG_KEY_PREREQUISITE_RUNTIMES = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Prerequisite Runtimes";

    public const string AAREG_KEY_USER_SYNCHRONIZATION_SERVICE = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise User Synchronization Service";
    public const string AAREG_KEY_EXPLORER_SPATIAL_EXTENSION = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Explorer Spatial Extension";
    public const string AAREG_KEY_PROJECTWISE_GATEWAY_SERVICE = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Gateway Service";
    public const string AAREG_KEY_PROJECTWISE_CACHING_SERVER = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Caching Server";
    public const string AAREG_KEY_PROJECTWISE_DEPENDENCY_SERVICE = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Dependency Service";
    public const string AAREG_KEY_PROJECTWISE_DB_CHECK = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise Database Check Tool";
    /// <summary>
    /// Appends a space rather than a backslash, so this resolves to the sibling key
    /// SOFTWARE\Bentley\ProjectWise InterPlot, not a subkey of the root.
    /// </summary>
    public const string AAREG_KEY_PROJECTWISE_INTERPLOT = PwConstants.AAREG_KEY_PROJECTWISE + @" InterPlot";
    public const string AAREG_KEY_WEB_SERVICE_GATEWAY_PLUGIN = PwConstants.AAREG_KEY_PROJECTWISE + @"\ProjectWise WebServiceGateway plugin";
}
}
