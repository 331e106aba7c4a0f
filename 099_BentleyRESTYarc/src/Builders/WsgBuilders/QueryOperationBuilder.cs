/*
 * Supplies the fluent query options shared by the read builders. Each method records an OData
 * option, an extended-data filter or a selection on the URL targetter. It then returns the builder
 * as its interface type TBuilder, so chains keep the subclass's own methods. The three
 * constructors differ only in whether a targetter and a converter are handed on from an earlier
 * builder.
 */
using System;
using System.Collections.Generic;
using Bentley.REST.Yarc.Converters;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;

namespace Bentley.REST.Yarc.Builders.WsgBuilders
{
    internal abstract class QueryOperationBuilder<TBuilder, TRepoEntity> : WsgRequestBuilder<TRepoEntity>, IQueryOperationBuilder<TBuilder, TRepoEntity> where TRepoEntity : IWsgRepositoryEntity, new() where TBuilder : class, IRepositoryOperationBuilder<TRepoEntity>
    {
        protected QueryOperationBuilder(WsgRepositoryContext context) : base(context)
        {
            
        }

        protected QueryOperationBuilder(WsgRepositoryContext context, WsgUrlTargetter chainedTargetter) : base(context, chainedTargetter)
        {
        }

        protected QueryOperationBuilder(WsgRepositoryContext context, WsgUrlTargetter chainedTargetter, WsgJsonConverter<TRepoEntity> converter) : base(context, chainedTargetter, converter)
        {
        }

        public TBuilder ApplyODataOrderBy(string order)
        {
            UrlTargetter.ODataOrderBy = order;
            // The cast relies on the subclass implementing TBuilder; otherwise as yields null.
            // Each OData setter overwrites any earlier value.
            return this as TBuilder;
        }

        public TBuilder ApplyODataFilter(string filter)
        {
            UrlTargetter.ODataFilter = filter;
            return this as TBuilder;
        }

        public TBuilder ApplyODataTop(int count)
        {
            UrlTargetter.ODataTop = count;
            return this as TBuilder;
        }

        public TBuilder ApplyODataSkip(int count)
        {
            UrlTargetter.ODataSkip = count;
            return this as TBuilder;
        }

        public TBuilder ApplyExtendedDataFilter(string property, string value)
        {
            // Extended-data filters accumulate rather than replace, and a repeated property is
            // kept as a second entry.
            UrlTargetter.ExtendedDataFilters.Add(new Tuple<string, string>(property, value));
            return this as TBuilder;
        }

        public TBuilder ApplyExtendedDataFilters(Dictionary<string, string> propertyValuePairs)
        {
            // A null dictionary throws NullReferenceException here, and an empty one adds nothing.
            foreach (var kvp in propertyValuePairs)
            {
                UrlTargetter.ExtendedDataFilters.Add(new Tuple<string, string>(kvp.Key, kvp.Value));
            }
            return this as TBuilder;
        }

        public TBuilder Select(Action<ISelectGroup<TRepoEntity>> selectGroupBuilder)
        {
            var selectGroup = new SelectGroupBuilder<TRepoEntity>();
            selectGroupBuilder.Invoke(selectGroup);
            // Replaces any earlier selection for the target class.
            UrlTargetter.TargetSelectGroup = selectGroup.Build();
            return this as TBuilder;
        }
    }
}
