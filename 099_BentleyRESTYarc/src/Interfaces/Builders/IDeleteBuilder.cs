/*
 * Adds no members to IRepositoryOperationBuilder; entities need a parameterless constructor.
 */
namespace Bentley.REST.Yarc.Interfaces.Builders
{
	public interface IDeleteBuilder<TRepoEntity> : IRepositoryOperationBuilder<TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
	{
	}
}
