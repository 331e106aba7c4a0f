/*
 * Shared query options for get-style builders: OData orderby, filter, top and skip, extended-data
 * filters, and property selection. TBuilder is the concrete builder, so each option returns it and
 * chaining keeps that builder's extra methods.
 */
using System;
using System.Collections.Generic;

namespace Bentley.REST.Yarc.Interfaces.Builders
{
	public interface IQueryOperationBuilder<TBuilder, TRepoEntity> : IRepositoryOperationBuilder<TRepoEntity>
		where TBuilder : IRepositoryOperationBuilder<TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
	{
		TBuilder ApplyODataOrderBy(string orderby);

		TBuilder ApplyODataFilter(string filter);

		TBuilder ApplyODataTop(int count);

		TBuilder ApplyODataSkip(int count);

		TBuilder ApplyExtendedDataFilter(string property, string value);
		TBuilder ApplyExtendedDataFilters(Dictionary<string, string> propertyValuePairs);
		TBuilder Select(Action<ISelectGroup<TRepoEntity>> selectGroupBuilder);
	}
}
