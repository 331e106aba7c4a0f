namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// The result of a call to CreateActivationKeyForGroup
    /// </summary>
    public class CreateActivationKeyForGroupResponse
    {
        /// <summary>
        /// The newly-created activation key info.
        /// </summary>
        public ActivationKeyInfo? ActivationKey;
    }
}
