namespace Bentley.ProjectWise.ConnectIntegration.Properties
{
    /// <summary>
    /// Settings of this source.
    /// </summary>
    internal static class SourceConfig
    {
        /// <summary>
        /// The logger that this library logs to.
        /// </summary>
        public const string LoggingCategory = @"pwise.aawindms.ConnectIntegration.Ui";
    }
}
