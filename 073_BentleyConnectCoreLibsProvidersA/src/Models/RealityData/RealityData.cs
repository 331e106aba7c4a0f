using Bentley.ConnectCoreLibs.Providers.Abstractions.RealityDataModels;
using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using System;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RealityData
{
    /// <summary>
    /// Reality Data Item
    /// </summary>
    [WsgSchema("S3MX")]
    [WsgClassName("RealityData")]
    public class RealityData : IWsgRepositoryEntity
    {
        /// <inheritdoc />
        public string? InstanceId{get; set;}
        /// <inheritdoc />
        public string? SchemaName{get; set;}
        /// <inheritdoc />
        public string? ClassName{get; set;}

        /// <summary>
        /// Reality Data's ID
        /// </summary>
        public string? Id { get; set; }

        /// <summary>
        /// Display Name
        /// </summary>
        public string? Name { get; set; }

        /// <summary>
        /// Reality Data Type
        /// </summary>
        public string? Type { get; set; }

        /// <summary>
        /// Classification
        /// </summary>
        public string? Classification { get; set; }

        /// <summary>
        /// Visibility
        /// </summary>
        public string? Visibility { get; set; }

        /// <summary>
        /// Root Document
        /// (where to start)
        /// </summary>
        public string? RootDocument { get; set; }

        /// <summary>
        /// Size of the reality data
        /// </summary>
        [ReadOnly]
        public int Size { get; set; }

        /// <summary>
        /// Determines whether the Size is Up To Date
        /// </summary>
        [ReadOnly]
        public bool SizeUpToDate { get; set; }

        /// <summary>
        /// What the RealityData is tied to
        /// </summary>
        public string? OwnedBy { get; set; }

        /// <summary>
        /// Owner ID, which is a project's or an asset's ID
        /// </summary>
        public string? OwnerId { get; set; }

        /// <summary>
        /// Owner Id, which is a user's ID
        /// </summary>
        [ReadOnly]
        public string? CreatorId { get; set; }

        /// <summary>
        /// Last modified timestamp
        /// </summary>
        [ReadOnly]
        public DateTimeOffset ModifiedTimestamp { get; set; }

        /// <summary>
        /// Last accessed timestamp
        /// </summary>
        [ReadOnly]
        public DateTimeOffset LastAccessedTimestamp { get; set; }

        /// <summary>
        /// Created timestamp
        /// </summary>
        [ReadOnly]
        public DateTimeOffset CreatedTimestamp { get; set; }

        /// <summary>
        /// Relative path in cloud storage container
        /// </summary>
        public string Dataset { get; set; }

        /// <summary>
        /// Reality data group this data belongs to
        /// </summary>
        public string? Group { get; set; }

        /// <summary>
        /// Description
        /// </summary>
        public string? Description { get; set; }

        /// <summary>
        /// Determines whether the RealityData is streamed
        /// </summary>
        public bool Streamed { get; set; }

        /// <summary>
        /// Approximate bounded box of a region
        /// </summary>
        public Footprint? Footprint { get; set; }

        /// <summary>
        /// Determines whether the footprint is approximate
        /// </summary>

        public bool ApproximateFootprint { get; set; }

        /// <summary>
        /// Thumbnail preview of what the RealityData looks like
        /// </summary>
        public string? ThumbnailDocument { get; set; }

        /// <summary>
        /// Metadata URL of the RealityData
        /// </summary>
        public string? MetadataUrl { get; set; }

        /// <summary>
        /// Copyright
        /// </summary>
        public string? Copyright { get; set; }

        /// <summary>
        /// Terms of use of the RealityData
        /// </summary>
        public string? TermsOfUse { get; set; }

        /// <summary>
        /// AccuracyInMeters
        /// </summary>
        public string? AccuracyInMeters { get; set; }

        /// <summary>
        /// ResolutionInMeters
        /// </summary>
        public string? ResolutionInMeters { get; set; }

        /// <summary>
        /// Version of the RealityData
        /// </summary>
        public string? Version { get; set; }

        /// <summary>
        /// Organization Id of a Project or an Asset
        /// </summary>
        [ReadOnly]
        [Obsolete("Deprecated in favor of 'UltimateId'")]
        public string? OrganizationId { get; set; }

        /// <summary>
        /// Ultimate Id of a Project or an Asset
        /// </summary>
        [ReadOnly]
        public string? UltimateId { get; set; }

        /// <summary>
        /// Site ID where RealityData is located
        /// </summary>
        [ReadOnly]
        public string? UltimateSite { get; set; }

        /// <summary>
        /// Container in Azure Blob Storage
        /// </summary>
        [ReadOnly]
        public string? ContainerName { get; set; }

        /// <summary>
        /// Which data Location is the RealityData associated with
        /// </summary>
        public string? DataLocationGuid { get; set; }

        /// <summary>
        /// Determines whether to delegate permissions or not
        /// When true, RealityData will pick up RBAC context permissions
        /// </summary>
        public bool DelegatePermissions { get; set; }
        /// <summary>
        /// Hides a RealityData from default listings
        /// </summary>
        public bool Hidden { get; set; }
        /// <summary>
        /// Determines whether this RealityData should be listed when listing RealityDatas
        /// When false, you MUST get the RealityData with the ID and not from a listing
        /// </summary>
        public bool Listable { get; set; } = true;
    }
}
