/*
 * Query builder over related instances of TRelatedRepoEntity; it can narrow to one related id and
 * chain in a further related type.
 */
namespace Bentley.REST.Yarc.Interfaces.Builders
{
    public interface IGetRelatedInstanceBuilder<TRelatedRepoEntity> : IQueryOperationBuilder<IGetRelatedInstanceBuilder<TRelatedRepoEntity>, TRelatedRepoEntity>
		where TRelatedRepoEntity : IWsgRepositoryEntity, new()
    {
		IGetRelatedInstanceBuilder<TRelatedRepoEntity> GetSpecificRelatedEntity(string id);

		IGetAlsoRelatedBuilder<TRelatedRepoEntity, TAlsoRelatedEntity> AlsoGetRelatedEntities<TAlsoRelatedEntity>()
			where TAlsoRelatedEntity : IWsgRepositoryEntity, new();
	}
}
