namespace Bentley.ConnectCoreLibs.Providers.Abstractions.AuditTrailModels
{
    /// <summary>
    /// The enum for AuditTrailService Storage Type
    /// </summary>
    public enum AuditTrailServiceStorageType
    {
        /// <summary>
        /// Cold
        /// </summary>
        Cold,
        /// <summary>
        /// Hot
        /// </summary>
        Hot,
        /// <summary>
        /// Hot And Cold
        /// </summary>
        HotAndCold
    }
}
