/*
 * Outcome of an executed request: status code, success flag and phrase, raw and parsed response
 * body, the sent body, host, full URL, and the converted results.
 */
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Net;

namespace Bentley.REST.Yarc.Interfaces
{
	public interface IExecutionResult<TResult> where TResult : IRepositoryEntity
	{
		bool IsSuccess { get; }
		string ResponsePhrase { get; }
		JToken Body { get; }
		string BodyLiteral { get; }
		string RequestBody { get; }
		HttpStatusCode StatusCode { get; }
		string HostName { get; }
		string FullUrl { get; }
		IEnumerable<TResult> Results { get; }
	}
}
