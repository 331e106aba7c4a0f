using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.ConnectedContext
{
    /// <summary>
    /// Asset
    /// </summary>
    [WsgSchema("CONNECTEDContext")]
    public class Asset : IConnectedContext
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
        /// Industry
        /// </summary>
        public string? Industry { get; set; }

        /// <summary>
        /// AssetType
        /// </summary>
        public string? AssetType { get; set; }

        /// <summary>
        /// Status
        /// </summary>
        public int? Status { get; set; }

        /// <summary>
        /// Location
        /// </summary>
        public string? Location { get; set; }

        /// <summary>
        /// UltimateRefId
        /// </summary>
        [ReadOnly]
        public string? UltimateRefId { get; set; }

        /// <summary>
        /// DataLocationId
        /// </summary>
        public string? DataLocationId { get; set; }

        /// <summary>
        /// Latitude
        /// </summary>
        public string? Latitude { get; set; }

        /// <summary>
        /// Longitude
        /// </summary>
        public string? Longitude { get; set; }

        /// <summary>
        /// CountryCode
        /// </summary>
        public string? CountryCode { get; set; }

        /// <summary>
        /// TimeZoneLocation
        /// </summary>
        public string? TimeZoneLocation { get; set; }

        /// <summary>
        /// RegisteredDate
        /// </summary>
        [ReadOnly]
        public string? RegisteredDate { get; set; }

        /// <summary>
        /// LastModifiedDate
        /// </summary>
        [ReadOnly]
        public string? LastModifiedDate { get; set; }

        /// <summary>
        /// ContextTypeId
        /// </summary>
        [ReadOnly]
        public int? ContextTypeId { get; set; }

        /// <summary>
        /// AllowExternalTeamMembers
        /// </summary>
        public bool? AllowExternalTeamMembers { get; set; }
    }
}
