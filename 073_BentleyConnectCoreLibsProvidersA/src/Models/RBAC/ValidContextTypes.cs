namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// The valid context types.
    /// </summary>
    public enum ValidContextTypes
    {
        /// <summary>
        /// The project.
        /// </summary>
        Project,

        /// <summary>
        /// The asset.
        /// </summary>
        Asset,

        /// <summary>
        /// The organization.
        /// </summary>
        Organization,

        /// <summary>
        /// The object.
        /// </summary>
        Object
    }
}
