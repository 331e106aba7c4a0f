namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin
{
    /// <summary>
    /// A connection set is a pair of data layer and one or two connections
    /// <see cref="IConnectionScope"/>.
    /// </summary>
    internal interface IConnectionSet : System.IDisposable
    {
        /// <summary>
        /// Gets the data layer instance for this connection set.
        /// </summary>
        /// <value>The data layer instance.</value>
        DataLayer.IPrivateDataLayer DataLayer { get; }

        /// <summary>
        /// Gets the first connection scope (always present).
        /// </summary>
        /// <value>The first connection.</value>
        DataLayer.Connection.IConnectionScope Tray1 { get; }

        /// <summary>
        /// Gets the second connection scope (if have been provided).
        /// </summary>
        /// <value>The second connection.</value>
        DataLayer.Connection.IConnectionScope Tray2 { get; }
    }
}
