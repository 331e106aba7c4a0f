namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// The content required to delete an ActivationKey sourced from SES
    /// </summary>
    public class DeleteSesSourcedKeyRequestData
    {
        /// <summary>
        /// The ActivationKey to delete. Must be sourced from Select Server.
        /// </summary>
        public string? ActivationKey { get; set; }
    }
}
