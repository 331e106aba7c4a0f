/*
 * Query builder over TRepoEntity that also fetches related TAlsoRelatedEntity instances. It can
 * limit the related type's selected properties and chain a further related type, and each call
 * returns a builder for chaining.
 */
using System;

namespace Bentley.REST.Yarc.Interfaces.Builders
{
    public interface IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelatedEntity> : IQueryOperationBuilder<IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelatedEntity>, TRepoEntity>, IRepositoryOperationBuilder<TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
		where TAlsoRelatedEntity : IWsgRepositoryEntity, new()
    {
		IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelatedEntity> SelectFromAlsoRelated(Action<ISelectGroup<TAlsoRelatedEntity>> selectGroupBuilder);

		IGetAlsoRelatedBuilder<TRepoEntity, TAlsoRelated> AlsoGetRelatedEntities<TAlsoRelated>()
			where TAlsoRelated : IWsgRepositoryEntity, new();
	}
}
