/*
 * Builds a repository DELETE request for one entity. The URL targets the registered class name of
 * the entity type plus the given id, and the body is empty.
 */
using System.Net.Http;
using Bentley.REST.Yarc.Converters;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
    internal class DeleteBuilder<TRepoEntity> : WsgRequestBuilder<TRepoEntity>, IDeleteBuilder<TRepoEntity> where TRepoEntity :IWsgRepositoryEntity, new()
    {
        public override HttpMethod RequestMethod { get; } = HttpMethod.Delete;


        public DeleteBuilder(WsgRepositoryContext context, string id) : base(context)
        {
            UrlTargetter.TargetEntityName = Registry.GetEntityName(RepoEntityType);
            UrlTargetter.TargetEntityId = id;
            // The response is parsed as a changeset, which reads the instance under
            // instanceAfterChange rather than an instances array.
            Converter.ExpectChangeset();
        }


        public override string GenerateRequestBody()
        {
            return "";
        }
    }
}
