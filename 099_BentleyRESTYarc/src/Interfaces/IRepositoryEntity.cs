/*
 * An empty marker interface that declares no members for implementers.
 */
namespace Bentley.REST.Yarc.Interfaces
{
	public interface IRepositoryEntity
	{
	}
}
