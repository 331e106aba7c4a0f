namespace Bentley.SelectServer.SES.ApiContracts
{
    /// <summary>
    /// Expresses the status/validity of an activation key.
    /// </summary>
    public enum ActivationKeyStatus
    {
        /// <summary>
        /// Error state
        /// </summary>
        Unknown = -1,

        /// <summary>
        /// Expired state
        /// </summary>
        Expired = -2,

        /// <summary>
        /// Disabled state
        /// </summary>
        Disabled = -3,

        /// <summary>
        /// Valid state
        /// </summary>
        Valid = 1
    }
}
