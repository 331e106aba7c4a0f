using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;

namespace WSGSharp
{
    /// <summary>
    /// Asynchronous WSG client over an injected HttpClient.
    /// </summary>
    public interface IWsgClient
    {
        Task<bool> CanAccessRepositoryAsync(string repository = null);

        void RegisterType(Type t, string path);

        Task<object> ExecuteRequestAsync(ICrudRequestMessage request, CancellationToken cancellationToken);

        Task<IEnumerable<object>> ExecuteMultipartRequestBatchAsync(IEnumerable<ICrudRequestMessage> requests, CancellationToken cancellationToken);

        Task<IEnumerable<object>> ExecuteMultipartRequestBtsBatchAsync(IEnumerable<ICrudRequestMessage> requests, CancellationToken cancellationToken);

        Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate, Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount, uint topCount);

        Task<T> GetAsync<T>(string repository, string id, Expression<Func<T, object>> propertyAccessExpression);

        Task<T> CreateAsync<T>(string repositoryId, T input, Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression, bool ignoreNullValues);

        Task<T> UpdateAsync<T>(string repositoryId, string instanceId, T input,
            Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, bool ignoreNullValues);

        Task DeleteAsync<T>(string repository, string id);
    }
}
