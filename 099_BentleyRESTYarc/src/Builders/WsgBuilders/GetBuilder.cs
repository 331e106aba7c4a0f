/*
 * Starts a read query for an entity type and can branch it into a count, a polymorphic read, a
 * related-instance read or a nested related read. Each branch hands on the same URL targetter, so
 * OData options, filters and selections set before branching stay on the resulting request.
 */
using System;
using System.Net.Http;
using Bentley.REST.Yarc.Converters;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;
using Bentley.REST.Yarc.Predefined;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
    internal class GetBuilder<TRepoEntity> : QueryOperationBuilder<IGetBuilder<TRepoEntity>, TRepoEntity>, IGetBuilder<TRepoEntity>  where TRepoEntity : IWsgRepositoryEntity, new()
    {
        public override HttpMethod RequestMethod { get; } = HttpMethod.Get;

        public GetBuilder(WsgRepositoryContext context, string instanceId = null) : base(context)
        {
            UrlTargetter.TargetEntityId = instanceId;
            Converter.ExpectRead();
        }

        public GetBuilder(WsgRepositoryContext context, WsgUrlTargetter chainTargetter) : base(context, chainTargetter)
        {
            Converter.ExpectRead();
        }

        public override string GenerateRequestBody()
        {
            return "";
        }

        public IGetBuilder<InstanceCount> Count()
        {
            // The count builder is typed to InstanceCount but reuses this targetter, so the count
            // covers the same filters and options.
            UrlTargetter.DoCount = true;
            return new GetBuilder<InstanceCount>(Context, UrlTargetter);
        }

        public IGetBuilder<TRepoEntity> AsPolymorphic()
        {
            // Both flags are needed. The URL flag asks for derived classes, and the converter flag
            // keeps instances whose className differs from the registered name instead of dropping
            // them.
            UrlTargetter.AsPolymorphic = true;
            Converter.BasePolymorphic = true;
            return this;
        }

        public IGetRelatedInstanceBuilder<TRelatedEntity> GetRelatedInstances<TRelatedEntity>() where TRelatedEntity : IWsgRepositoryEntity, new()
        {
            // Only the targetter is handed on. The related builder's converter is typed to the
            // related entity, so it cannot be this one.
            return new GetRelatedInstanceBuilder<TRepoEntity, TRelatedEntity>(Context, UrlTargetter);
        }


        public IGetAlsoRelatedBuilder<TRepoEntity, TRelatedEntity> AlsoGetRelatedInstances<TRelatedEntity>() where TRelatedEntity : IWsgRepositoryEntity, new()
        {
            var aRelationshipAttribute = Registry.GetMatchingRelationship(typeof(TRepoEntity), typeof(TRelatedEntity));

            return new GetAlsoRelatedBuilder<TRepoEntity, TRelatedEntity>(Context, UrlTargetter, Converter, aRelationshipAttribute);
        }
    }
}
