using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.ConnectedContextModels
{
    /// <summary>
    /// Team
    /// </summary>
    [WsgSchema("CONNECTEDContext")]
    public class Team : IConnectedContext
    {
        /// <inheritdoc />
        public string? InstanceId { get; set; }

        /// <inheritdoc />
        public string? SchemaName { get; set; }

        /// <inheritdoc />
        public string? ClassName { get; set; }

        /// <summary>
        /// Name
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// Number
        /// </summary>
        public string? Number { get; set; }

        /// <summary>
        /// Status
        /// </summary>
        public int? Status { get; set; }

        /// <summary>
        /// UltimateRefId
        /// </summary>
        [ReadOnly]
        public string? UltimateRefId { get; set; }

        /// <summary>
        /// TeamId
        /// </summary>
        [ReadOnly]
        public string? TeamId { get; set; }

        /// <summary>
        /// ContextTypeId
        /// </summary>
        [ReadOnly]
        public int? ContextTypeId { get; set; }
    }
}
