/*
 * Project entity in the CONNECTEDContext schema: a context carrying project details such as
 * industry, type, location coordinates, country and time zone, with dates, type id and an RBAC
 * flag marked ReadOnly, and its assets reached through a relationship.
 */
using System.Collections.Generic;
using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;
using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.ConnectedContext;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.ConnectedContext
{
    [WsgSchemaAttribute("CONNECTEDContext")]
    public class Project : IConnectedContext, IWsgRepositoryEntity
    {
        public string InstanceId { get; set; }

        public string SchemaName { get; set; }

        public string ClassName { get; set; }

        public string Name { get; set; }

        public string Number { get; set; }

        public string Industry { get; set; }

        public string Type { get; set; }

        public int? Status { get; set; }

        /// <summary>
        /// AssetId is a plain string field, separate from the Assets relationship below.
        /// </summary>
        public string AssetId { get; set; }

        public string Location { get; set; }

        public string SolutionType { get; set; }

        [ReadOnly]
        public string UltimateRefId { get; set; }

        [ReadOnly]
        public string TeamId { get; set; }

        public string DataLocationId { get; set; }

        /// <summary>
        /// Latitude and Longitude are kept as strings, not numbers, so any parsing is left to the
        /// caller.
        /// </summary>
        public string Latitude { get; set; }

        public string Longitude { get; set; }

        public string CountryCode { get; set; }

        public string TimeZoneLocation { get; set; }

        /// <summary>
        /// RegisteredDate and LastModifiedDate are strings as well; no date type is applied.
        /// </summary>
        [ReadOnly]
        public string RegisteredDate { get; set; }

        [ReadOnly]
        public string LastModifiedDate { get; set; }

        [ReadOnly]
        public int? ContextTypeId { get; set; }

        public bool? AllowExternalTeamMembers { get; set; }

        [ReadOnly]
        public bool? IsRbacEnabled { get; set; }

        /// <summary>
        /// Assets are filled through the AssetHasProject relationship followed backward, from the
        /// project to the assets that hold it.
        /// </summary>
        [WsgRelationship("AssetHasProject", WsgRelationshipAttribute.Direction.Backward)]
        public IEnumerable<Asset> Assets { get; set; }
    }
}
