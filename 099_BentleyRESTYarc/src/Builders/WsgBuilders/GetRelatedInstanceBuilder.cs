/*
 * Turns a read of one entity type into a read of the instances related to it, and parses the
 * results as the related type. It writes the related class name, and optionally a related instance
 * id, into the URL targetter shared with the builder it came from. Its converter expects a read
 * response.
 */
using System;
using System.Net.Http;
using Bentley.REST.Yarc.Converters;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
    internal class GetRelatedInstanceBuilder<TRepoEntity, TRelatedEntity> : QueryOperationBuilder<IGetRelatedInstanceBuilder<TRelatedEntity>, TRelatedEntity>, IGetRelatedInstanceBuilder<TRelatedEntity> where TRepoEntity : IWsgRepositoryEntity, new() where TRelatedEntity :IWsgRepositoryEntity, new()
    {

        public Type RelatedEntityType { get; }

        public override HttpMethod RequestMethod { get; } = HttpMethod.Get;

        public GetRelatedInstanceBuilder(WsgRepositoryContext context, WsgUrlTargetter urlTargetter) : base(context, urlTargetter)
        {
            RelatedEntityType = typeof(TRelatedEntity);
            urlTargetter.RelatedEntityName = Registry.GetEntityName(RelatedEntityType);
            Converter.ExpectRead();
        }


        public override string GenerateRequestBody()
        {
            return "";
        }

        public IGetRelatedInstanceBuilder<TRelatedEntity> GetSpecificRelatedEntity(string id)
        {
            // Narrows the related read to one related instance. A later call overwrites the id.
            UrlTargetter.RelatedEntityId = id;
            return this;
        }

        public IGetAlsoRelatedBuilder<TRelatedEntity, TAlsoRelatedEntity> AlsoGetRelatedEntities<TAlsoRelatedEntity>() where TAlsoRelatedEntity : IWsgRepositoryEntity, new()
        {
            // Here the related type is the source of the relationship lookup, since the results
            // are instances of it.
            var aRelationshipAttribute = Registry.GetMatchingRelationship(typeof(TRelatedEntity), typeof(TAlsoRelatedEntity));

            return new GetAlsoRelatedBuilder<TRelatedEntity, TAlsoRelatedEntity>(Context, UrlTargetter, Converter, aRelationshipAttribute);
        }
    }
}
