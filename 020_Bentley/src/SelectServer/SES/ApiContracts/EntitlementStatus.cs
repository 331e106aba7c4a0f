namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Express the status of an entitlement.
    /// </summary>
    public enum EntitlementStatus
    {
        /// <summary>
        /// Not entitled
        /// </summary>
        NoLicense = -3,

        /// <summary>
        /// Unproven entitlement
        /// </summary>
        Denied = -2,

        /// <summary>
        /// Not specified
        /// </summary>
        Unknown = -1,

        /// <summary>
        /// Has entitlement
        /// </summary>
        Allowed = 1
    }
}
