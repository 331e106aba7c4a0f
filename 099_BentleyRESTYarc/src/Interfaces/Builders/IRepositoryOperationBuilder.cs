/*
 * Common surface of repository request builders: method, context and target URI, plus three
 * ExecuteAsync forms that differ only in how the HTTP client is supplied.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using Bentley.REST.Yarc.Helpers;

namespace Bentley.REST.Yarc.Interfaces.Builders
{
	public interface IRepositoryOperationBuilder<TResult>
		where TResult : IWsgRepositoryEntity
	{
		HttpMethod RequestMethod { get; }

		WsgRepositoryContext Context { get; }

		Uri RequestUri { get; }

		Task<IExecutionResult<TResult>> ExecuteAsync();

		Task<IExecutionResult<TResult>> ExecuteAsync(HttpClientHandler clientHandler);

		Task<IExecutionResult<TResult>> ExecuteAsync(HttpClient client);
	}
}
