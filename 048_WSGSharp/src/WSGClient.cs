/*
 * Turns typed expressions and objects into WSG REST requests and sends them over one shared
 * HttpClient. The constructor builds a URI factory from the client's base address and a Parser
 * whose GetPrefix is handed to the filter and sort builders, so URLs, filters, ordering and JSON
 * all use the same schema naming. Get, create, update and delete each have a *Request method that
 * builds an unsent request message and an *Async method that builds one and passes it to
 * ExecuteRequestAsync. ExecuteRequestAsync sends the message, attaches the HTTP response to it,
 * then lets the message produce the result. Messages can also be sent together as one multipart
 * batch, where response parts are matched back to requests by position.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Linq.Expressions;
using WSGSharp.Authentication;

namespace WSGSharp
{
    /// <summary>
    /// Holds no per-request state; every request builds its own URL and message, so concurrent
    /// calls share only the injected HttpClient and the objects created in the constructor.
    /// </summary>
    public class WSGClient : IWsgClient
    {
        /// <summary>
        /// Translates a predicate body into the text placed after $filter in collection queries.
        /// </summary>
        private readonly FilterBuilder m_filterBuilder;
        /// <summary>
        /// Translates an ordering expression body into the text placed after $orderby.
        /// </summary>
        private readonly Sorter m_orderByBuilder;
        /// <summary>
        /// Maps registered types to class names, writes select clauses and serializes request
        /// bodies; the other builders get their prefixes from it.
        /// </summary>
        private readonly Parser m_parser;
        /// <summary>
        /// Holds the service address, WSG version, area, repository and schema given at
        /// construction; each call passes its own ProduceIn with the fields that request needs.
        /// </summary>
        private readonly WSGUriFactory m_wsgUriFactory;
        private readonly HttpClient m_httpClient;

        /// <summary>
        /// Always throws and never returns. If the body deserializes into a WSGServerError and the
        /// Error wrapper can be built, that Error is thrown; if either step throws, the catch
        /// throws a plain Exception carrying the raw response text instead.
        /// </summary>
        private static void ThrowWsgError(string errorText)
        {
            Error error;

            try
            {
                error = new Error(JsonConvert.DeserializeObject<WSGServerError>(errorText));
            }
            catch
            {
                throw new Exception(errorText);
            }

            throw error;
        }

        /// <summary>
        /// Instantiate a new WSG Client using the specified paramaters
        /// </summary>
        /// <param name="httpClient">Http Client to use for http requests</param>
        /// <param name="wsgVersion">Version of WSG the client supports</param>
        /// <param name="repository">The name of the WSG repository to use</param>
        /// <param name="schema">The name of the schema to execute requests against</param>
        /// <param name="useLegacyWsgId">Flag used to determine whether or not the deprecated wsg id should be used on properties based on ECProperty attributes.</param>
        public WSGClient(HttpClient httpClient, string wsgVersion, string repository, string schema, bool useLegacyWsgId = true)
        {
            // BaseAddress is read once, when the URI factory is built below, so it has to be set
            // on the client before this constructor runs.
            m_httpClient = httpClient;
            m_wsgUriFactory = new WSGUriFactory(new WSGUriFactory.ProduceIn
            {
                ServiceUri = m_httpClient.BaseAddress,
                WSGVersion = wsgVersion,
                AreaName = "Repositories",
                AreaId = repository,
                SchemaName = schema
            });

            // The parser must be assigned first because the next two lines create delegates from
            // its GetPrefix method, which would fail on a null m_parser.
            m_parser = new Parser(schema, useLegacyWsgId);
            m_filterBuilder = new FilterBuilder(m_parser.GetPrefix, useLegacyWsgId);
            m_orderByBuilder = new Sorter(m_parser.GetPrefix, useLegacyWsgId);
        }

        /// <summary>
        /// Does a dummy request to determine if you have access to the current schema and project ID.
        /// </summary>
        public async Task<bool> CanAccessRepositoryAsync(string repository = null)
        {
            // Queries the MetaSchema ECSchemaDef class rather than the configured schema, so only
            // access to the repository is tested, not to any data class.
            UriBuilder uriBuilder = new UriBuilder(m_wsgUriFactory.Produce(new WSGUriFactory.ProduceIn
            {
                AreaId = repository,
                SchemaName = "MetaSchema",
                ApiObjectClassName = "ECSchemaDef",
            }));

            // Asks for at most two schema definitions whose Name equals the client's schema. One
            // match returns true and none returns false; two matches make SingleOrDefault below
            // throw InvalidOperationException.
            uriBuilder.Query = $"$filter=Name+eq+'{m_parser.Schema}'&$top=2";

            Uri url = uriBuilder.Uri;

            var request = new HttpRequestMessage(HttpMethod.Get, url);

            HttpResponseMessage response = await m_httpClient.SendAsync(request).ConfigureAwait(false);
            string responseText = await response.Content.ReadAsStringAsync().ConfigureAwait(false);

            // ThrowWsgError always throws, so the JSON is parsed only for a success status.
            if (!response.IsSuccessStatusCode)
                ThrowWsgError(responseText);

            JObject results = JObject.Parse(responseText);

            // Reads the "instances" array of the response and checks whether it holds exactly one
            // entry.
            return ((IEnumerable<JToken>)results["instances"]).SingleOrDefault() != null;
        }

        /// <summary>
        /// Register an EC type with the class present in code with a certain class path
        /// </summary>
        /// <param name="t">The type to register</param>
        /// <param name="path">The class's full ECClass path</param>
        public void RegisterType(Type t, string path)
        {
            // The class path recorded here is what GetObjectUrl later gets through GetTypeName to
            // build the URL for that type.
            m_parser.RegisterType(t, path);
        }

        /// <summary>
        /// Gives the URL of the ECClass mapped to the type inside the given repository; an instance
        /// id, when passed, targets a single instance.
        /// </summary>
        private Uri GetObjectUrl(string repository, Type type, string instanceId = null)
        {
            return m_wsgUriFactory.Produce(new WSGUriFactory.ProduceIn()
            {
                AreaId = repository,
                ApiObjectClassName = m_parser.GetTypeName(type),
                ApiObjectInstanceId = instanceId
            });
        }

        #region request / response layer

        /// <summary>
        /// Executes a request message using the injected client service
        /// </summary>
        public async Task<T> ExecuteRequestAsync<T>(ISingleItemRequestMessage<T> request, CancellationToken cancellationToken)
        {
            // The response is attached before GetResponseAsync is awaited because the message
            // builds its result from that response. No status code is checked here; error handling
            // is left to the message.
            var response = await m_httpClient.SendAsync(request.RequestMessage, cancellationToken).ConfigureAwait(false);
            request.SetResponseMessage(response);

            return await request.GetResponseAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Executes a request message using the injected client service
        /// </summary>
        public async Task<IEnumerable<T>> ExecuteRequestAsync<T>(IGetAllRequestMessage<T> request, CancellationToken cancellationToken)
        {
            // Same send, attach, then read sequence, for collection queries whose result is a
            // sequence of T.
            var response = await m_httpClient.SendAsync(request.RequestMessage, cancellationToken).ConfigureAwait(false);
            request.SetResponseMessage(response);

            return await request.GetResponseAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Executes a request message using the injected client service
        /// </summary>
        public async Task<T> ExecuteRequestAsync<T>(ICrudRequestMessage<T> request, CancellationToken cancellationToken)
        {
            // Same sequence for create and update messages, typed by the instance they return.
            var response = await m_httpClient.SendAsync(request.RequestMessage, cancellationToken).ConfigureAwait(false);
            request.SetResponseMessage(response);

            return await request.GetResponseAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Executes a request message using the injected client service
        /// </summary>
        public async Task<object> ExecuteRequestAsync(ICrudRequestMessage request, CancellationToken cancellationToken)
        {
            // Non-generic form, used by DeleteAsync, where no typed result is expected; the result
            // is returned as object.
            var response = await m_httpClient.SendAsync(request.RequestMessage, cancellationToken).ConfigureAwait(false);
            request.SetResponseMessage(response);

            return await request.GetResponseAsync().ConfigureAwait(false);
        }

        /// <summary>
        /// Executes a WSG Batch Multipart Request
        /// </summary>
        public Task<IEnumerable<object>> ExecuteMultipartRequestBtsBatchAsync(IEnumerable<ICrudRequestMessage> requests)
        {
            // Runs with no cancellation.
            return ExecuteMultipartRequestBtsBatchAsync(requests, CancellationToken.None);
        }

        /// <summary>
        /// Executes a WSG Batch Multipart Request with the specified cancellation token
        /// </summary>
        public Task<IEnumerable<object>> ExecuteMultipartRequestBtsBatchAsync(IEnumerable<ICrudRequestMessage> requests, CancellationToken cancellationToken)
        {
            // The bts variant uses the "btsbatch" URL prefix, a multipart/batch body and a plain
            // HttpRequestMessage.
            return ExecuteMultipartRequestAsync(requests, isBtsBatch: true, cancellationToken: cancellationToken);
        }

        /// <summary>
        /// Executes a WSG Batch Multipart Request
        /// </summary>
        public Task<IEnumerable<object>> ExecuteMultipartRequestBatchAsync(IEnumerable<ICrudRequestMessage> requests)
        {
            // Runs with no cancellation.
            return ExecuteMultipartRequestBatchAsync(requests, CancellationToken.None);
        }

        /// <summary>
        /// Executes a WSG Batch Multipart Request with the specified cancellation token
        /// </summary>
        public Task<IEnumerable<object>> ExecuteMultipartRequestBatchAsync(IEnumerable<ICrudRequestMessage> requests, CancellationToken cancellationToken)
        {
            // The plain variant uses the "batch" URL prefix, a multipart/mixed body and a
            // WsgRequestBatchMessage.
            return ExecuteMultipartRequestAsync(requests, isBtsBatch: false, cancellationToken: cancellationToken);
        }

        private async Task<IEnumerable<object>> ExecuteMultipartRequestAsync(IEnumerable<ICrudRequestMessage> requests, bool isBtsBatch, CancellationToken cancellationToken)
        {
            // Both values depend only on isBtsBatch; the prefix goes into the batch URL and the
            // subtype into the multipart Content-Type.
            var wsgBatchPrefix = isBtsBatch ? "btsbatch" : "batch";
            var multipartSubType = isBtsBatch ? "batch" : "mixed";

            // Arrays are used as they are and any other sequence is copied once, so the requests
            // are enumerated a single time and can be indexed below. With zero requests neither
            // branch runs, nothing is sent and an empty result is returned.
            var paramArray = requests as ICrudRequestMessage[] ?? requests.ToArray();

            // Note: It's necessary to avoid using a batch requests if there's only one request because Graph has duplicate operation check logic in place that prevents the first operation
            // of a newly opened data source from successfully committing in a batch request, but it allows it to be successful outside of a batch.
            if (paramArray.Length == 1)
            {
                // The single request is sent to its own URL with its own method, the same way
                // ExecuteRequestAsync does it.
                var request = paramArray.Single();
                var response = await m_httpClient.SendAsync(request.RequestMessage, cancellationToken).ConfigureAwait(false);
                request.SetResponseMessage(response);
            }
            else if (paramArray.Length > 1)
            {
                // This Multipart Request is verbose. Here are some references:
                // https://www.w3.org/Protocols/rfc1341/7_2_Multipart.html
                // https://odata.github.io/WSGWSG-specification/json.html#json-batch-response
                // https://odata.github.io/WSGWSG-specification/json.html#ContentType
                var multipartContent = new MultipartContent(multipartSubType, "batch_" + Guid.NewGuid());
                // Each request becomes one application/http part holding its request line, headers
                // and body. Parts keep the order of paramArray, and the response loop below
                // depends on that order.
                foreach (var request in paramArray)
                {
                    multipartContent.Add(new HttpMessageContent(request.RequestMessage));
                }

                // The batch URL is built from the batch prefix only; the target of each operation
                // is carried inside its part.
                var requestUri = m_wsgUriFactory.ProduceBatchUri(new WSGUriFactory.ProduceIn
                {
                    WsgBatchPrefix = wsgBatchPrefix
                });

                // Both branches give an HttpRequestMessage, so the content and send steps below
                // are shared.
                var multipartRequest = isBtsBatch
                    ? new HttpRequestMessage(HttpMethod.Post, requestUri)
                    : new WsgRequestBatchMessage(HttpMethod.Post, requestUri);

                multipartRequest.Content = multipartContent;

                // The response body is read as multipart without first checking the status code,
                // so a non-multipart error reply fails here instead of reaching the messages.
                var responseContentParts = await (await m_httpClient.SendAsync(multipartRequest, cancellationToken).ConfigureAwait(false)).Content
                    .ReadAsMultipartAsync(cancellationToken)
                    .ConfigureAwait(false);

                // The check runs before any response is attached. On a mismatch no request gets a
                // response, and the whole batch fails with RequestFailedException.
                if (responseContentParts.Contents.Count() != paramArray.Count())
                {
                    throw new RequestFailedException("Response count doesn't match request count");
                }

                // Parts are matched by position: part i is parsed as an HTTP response and attached
                // to request i. For three requests, parts 0, 1 and 2 go to requests 0, 1 and 2.
                for (var i = 0; i < paramArray.Count(); i++)
                {
                    var response = await responseContentParts.Contents[i].ReadAsHttpResponseMessageAsync(cancellationToken).ConfigureAwait(false);
                    paramArray[i].SetResponseMessage(response);
                }
            }

            // Each message, including a single unbatched one, turns its attached response into a
            // result. WhenAll keeps input order, so result i belongs to request i, and it faults
            // if any message faults.
            return await Task.WhenAll(paramArray.Select(async x => await x.GetResponseAsync().ConfigureAwait(false))).ConfigureAwait(false);
        }
        #endregion

        #region Get Functions
        /// <summary>
        /// Runs with no cancellation.
        /// </summary>
        public async Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate,
            Expression<Func<T, object>> propertyAccessExpression)
        {
            return await this.GetAsync(repository, predicate, propertyAccessExpression, CancellationToken.None).ConfigureAwait(false);
        }

        public async Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate,
            Expression<Func<T, object>> propertyAccessExpression, CancellationToken cancellationToken)
        {
            // A null ordering and zero skip and top counts leave $orderby, $skip and $top out of
            // the query.
            return await this.GetAsync(repository, predicate, propertyAccessExpression, null, 0, 0, cancellationToken)
                .ConfigureAwait(false);
        }

        public async Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate,
            Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount, uint topCount)
        {
            // Runs with no cancellation.
            return await this.GetAsync(repository, predicate, propertyAccessExpression, orderbyExpression, skipCount, topCount,
                    CancellationToken.None)
                .ConfigureAwait(false);
        }

        public async Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate, Expression<Func<T, object>> propertyAccessExpression,
            IDictionary<string, string> additionalQueryParameters)
        {
            // Runs with no cancellation.
            return await this.GetAsync(repository, predicate, propertyAccessExpression, additionalQueryParameters, CancellationToken.None)
                .ConfigureAwait(false);
        }

        public async Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate, Expression<Func<T, object>> propertyAccessExpression,
            IDictionary<string, string> additionalQueryParameters, CancellationToken cancellationToken)
        {
            // Like the overload above, sends no ordering and no paging but appends the extra query
            // parameters.
            return await this.GetAsync(repository, predicate, propertyAccessExpression, null, 0, 0, additionalQueryParameters, cancellationToken)
                .ConfigureAwait(false);
        }

        public async Task<T> GetAsync<T>(string repository, string id, Expression<Func<T, object>> propertyAccessExpression, CancellationToken cancellationToken)
        {
            // Sends no extra query parameters.
            return await this.GetAsync(repository, id, propertyAccessExpression, null, cancellationToken).ConfigureAwait(false);
        }
        
        public async Task<T> GetAsync<T>(string repository, string id, Expression<Func<T, object>> propertyAccessExpression, IDictionary<string, string> additionalQueryParameters, CancellationToken cancellationToken)
        {
            // The cast to the interface picks the ISingleItemRequestMessage overload of
            // ExecuteRequestAsync, so the single-instance reading path is used.
            var request = this.GetRequestCore(repository, id, propertyAccessExpression, additionalQueryParameters);
            return await this.ExecuteRequestAsync((ISingleItemRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }

        public async Task<T> GetAsync<T>(string repository, string id, Expression<Func<T, object>> propertyAccessExpression)
        {
            // Runs with no cancellation.
            return await this.GetAsync(repository, id, propertyAccessExpression, CancellationToken.None).ConfigureAwait(false);
        }

        public async Task<T> GetAsync<T>(string repository, string id, IExpressionBuilder<T> expressionBuilder, CancellationToken cancellationToken = default)
        {
            // The builder is later cast to ITreeBuilder, so it has to implement that interface as
            // well, or an InvalidCastException is thrown.
            var request = this.GetRequestCore(repository, id, expressionBuilder);
            return await this.ExecuteRequestAsync((ISingleItemRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }

        public async Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate, Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount,
            uint topCount, CancellationToken cancellationToken)
        {
            // The cast picks the IGetAllRequestMessage overload of ExecuteRequestAsync, so the
            // response is read as a sequence.
            var request = GetRequestCore(repository, propertyAccessExpression, predicate, orderbyExpression, skipCount, topCount, null);
            return await ExecuteRequestAsync((IGetAllRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }

        public async Task<IEnumerable<T>> GetAsync<T>(string repository, Expression<Func<T, bool>> predicate, Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount,
            uint topCount, IDictionary<string, string> additionalQueryParameters, CancellationToken cancellationToken)
        {
            // Same as the overload above, with the extra parameters appended after the paging
            // options.
            var request = GetRequestCore(repository, propertyAccessExpression, predicate, orderbyExpression, skipCount, topCount, additionalQueryParameters);
            return await ExecuteRequestAsync((IGetAllRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }
        #endregion

        #region Get Requests

        /// <summary>
        /// Create a request message for retrieving by id
        /// </summary>
        public ISingleItemRequestMessage<T> GetRequest<T>(string repository, string id)
        {
            // The null is cast to the expression type so the call binds to the expression overload
            // and not the ITreeBuilder overload, both of which would accept an untyped null.
            return GetRequestCore<T>(repository, id, (Expression<Func<T, object>>)null, null);
        }

        /// <summary>
        /// Create a request message for retrieving by id
        /// </summary>
        public ISingleItemRequestMessage<T> GetRequest<T>(string repository, string id, Expression<Func<T, object>> propertyAccessExpression)
        {
            // Builds the message without sending it, so it can be run later or added to a batch.
            return GetRequestCore<T>(repository, id, propertyAccessExpression, null);
        }

        /// <summary>
        /// Create a request message for retrieving by id
        /// </summary>
        public ISingleItemRequestMessage<T> GetRequest<T>(string repository, string id, Expression<Func<T, object>> propertyAccessExpression, IDictionary<string, string> additionalQueryParameters)
        {
            // Builds the message without sending it, with the extra parameters appended to its
            // URL.
            return GetRequestCore(repository, id, propertyAccessExpression, additionalQueryParameters);
        }

        /// <summary>
        /// Create a request message for retrieving all
        /// </summary>
        public IGetAllRequestMessage<T> GetRequest<T>(string repository, Expression<Func<T, bool>> predicate, Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount,
            uint topCount)
        {
            // Builds an unsent collection query; zero skip or top counts leave those options out.
            return GetRequestCore(repository, propertyAccessExpression, predicate, orderbyExpression, skipCount, topCount, null);
        }

        /// <summary>
        /// Create a request message for retrieving all
        /// </summary>
        public IGetAllRequestMessage<T> GetRequest<T>(string repository, Expression<Func<T, bool>> predicate, Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, uint skipCount,
            uint topCount, IDictionary<string, string> additionalQueryParameters)
        {
            // Builds an unsent collection query with extra parameters after the paging options.
            return GetRequestCore(repository, propertyAccessExpression, predicate, orderbyExpression, skipCount, topCount, additionalQueryParameters);
        }

        /// <summary>
        /// The output tree built from the property access expression decides both the select clause
        /// and how the response is read.
        /// </summary>
        private SingleItemRequestMessage<T> GetRequestCore<T>(string repository, string id, Expression<Func<T, object>> propertyAccessExpression, IDictionary<string, string> additionalQueryParameters)
        {
            var treeBuilder = TreeBuilder.CreateForOutput(m_parser.GetPrefix, propertyAccessExpression);
            return this.GetRequestCore<T>(repository, id, treeBuilder, additionalQueryParameters);
        }

        private SingleItemRequestMessage<T> GetRequestCore<T>(string repository, string id, IExpressionBuilder<T> expressionBuilder)
        {
            // Expression builders passed to the public API must also implement ITreeBuilder for
            // this cast to succeed.
            var treeBuilder = (ITreeBuilder)expressionBuilder;
            return this.GetRequestCore<T>(repository, id, treeBuilder, null);
        }

        /// <summary>
        /// The tree builder is stored in the returned message, so the response is read with the
        /// same property shape that was selected in the URL.
        /// </summary>
        private SingleItemRequestMessage<T> GetRequestCore<T>(string repository, string id, ITreeBuilder treeBuilder, IDictionary<string, string> additionalQueryParameters)
        {
            // The id is placed as a path segment after the class URL.
            var uri = new StringBuilder($"{this.GetObjectUrl(repository, typeof(T))}/{id}");
            m_parser.MakeSelect(uri, treeBuilder.ObjNode.JsonNode);
            // Extra parameters come after the select clause, each with a leading '&'. Keys and
            // values are appended as they are, so they must already be URL-encoded.
            if (additionalQueryParameters != null)
            {
                foreach (var param in additionalQueryParameters)
                    uri.Append("&" + param.Key + "=" + param.Value);
            }

            return new GetRequestMessage<T>(uri.ToString(), treeBuilder);
        }

        private GetAllRequestMessage<T> GetRequestCore<T>(string repository, Expression<Func<T, object>> propertyAccessExpression,
            Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount, uint topCount, IDictionary<string, string> additionalQueryParameters)
        {
            var treeBuilder = TreeBuilder.CreateForOutput(m_parser.GetPrefix, propertyAccessExpression);
            return this.GetRequestCore(repository, treeBuilder, predicate, orderbyExpression, skipCount, topCount, additionalQueryParameters);
        }

        /// <summary>
        /// Parameters are appended in a fixed order: select, filter, orderby, skip, top, then any
        /// extras.
        /// </summary>
        private GetAllRequestMessage<T> GetRequestCore<T>(string repository, ITreeBuilder treeBuilder,
            Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
            uint skipCount, uint topCount, IDictionary<string, string> additionalQueryParameters)
        {
            // A collection query uses the class URL with a "!poly" suffix and no instance id.
            var uri =
                new StringBuilder($"{this.GetObjectUrl(repository, typeof(T))}!poly");

            m_parser.MakeSelect(uri, treeBuilder.ObjNode.JsonNode);

            if (predicate != null)
            {
                // Only the predicate body goes to the filter builder; the lambda parameter is
                // dropped.
                uri.Append("&$filter=" + m_filterBuilder.Build(predicate.Body));
            }

            if (orderbyExpression != null)
            {
                // Only the body of the ordering lambda goes to the sort builder.
                uri.Append("&$orderby=" + m_orderByBuilder.Build(orderbyExpression.Body));
            }

            // Zero means the option is omitted, not sent as zero. For example, skip 20 and top 10
            // append "&$skip=20&$top=10", while skip 0 and top 10 append only "&$top=10".
            if (skipCount > 0)
            {
                uri.Append($"&$skip={skipCount}");
            }

            if (topCount > 0)
            {
                uri.Append($"&$top={topCount}");
            }

            // Extras are appended as they are, with no encoding.
            if (additionalQueryParameters != null)
            {
                foreach (var param in additionalQueryParameters)
                    uri.Append("&" + param.Key + "=" + param.Value);
            }

            return new GetAllRequestMessage<T>(uri.ToString(), treeBuilder);
        }

        #endregion

        #region Create Functions
        /// <summary>
        /// Runs with no cancellation.
        /// </summary>
        public async Task<T> CreateAsync<T>(string repositoryId, T input, Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression, bool ignoreNullValues)
        {
            return await this.CreateAsync(repositoryId, input, inExpression, outExpression, ignoreNullValues,
                CancellationToken.None).ConfigureAwait(false);
        }

        public async Task<T> CreateAsync<T>(string repositoryId, T input, Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression, bool ignoreNullValues, CancellationToken cancellationToken)
        {
            // inExpression chooses which properties of input are serialized; outExpression chooses
            // which properties are read back from the response.
            var request = CreateRequestCore(repositoryId, input, inExpression, outExpression, ignoreNullValues);
            return await ExecuteRequestAsync((ISingleItemRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }

        public async Task<T> CreateAsync<T>(string repositoryId, string id, T input, Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression, bool ignoreNullValues, CancellationToken cancellationToken)
        {
            // A non-blank id is written into the request body as the new instance's instanceId.
            var request = CreateRequestCore(repositoryId, id, input, inExpression, outExpression, ignoreNullValues);
            return await ExecuteRequestAsync((ISingleItemRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }

        public async Task<T> CreateAsync<T>(string repositoryId, IExpressionBuilder<T> expressionBuilder,
            Expression<Func<T, object>> outExpression = default,
            bool ignoreNullValues = true,
            CancellationToken cancellationToken = default)
        {
            // Defaults are a null output expression and ignoreNullValues set to true.
            var request = CreateRequestCore(repositoryId, expressionBuilder, outExpression, ignoreNullValues);
            return await this.ExecuteRequestAsync((ISingleItemRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Builds the create message without sending it, so it can be sent later or batched.
        /// </summary>
        public ICreateRequestMessage<T> CreateRequest<T>(string repositoryId, IExpressionBuilder<T> treeBuilder,
            Expression<Func<T, object>> outExpression, bool ignoreNullValues)
        {
            return CreateRequestCore(repositoryId, treeBuilder, outExpression, ignoreNullValues);
        }

        public ICreateRequestMessage<T> CreateRequest<T>(string repositoryId, T input, Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression, bool ignoreNullValues)
        {
            // Builds the create message without sending it.
            return CreateRequestCore(repositoryId, input, inExpression, outExpression, ignoreNullValues);
        }

        private CreateRequestMessage<T> CreateRequestCore<T>(string repositoryId, IExpressionBuilder<T> inExpressionBuilder,
            Expression<Func<T, object>> outExpression = default,
            bool ignoreNullValues = true)
        {
            // Public builders must also implement the internal interface for this cast, since
            // their collected data is read through it.
            var expressionBuilderInternal = (IExpressionBuilderInternal<T>)inExpressionBuilder;
            var outTreeBuilder = TreeBuilder.CreateForOutput(m_parser.GetPrefix, outExpression);
            var jObject = CreateRequestContent(expressionBuilderInternal, ignoreNullValues);

            return this.CreateRequestCore<T>(repositoryId, jObject, outTreeBuilder);
        }

        /// <summary>
        /// Passes a null id, so no instanceId is written into the body.
        /// </summary>
        private CreateRequestMessage<T> CreateRequestCore<T>(string repositoryId, T input,
            Expression<Func<T, object>> inExpression = null,
            Expression<Func<T, object>> outExpression = null,
            bool ignoreNullValues = true)
        {
            return this.CreateRequestCore(repositoryId, null, input, inExpression, outExpression, ignoreNullValues);
        }

        private CreateRequestMessage<T> CreateRequestCore<T>(string repositoryId, string id, T input,
            Expression<Func<T, object>> inExpression = null,
            Expression<Func<T, object>> outExpression = null,
            bool ignoreNullValues = true)
        {
            var inTreeBuilder = TreeBuilder.CreateForInput(m_parser.GetPrefix, inExpression);
            var outTreeBuilder = TreeBuilder.CreateForOutput(m_parser.GetPrefix, outExpression);
            var jObject = CreateRequestContent(input, inTreeBuilder, ignoreNullValues);

            // Blank or whitespace ids are ignored. The indexer overwrites any instanceId already
            // produced by the serializer, and it relies on the body having an "instance" object.
            if (!string.IsNullOrWhiteSpace(id))
            {
                jObject["instance"]["instanceId"] = id;
            }

            return CreateRequestCore<T>(repositoryId, jObject, outTreeBuilder);
        }

        private CreateRequestMessage<T> CreateRequestCore<T>(string repositoryId, JObject jObject, ITreeBuilder outTreeBuilder = null)
        {
            // The create URL names only the class, with no instance id.
            var uri = GetObjectUrl(repositoryId, typeof(T));

            // The nested initializer sets Content on the RequestMessage the constructor already
            // created instead of replacing that message, so its method and URL stay as they were.
            return new CreateRequestMessage<T>(uri.ToString(), outTreeBuilder)
            {
                RequestMessage = {Content = new StringContent(jObject.ToString(), Encoding.UTF8, "application/json") }
            };
        }

        /// <summary>
        /// Every entry collected by the builder is serialized, and the "instance" of entries 1
        /// onward is merged into the first entry's "instance". With three entries, entry 0 gives
        /// the base body and entries 1 and 2 are merged into it. An empty builder fails at index 0.
        /// </summary>
        private JObject CreateRequestContent<T>(IExpressionBuilderInternal<T> inExpressionBuilder, bool ignoreNullValues = true)
        {
            var inContents = inExpressionBuilder.Data.ToArray();
            var firstContent = inContents[0];

            var jsonObj = m_parser.SerializeObject(firstContent.Key, firstContent.Value.ObjNode, Parser.SerializationReason.Create, ignoreNullValues);

            for (var i = 1; i < inExpressionBuilder.Data.Count(); i++)
            {
                var current = inContents[i];
                Parser.Merge((JObject)jsonObj["instance"],
                    m_parser.SerializeObject(current.Key, current.Value.ObjNode, Parser.SerializationReason.Create, ignoreNullValues)["instance"]);
            }

            return jsonObj;
        }

        private JObject CreateRequestContent<T>(T input, ITreeBuilder inTreeBuilder, bool ignoreNullValues = true)
        {
            // Serializes only what the input tree selects, for the create case.
            return m_parser.SerializeObject<T>(input, inTreeBuilder.ObjNode, Parser.SerializationReason.Create, ignoreNullValues);
        }

        #endregion

        #region Update Functions
        public async Task<T> UpdateAsync<T>(string repositoryId, string instanceId, T input,
            Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression,
            bool ignoreNullValues, CancellationToken cancellationToken)
        {
            // The update body carries the instanceId, and the URL also names the instance.
            var request = UpdateRequestCore(repositoryId, instanceId, input, inExpression, outExpression,
                ignoreNullValues);

            return await ExecuteRequestAsync((ISingleItemRequestMessage<T>)request, cancellationToken).ConfigureAwait(false);
        }

        public async Task<T> UpdateAsync<T>(string repositoryId, string instanceId, T input,
            Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression,
            bool ignoreNullValues)
        {
            // Runs with no cancellation.
            return await this.UpdateAsync(repositoryId, instanceId, input, inExpression, outExpression, ignoreNullValues,
                CancellationToken.None).ConfigureAwait(false);
        }

        public ICrudRequestMessage<T> UpdateRequest<T>(string repositoryId, string instanceId, T input,
            Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression,
            bool ignoreNullValues)
        {
            // Builds the update message without sending it, so it can be batched.
            return UpdateRequestCore(repositoryId, instanceId, input, inExpression, outExpression, ignoreNullValues);
        }

        private UpdateRequestMessage<T> UpdateRequestCore<T>(string repositoryId, string instanceId, T input, Expression<Func<T, object>> inExpression,
            Expression<Func<T, object>> outExpression, bool ignoreNullValues)
        {
            // The input tree limits which properties are sent; the output tree shapes how the
            // response is read.
            var inTreeBuilder = TreeBuilder.CreateForInput(m_parser.GetPrefix, inExpression);
            var outTreeBuilder = TreeBuilder.CreateForOutput(m_parser.GetPrefix, outExpression);
            var jObject = UpdateRequestContent(instanceId, input, inTreeBuilder, ignoreNullValues);

            return UpdateRequestCore<T>(repositoryId, instanceId, jObject, outTreeBuilder);
        }

        private UpdateRequestMessage<T> UpdateRequestCore<T>(string repositoryId, string instanceId, JObject jObject, ITreeBuilder outTreeBuilder)
        {
            // Unlike create, the update URL includes the instance id.
            var uri = this.GetObjectUrl(repositoryId, typeof(T), instanceId);

            // Same nested initializer as create: Content is set on the existing RequestMessage.
            return new UpdateRequestMessage<T>(uri.ToString(), outTreeBuilder)
            {
                RequestMessage = { Content = new StringContent(jObject.ToString(), Encoding.UTF8, "application/json") }
            };
        }

        private JObject UpdateRequestContent<T>(string id, T input, ITreeBuilder inTreeBuilder, bool ignoreNullValues)
        {
            // Serialized with the Update reason; instanceId is then added to the "instance"
            // object. JObject.Add throws if the serializer already wrote an instanceId property,
            // unlike the create path, which overwrites it through the indexer.
            var jsonObj = m_parser.SerializeObject(input, inTreeBuilder.ObjNode, Parser.SerializationReason.Update, ignoreNullValues);
            ((JObject)jsonObj["instance"]).Add(new JProperty("instanceId", id));

            return jsonObj;
        }
        #endregion

        #region Delete Functions

        public async Task DeleteAsync<T>(string repository, string id)
        {
            // Runs with no cancellation.
            await this.DeleteAsync<T>(repository, id, CancellationToken.None).ConfigureAwait(false);
        }

        public async Task DeleteAsync<T>(string repository, string id, CancellationToken cancellationToken)
        {
            var request = DeleteRequestCore<T>(repository, id);
            // The cast picks the non-generic ExecuteRequestAsync; the returned object is
            // discarded, and only a fault from sending or reading is surfaced.
            await ExecuteRequestAsync((ICrudRequestMessage)request, cancellationToken).ConfigureAwait(false);
        }

        public IDeleteRequestMessage<T> DeleteRequest<T>(string repository, string id)
        {
            // Builds the delete message without sending it, so it can be batched.
            return DeleteRequestCore<T>(repository, id);
        }

        private DeleteRequestMessage<T> DeleteRequestCore<T>(string repository, string id)
        {
            // The delete URL names both the class and the instance; the message carries no body
            // and no output tree.
            var uri = GetObjectUrl(repository, typeof(T), id);
            return new DeleteRequestMessage<T>(uri.ToString());
        }
        #endregion
    }
}
