/*
 * Update request builder that can hand off to a relationship-update builder for the same entity
 * type.
 */
namespace Bentley.REST.Yarc.Interfaces.Builders
{
    public interface IUpdateBuilder<TRepoEntity> : IRepositoryOperationBuilder<TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
    {
		IUpdateRelationshipBuilder<TRepoEntity> UpdateRelationships();
	}
}
