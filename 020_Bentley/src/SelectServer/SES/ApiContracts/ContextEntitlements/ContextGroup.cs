using System.Collections.Generic;

namespace Bentley.SelectServer.SES.ApiContracts.ContextEntitlements
{
    /// <summary>
    /// ContextGroupContract is the api contract for client about ContextGroup.
    /// </summary>
    public class ContextGroup
    {
        /// <summary>
        /// Gets or sets content group name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets material list.
        /// </summary>
        public List<Material> Materials { get; set; }
    }
}
