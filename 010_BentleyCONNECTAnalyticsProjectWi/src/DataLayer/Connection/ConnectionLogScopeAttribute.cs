namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    using System;

    /// <summary>
    /// Marks a data-access method whose connection use is logged as one scope (see <see cref="ConnectionLoggingExtensions"/>).
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = false)]
    public sealed class ConnectionLogScopeAttribute : Attribute
    {
        /// <summary>
        /// The scope's exit points are not logged.
        /// </summary>
        public bool IgnoreExitPoints { get; set; }
    }
}
