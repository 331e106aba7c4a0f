/*
 * Generic connected-context entity in the CONNECTEDContext schema, with its identity, name,
 * number, organization and team ids, data location and status; type id and the organization and
 * team ids are marked ReadOnly.
 */
using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.ConnectedContext
{
    [WsgSchemaAttribute("CONNECTEDContext")]
    public class Context : IConnectedContext, IWsgRepositoryEntity
    {
        public string InstanceId { get; set; }

        [ReadOnly]
        public int? ContextTypeId { get; set; }

        public string Name { get; set; }

        public string Number { get; set; }

        [ReadOnly]
        public string UltimateRefId { get; set; }

        [ReadOnly]
        public string TeamId { get; set; }

        public string DataLocationId { get; set; }

        /// <summary>
        /// Status and AllowExternalTeamMembers are nullable, so an unset value stays null rather
        /// than 0 or false.
        /// </summary>
        public int? Status { get; set; }

        public bool? AllowExternalTeamMembers { get; set; }

        public string SchemaName { get; set; }

        public string ClassName { get; set; }
    }
}
