namespace Bentley.SelectServer.SES.ApiContracts.EntitlementManagement
{
    /// <summary>
    /// Request data for set ultimates default entitlement country
    /// </summary>
    public class SetDefaultEntitlementCountryRequestData
    {
         /// <summary>
         /// Gets or sets ultimate sap id.
         /// </summary>
         public long UltimateSapId { get; set; }

         /// <summary>
         /// Gets or sets defaultCountryIso.
         /// </summary>
         public string DefaultCountryIso { get; set; }
    }
}
