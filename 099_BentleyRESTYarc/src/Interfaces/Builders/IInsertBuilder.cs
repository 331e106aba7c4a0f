/*
 * Inherits everything from the base builder and declares nothing of its own.
 */
namespace Bentley.REST.Yarc.Interfaces.Builders
{
	public interface IInsertBuilder<TRepoEntity> : IRepositoryOperationBuilder<TRepoEntity>
		where TRepoEntity : IWsgRepositoryEntity, new()
	{
	}
}
