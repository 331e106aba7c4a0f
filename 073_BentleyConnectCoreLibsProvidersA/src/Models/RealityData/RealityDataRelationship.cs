using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RealityData
{
    /// <summary>
    /// RealityDataRelationship
    /// used for modeling relationship between real data and a project or organization
    /// </summary>
    [WsgSchema("S3MX")]
    [WsgClassName("RealityDataRelationship")]
    public class RealityDataRelationship : IWsgRepositoryEntity
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// The RealityData related Id. Used for querying.
        /// </summary>
        public string? RelatedId{get; set;}

        /// <summary>
        /// RealityData ID
        /// </summary>
        public string? RealityDataId { get; set; }

        /// <summary>
        /// The relationship type. Defaulted to "CONNECT-Project" which is Id/Project relationship type.
        /// </summary>
        public string RelationType { get; set; } = DefaultRelationType;

        /// <summary>
        /// Default RelationType value.
        /// </summary>
        private const string DefaultRelationType = "CONNECT-Project";

        /// <summary>
        /// RealityDataRelationship
        /// </summary>
        public RealityDataRelationship(string relatedId, string realityDataId)
        {
            InstanceId = realityDataId + "~2f" + relatedId;
            RelatedId = relatedId;
            RealityDataId = realityDataId;
        }

        /// <summary>
        /// RealityDataRelationship
        /// </summary>
        public RealityDataRelationship()
        {
        }
    }
}
