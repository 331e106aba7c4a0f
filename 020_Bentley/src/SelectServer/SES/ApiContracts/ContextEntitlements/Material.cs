namespace Bentley.SelectServer.SES.ApiContracts.ContextEntitlements
{
    /// <summary>
    /// MaterialContract is the api contract for client about Material.
    /// </summary>
    public class Material
    {
        /// <summary>
        /// Gets or sets material id.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets material description.
        /// </summary>
        public string MaterialDescription { get; set; }

        /// <summary>
        /// Gets or sets quantity owned.
        /// </summary>
        public long QuantityOwned { get; set; }

        /// <summary>
        /// Gets or sets quantity available.
        /// </summary>
        public long QuantityAvailable { get; set; }
    }
}
