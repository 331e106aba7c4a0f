namespace Bentley.SelectServer.SES.ApiContracts.ContextEntitlements
{
    /// <summary>
    /// MaterialGroupData is a data of materialid for adding or removing from content-group.
    /// </summary>
    public class MaterialGroupData
    {
        /// <summary>
        /// Gets or sets MaterialId of the content-group-material relation.
        /// </summary>
        public string MaterialId { get; set; }

        /// <summary>
        /// Gets or sets Content Group Name of the content-group-material relation.
        /// </summary>
        public string ContextGroupName { get; set; }

        /// <summary>
        /// Gets or sets entitlement quantity owned for changing.
        /// </summary>
        public long QuantityOwned { get; set; }

        /// <summary>
        /// Gets or sets entitlement quantity available for changing.
        /// </summary>
        public long QuantityAvailable { get; set; }
    }
}
