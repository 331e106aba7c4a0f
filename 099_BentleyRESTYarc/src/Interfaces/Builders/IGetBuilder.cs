/*
 * Entry query builder for TRepoEntity. Besides the shared query options, it can switch to an
 * InstanceCount query, ask for polymorphic results, move to related instances, or add related
 * instances to this query.
 */
using Bentley.REST.Yarc.Predefined;

namespace Bentley.REST.Yarc.Interfaces.Builders
{
	public interface IGetBuilder<TRepoEntity> : IQueryOperationBuilder<IGetBuilder<TRepoEntity>, TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
	{
		IGetBuilder<InstanceCount> Count();
		IGetBuilder<TRepoEntity> AsPolymorphic();

		IGetRelatedInstanceBuilder<TRelatedEntity> GetRelatedInstances<TRelatedEntity>()
			where TRelatedEntity : IWsgRepositoryEntity, new();
		IGetAlsoRelatedBuilder<TRepoEntity, TRelatedEntity> AlsoGetRelatedInstances<TRelatedEntity>()
			where TRelatedEntity : IWsgRepositoryEntity, new();
	}
}
