/*
 * Entity contract that adds the instance id, schema name and class name.
 */
namespace Bentley.REST.Yarc.Interfaces
{
	public interface IWsgRepositoryEntity : IRepositoryEntity
	{
		string InstanceId { get; set; }
		string SchemaName { get; set; }
		string ClassName { get; set; }
	}
}
