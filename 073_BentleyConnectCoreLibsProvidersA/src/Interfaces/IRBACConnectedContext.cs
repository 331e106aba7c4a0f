namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces
{
    /// <summary>
    /// Generic RBAC Connected Context.
    /// </summary>
    public interface IRBACConnectedContext
    {
        /// <summary>
        /// Gets or sets the connected context type.
        /// </summary>
        string Type { get; set; }
    }
}
