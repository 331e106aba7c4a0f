namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// ApiContract for setting the keyname of an ActivationKey
    /// </summary>
    public class SetKeyNameRequestData
    {
        /// <summary>
        /// The ActivationKey to modify
        /// </summary>
        public string ActivationKey { get; set; }

        /// <summary>
        /// The new keyname for the ActivationKey
        /// </summary>
        public string KeyName { get; set; }
    }
}
