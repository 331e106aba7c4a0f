/*
 * Extends a read query so that instances of a related class come back nested inside each result.
 * Construction appends a select-all group for the related class to the shared URL targetter's
 * AlsoSelect list. It also registers that class with the shared converter, so the
 * relationshipInstances in the response get parsed. Further related classes chain onto the same
 * targetter and converter, so their selections and registrations add up.
 */
using System;
using System.Linq;
using Bentley.REST.Yarc.Converters;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
    internal class GetAlsoRelatedBuilder<TRepoEntity, TAlsoRelated> : 
        QueryOperationBuilder<IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelated>, TRepoEntity>,
        IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelated>
        where TRepoEntity : IWsgRepositoryEntity, new()
        where TAlsoRelated : IWsgRepositoryEntity, new()
    {
        private readonly Attributes.Wsg.WsgRelationshipAttribute _relationship;


        public GetAlsoRelatedBuilder(WsgRepositoryContext context, WsgUrlTargetter chainTargetter, WsgJsonConverter<TRepoEntity> converter, Attributes.Wsg.WsgRelationshipAttribute relationship) : base(context,chainTargetter, converter)
        {
            var selectGroup = new SelectGroupBuilder<TAlsoRelated>();
            UrlTargetter.AlsoSelect.Add(selectGroup.SelectAll().Build(relationship));
            Converter.AddRelatedNestedInstanceClassName<TAlsoRelated>();
            _relationship = relationship;
        }

        public override System.Net.Http.HttpMethod RequestMethod { get; } = System.Net.Http.HttpMethod.Get;

        public override string GenerateRequestBody()
        {
            return "";
        }

        public IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelated> SelectFromAlsoRelated(Action<ISelectGroup<TAlsoRelated>> selectGroupBuilder)
        {
            var selectGroup = new SelectGroupBuilder<TAlsoRelated>();
            selectGroupBuilder.Invoke(selectGroup);
            // Replaces the last AlsoSelect entry. Straight after construction that entry is the
            // select-all group this builder added, so the caller's narrower selection takes its
            // place instead of sitting beside it.
            UrlTargetter.AlsoSelect.Remove(UrlTargetter.AlsoSelect.Last());
            UrlTargetter.AlsoSelect.Add(selectGroup.Build(_relationship));
            return this;
        }

        public IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelated2> AlsoGetRelatedEntities<TAlsoRelated2>() where TAlsoRelated2 : IWsgRepositoryEntity, new()
        {
            // The relationship is looked up from the root entity type, not from the previous
            // related type.
            var aRelationshipAttribute = Registry.GetMatchingRelationship(typeof(TRepoEntity), typeof(TAlsoRelated2));

            return new GetAlsoRelatedBuilder<TRepoEntity, TAlsoRelated2>(Context, UrlTargetter, Converter,aRelationshipAttribute);
        }
    }
}
