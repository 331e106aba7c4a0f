/*
 * Entry points for operations on repository entities, each returning a builder for that operation.
 * The WSG variant adds a call that picks the repository identifier and returns the repository for
 * chaining.
 */
using Bentley.REST.Yarc.Predefined;
using System.Collections.Generic;
using Bentley.REST.Yarc.Interfaces.Builders;

namespace Bentley.REST.Yarc.Interfaces
{
	public interface IRepository
	{
		/// <summary>
		/// GetAll and Get both yield the same query builder, so filters, paging, counting and
		/// related fetches apply to either.
		/// </summary>
		IGetBuilder<TRepoEntity> GetAll<TRepoEntity>() 
			where TRepoEntity : IWsgRepositoryEntity, new();

		IGetBuilder<TRepoEntity> Get<TRepoEntity>(string id) 
			where TRepoEntity : IWsgRepositoryEntity, new();

		/// <summary>
		/// includeInstanceId defaults to false; the overload below also takes request options.
		/// </summary>
		IInsertBuilder<TRepoEntity> Insert<TRepoEntity>(TRepoEntity entity, bool includeInstanceId = false) 
			where TRepoEntity : IWsgRepositoryEntity, new();

		IInsertBuilder<TRepoEntity> Insert<TRepoEntity>(TRepoEntity entity, Dictionary<string, string> requestOptions, bool includeInstanceId = false)
			where TRepoEntity : IWsgRepositoryEntity, new();

		/// <summary>
		/// Update comes in id and entity forms, each with or without request options.
		/// </summary>
		IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(string id) 
			where TRepoEntity : IWsgRepositoryEntity, new();

		IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(string id, Dictionary<string, string> requestOptions)
			where TRepoEntity : IWsgRepositoryEntity, new();

		IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(TRepoEntity entity) 
			where TRepoEntity : IWsgRepositoryEntity, new();

		IUpdateBuilder<TRepoEntity> Update<TRepoEntity>(TRepoEntity entity, Dictionary<string, string> requestOptions)
			where TRepoEntity : IWsgRepositoryEntity, new();

		/// <summary>
		/// Delete accepts either an id or the entity itself.
		/// </summary>
		IDeleteBuilder<TRepoEntity> Delete<TRepoEntity>(string id) 
			where TRepoEntity : IWsgRepositoryEntity, new();

		IDeleteBuilder<TRepoEntity> Delete<TRepoEntity>(TRepoEntity entity) 
			where TRepoEntity : IWsgRepositoryEntity, new();
	}

	public interface IWsgRepository : IRepository
	{
		/// <summary>
		/// Returns IWsgRepository so the target can be set before an operation is chosen.
		/// </summary>
		IWsgRepository TargetRepositoryIdentifier(string repositoryIdentifier);
	}
}
