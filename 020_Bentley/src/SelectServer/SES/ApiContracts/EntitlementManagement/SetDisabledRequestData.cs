namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// ApiContract for setting the disabled status of an ActivationKey
    /// </summary>
    public class SetDisabledRequestData
    {
        /// <summary>
        /// The ActivationKey to modify
        /// </summary>
        public string ActivationKey { get; set; }

        /// <summary>
        /// The new disabled status for the ActivationKey
        /// </summary>
        public bool Disabled { get; set; }
    }
}
