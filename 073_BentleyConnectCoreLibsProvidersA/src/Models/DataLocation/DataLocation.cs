using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.DataLocation
{
    /// <summary>
    ///  A single instance of the Location schema class
    /// </summary>
    [WsgSchema("DataLocationSchema")]
    public class DataLocation : IWsgRepositoryEntity
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// buddi_code
        /// </summary>
        public int buddi_code { get; set; }

        /// <summary>
        ///  location_name
        /// </summary>
        public string? location_name { get; set; }

        /// <summary>
        /// host_provider
        /// </summary>
        public string? host_provider { get; set; }
    }
}
