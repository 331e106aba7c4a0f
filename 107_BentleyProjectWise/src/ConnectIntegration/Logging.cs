namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// Static scope holder for logging in the Ui layer.
    /// </summary>
    internal static class Logging
    {
        /// <summary>Logger namespace used by the Ui layer.</summary>
        public const string Namespace = "pwise.aawindms.ConnectIntegration.Ui";
    }
}
