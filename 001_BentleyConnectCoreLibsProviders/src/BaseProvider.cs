using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Interfaces.Builders;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Polly;
using BentleyYarcInterfaces = Bentley.REST.Yarc.Interfaces;

namespace Bentley.ConnectCoreLibs.Providers
{
    /// <summary>
    /// A Base Provider which allows for the use of execution policies.
    /// </summary>
    public abstract class BaseProvider : IBaseProvider
    {
        private readonly IExceptionMapper _exceptionMapper;

        /// <inheritdoc />
        public ILogger Logger { get; set; }

        /// <inheritdoc />
        public bool LogBeforeRequest { get; set; }

        /// <inheritdoc />
        public bool LogAfterRequest { get; set; }

        public bool SilentFailures { get; set; }

        protected HttpClient HttpClient { get; }

        public bool LogOnFailure { get; set; } = true;

        /// <summary>
        /// Constructor that is used when the exception Mapper is not injected.
        /// </summary>
        /// <param name="client"></param>
        /// <param name="logger">Optional logger.</param>
        protected BaseProvider(HttpClient client, ILogger logger)
        {
            HttpClient = client;
            Logger = logger;
        }

        /// <summary>
        /// Constructor that allows for DI of the IExceptionMapper dependency.
        /// </summary>
        /// <param name="client"></param>
        /// <param name="logger"></param>
        /// <param name="exceptionMapper"></param>
        protected BaseProvider(HttpClient client, ILogger logger, IExceptionMapper exceptionMapper)
        {
            Logger = logger;
            HttpClient = client;
            _exceptionMapper = exceptionMapper;
        }

        /// <summary>
        /// This can be used to execute operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>A specific value of type TEntity.</returns>
        public Task<TEntity> FirstOrDefaultExecuteOperation<TEntity>(IQueryOperationBuilder<IGetBuilder<TEntity>, TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : class, BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if (requestOptions != null)
            {
                if (requestOptions?.SelectGroup != null)
                {
                    op.Select(requestOptions.SelectGroup);
                }

                if (requestOptions?.Top > 0)
                {
                    op.ApplyODataTop(requestOptions.Top);
                }

                if (requestOptions?.Skip > 0)
                {
                    op.ApplyODataSkip(requestOptions.Skip);
                }

                if (requestOptions != null && requestOptions.DataFilter != null)
                {
                    op.ApplyODataFilter(requestOptions?.DataFilter);
                }

                if (requestOptions?.ExtendedRequestOptions != null)
                {
                    op.ApplyExtendedDataFilters(requestOptions?.ExtendedRequestOptions);
                }

                if (!string.IsNullOrEmpty(requestOptions.OrderBy))
                {
                    op.ApplyODataOrderBy(requestOptions?.OrderBy);
                }
            }

            return BaseFirstOrDefaultExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// This can be used to execute operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>An enumerable of type TEntity.</returns>
        public Task<IEnumerable<TEntity>> EnumerableExecuteOperation<TEntity>(IQueryOperationBuilder<IGetBuilder<TEntity>, TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if (requestOptions != null)
            {
                if (requestOptions?.SelectGroup != null)
                {
                    op.Select(requestOptions.SelectGroup);
                }

                if (requestOptions?.Top > 0)
                {
                    op.ApplyODataTop(requestOptions.Top);
                }

                if (requestOptions?.Skip > 0)
                {
                    op.ApplyODataSkip(requestOptions.Skip);
                }

                if (requestOptions != null && requestOptions.DataFilter != null)
                {
                    op.ApplyODataFilter(requestOptions?.DataFilter);
                }

                if (requestOptions.ExtendedRequestOptions != null)
                {
                    op.ApplyExtendedDataFilters(requestOptions?.ExtendedRequestOptions);
                }

                if (!string.IsNullOrEmpty(requestOptions.OrderBy))
                {
                    op.ApplyODataOrderBy(requestOptions?.OrderBy);
                }
            }

            return BaseEnumerableExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// This can be used to execute operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>A specific value of type TEntity.</returns>
        public Task<TEntity> FirstOrDefaultExecuteOperation<TEntity>(IQueryOperationBuilder<IGetRelatedInstanceBuilder<TEntity>, TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : class, BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if (requestOptions != null)
            {
                if (requestOptions?.SelectGroup != null)
                {
                    op.Select(requestOptions.SelectGroup);
                }

                if (requestOptions?.Top > 0)
                {
                    op.ApplyODataTop(requestOptions.Top);
                }

                if (requestOptions?.Skip > 0)
                {
                    op.ApplyODataSkip(requestOptions.Skip);
                }

                if (requestOptions != null && requestOptions.DataFilter != null)
                {
                    op.ApplyODataFilter(requestOptions?.DataFilter);
                }

                if (requestOptions?.ExtendedRequestOptions != null)
                {
                    op.ApplyExtendedDataFilters(requestOptions?.ExtendedRequestOptions);
                }

                if (!string.IsNullOrEmpty(requestOptions.OrderBy))
                {
                    op.ApplyODataOrderBy(requestOptions?.OrderBy);
                }
            }

            return BaseFirstOrDefaultExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// This can be used to execute operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>An enumerable of type TEntity.</returns>
        public Task<IEnumerable<TEntity>> EnumerableExecuteOperation<TEntity>(IQueryOperationBuilder<IGetRelatedInstanceBuilder<TEntity>, TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if (requestOptions != null)
            {
                if (requestOptions?.SelectGroup != null)
                {
                    op.Select(requestOptions.SelectGroup);
                }

                if (requestOptions?.Top > 0)
                {
                    op.ApplyODataTop(requestOptions.Top);
                }

                if (requestOptions?.Skip > 0)
                {
                    op.ApplyODataSkip(requestOptions.Skip);
                }

                if (requestOptions != null && requestOptions.DataFilter != null)
                {
                    op.ApplyODataFilter(requestOptions?.DataFilter);
                }

                if (requestOptions?.ExtendedRequestOptions != null)
                {
                    op.ApplyExtendedDataFilters(requestOptions?.ExtendedRequestOptions);
                }

                if (!string.IsNullOrEmpty(requestOptions.OrderBy))
                {
                    op.ApplyODataOrderBy(requestOptions?.OrderBy);
                }
            }

            return BaseEnumerableExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// This can be used to execute operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <typeparam name="TAlsoRelated">The related type we are also requesting.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>A specific value of type TEntity.</returns>
        public Task<TEntity> FirstOrDefaultExecuteOperation<TEntity, TAlsoRelated>(IQueryOperationBuilder<IGetAlsoRelatedBuilder<TEntity, TAlsoRelated>, TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : class, BentleyYarcInterfaces.IWsgRepositoryEntity, new()
            where TAlsoRelated : class, BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if (requestOptions != null)
            {
                if (requestOptions?.SelectGroup != null)
                {
                    op.Select(requestOptions.SelectGroup);
                }

                if (requestOptions?.Top > 0)
                {
                    op.ApplyODataTop(requestOptions.Top);
                }

                if (requestOptions?.Skip > 0)
                {
                    op.ApplyODataSkip(requestOptions.Skip);
                }

                if (requestOptions != null && requestOptions.DataFilter != null)
                {
                    op.ApplyODataFilter(requestOptions?.DataFilter);
                }

                if (requestOptions?.ExtendedRequestOptions != null)
                {
                    op.ApplyExtendedDataFilters(requestOptions?.ExtendedRequestOptions);
                }

                if (!string.IsNullOrEmpty(requestOptions.OrderBy))
                {
                    op.ApplyODataOrderBy(requestOptions?.OrderBy);
                }
            }

            return BaseFirstOrDefaultExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// This can be used to execute operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <typeparam name="TAlsoRelated">The related type we are also requesting.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>An enumerable of type TEntity.</returns>
        public Task<IEnumerable<TEntity>> EnumerableExecuteOperation<TEntity, TAlsoRelated>(IQueryOperationBuilder<IGetAlsoRelatedBuilder<TEntity, TAlsoRelated>, TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : BentleyYarcInterfaces.IWsgRepositoryEntity, new()
            where TAlsoRelated : class, BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if (requestOptions != null)
            {
                if (requestOptions?.SelectGroup != null)
                {
                    op.Select(requestOptions.SelectGroup);
                }

                if (requestOptions?.Top > 0)
                {
                    op.ApplyODataTop(requestOptions.Top);
                }

                if (requestOptions?.Skip > 0)
                {
                    op.ApplyODataSkip(requestOptions.Skip);
                }

                if (requestOptions != null && requestOptions.DataFilter != null)
                {
                    op.ApplyODataFilter(requestOptions?.DataFilter);
                }

                if (requestOptions?.ExtendedRequestOptions != null)
                {
                    op.ApplyExtendedDataFilters(requestOptions?.ExtendedRequestOptions);
                }

                if (!string.IsNullOrEmpty(requestOptions.OrderBy))
                {
                    op.ApplyODataOrderBy(requestOptions?.OrderBy);
                }
            }

            return BaseEnumerableExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// This can be used to execute different types of operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>A specific value of type TEntity.</returns>
        public Task<TEntity> FirstOrDefaultExecuteOperation<TEntity>(IRepositoryOperationBuilder<TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : class, BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            return BaseFirstOrDefaultExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// This can be used to execute different types of operations with optional RequestOptions.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>An enumerable of type TEntity.</returns>
        public Task<IEnumerable<TEntity>> EnumerableExecuteOperation<TEntity>(IRepositoryOperationBuilder<TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            return BaseEnumerableExecuteOperation<TEntity>(op, requestOptions);
        }

        /// <summary>
        /// The base method to call for an operation where the first result is returned.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>A specific value of type TEntity.</returns>
        public async Task<TEntity> BaseFirstOrDefaultExecuteOperation<TEntity>(IRepositoryOperationBuilder<TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : class, BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            IExecutionResult<TEntity> results = null;
            if (SilentFailures)
            {
                try
                {
                    results = await ExecutePolicy(op, requestOptions).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    Logger?.LogWarning(ex, "Error executing provider operation");
                    return default(TEntity);
                }
            }
            else
            {
                results = await ExecutePolicy(op, requestOptions).ConfigureAwait(false);
            }

            return results?.Results.DefaultIfEmpty().FirstOrDefault();
        }

        /// <summary>
        /// The base method to call for some operation where an enumerable is returned.
        /// </summary>
        /// <typeparam name="TEntity">The type we are returning by default.</typeparam>
        /// <param name="op">The operation from the Yarc library to run.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>An enumerable of type TEntity.</returns>
        public async Task<IEnumerable<TEntity>> BaseEnumerableExecuteOperation<TEntity>(IRepositoryOperationBuilder<TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            IExecutionResult<TEntity> results = null;
            if (SilentFailures)
            {
                try
                {
                    results = await ExecutePolicy(op, requestOptions).ConfigureAwait(false);
                }
                catch (Exception ex)
                {
                    Logger?.LogWarning(ex, "Error executing provider operation");
                    return null;
                }
            }
            else
            {
                results = await ExecutePolicy(op, requestOptions).ConfigureAwait(false);
            }

            return results?.Results;
        }

        /// <summary>
        /// This method handles the policy execution (if any).
        /// </summary>
        /// <typeparam name="TEntity"></typeparam>
        /// <param name="op"></param>
        /// <param name="requestOptions"></param>
        /// <returns>The results of an operation.</returns>
        public Task<IExecutionResult<TEntity>> ExecutePolicy<TEntity>(IRepositoryOperationBuilder<TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if(requestOptions?.PolicyConfiguration != null)
            {
                var policy = Polly.Policy<IExecutionResult<TEntity>>.Handle<ProviderException>();
                var startpolicy = requestOptions.PolicyConfiguration.Invoke(policy);
                return startpolicy.ExecuteAsync(() => ExecuteOperation(op, requestOptions));
            }
            return ExecuteOperation(op, requestOptions);
        }

        /// <summary>
        /// The actual method used to execute the operation.
        /// </summary>
        /// <typeparam name="TEntity">A type of repository entity.</typeparam>
        /// <param name="op">The builder.</param>
        /// <param name="requestOptions">The optional request options.</param>
        /// <returns>The execution result.</returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Need to catch all Exceptions")]
        public async Task<IExecutionResult<TEntity>> ExecuteOperation<TEntity>(IRepositoryOperationBuilder<TEntity> op, RequestOptions<TEntity> requestOptions) where TEntity : BentleyYarcInterfaces.IWsgRepositoryEntity, new()
        {
            if (LogBeforeRequest)
            {
                Logger?.LogInformation("Provider executing {HttpMethod} HTTP operation to url {RequestUrl}.", op.RequestMethod, op.RequestUri.AbsoluteUri);
            }

            var sw = new System.Diagnostics.Stopwatch();
            sw.Start();
            var result = await op.ExecuteAsync(HttpClient).ConfigureAwait(false);
            sw.Stop();
            var executionContext = new
            {
                result.HostName,
                result.FullUrl,
                result.BodyLiteral
            };

            if (LogAfterRequest)
            {
                Logger?.LogInformation("Provider finished executing {HttpMethod} HTTP operation with {HttpResponseStatus} response to url {RequestUri} in {ResponseTime}ms.", op.RequestMethod, result.StatusCode, result.FullUrl, sw.ElapsedMilliseconds);
            }

            if (!result.IsSuccess)
            {
                if (LogOnFailure)
                {
                    Logger?.LogError("Provider error executing {HttpMethod} HTTP operation to url {RequestUri} with response phrase {ResponsePhrase} in {ResponseTime}ms. {ExecutionContext} {RequestBody}", op.RequestMethod, result.FullUrl, result.ResponsePhrase, sw.ElapsedMilliseconds, executionContext, result.RequestBody);
                }

                if (_exceptionMapper != null)
                {
                    throw ProviderException.CreateProviderExceptionFromResult(result, _exceptionMapper);
                }

                throw ProviderException.CreateProviderExceptionFromResult(result);
            }

            return result;
        }
    }
}
