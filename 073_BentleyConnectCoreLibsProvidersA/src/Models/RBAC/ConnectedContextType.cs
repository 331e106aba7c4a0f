namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RBAC
{
    /// <summary>
    /// The connected context type.
    /// </summary>
    public enum ConnectedContextType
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
        /// The team.
        /// </summary>
        Team
    }
}
