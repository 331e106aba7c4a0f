/*
 * Wraps an HttpClient around a remote repository service. Typed queries, creates, updates and
 * deletes become HTTP requests: LINQ expressions and tree builders turn into request URLs with
 * select, $filter, $orderby, $skip and $top clauses, or into JSON bodies. Public methods either
 * run a request at once or return a request-message object that can be run later, alone or inside
 * a multipart batch. Execution attaches an Authorization value, Accept-Language and client-version
 * headers, sends with a short retry on socket errors, and turns non-success replies into thrown
 * errors. One parser, filled by RegisterType and read by every URL and body builder, is the state
 * all paths share.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Bentley.Bts.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using SupplyChain.Authentication;
using SupplyChain.Authentication.TokenProviders;

namespace WSGSharp
{
    /// <summary>
    /// The client is itself the HttpClient, so BaseAddress, the handler pipeline and SendAsync
    /// belong to this object; the request builders below take BaseAddress as the root of every URL
    /// they produce.
    /// </summary>
    public class Client : HttpClient
    {
        /// <summary>
        /// Scope string passed to the token provider on every provider lookup; it is never sent as
        /// a header itself.
        /// </summary>
        private const string c_oidcTokenScope = "openid email projectwise-deliverables-management-service";

        /// <summary>
        /// When set, it adds a product name/version entry to the User-Agent header of every request
        /// sent through Send, SendAsync or SendWithRetriesAsync; when null, no entry is added.
        /// </summary>
        private ProductInfo m_currentProductInfo;
        /// <summary>
        /// Shared by the filter builder, the sorter and every tree builder through its GetPrefix
        /// delegate; it also knows the schema and the registered type-to-class mappings.
        /// </summary>
        private Parser m_parser;
        private FilterBuilder m_filter;
        private Sorter m_sorter;
        /// <summary>
        /// Built from BaseAddress; its Base64 form is the last fallback for the Authorization
        /// header when neither an explicit token nor a provider token is available.
        /// </summary>
        private Token m_token;
        /// <summary>
        /// The integer version given to the constructor, stored as text because it is written
        /// straight into the ClientLibraryVersion header.
        /// </summary>
        private string m_version;
        /// <summary>
        /// Passed to every output-side and query-side TreeBuilder; the input-side builders for
        /// create, update and delete pass true instead.
        /// </summary>
        private bool m_buildMinimalTree;

        /// <summary>
        /// Uses the default HttpClient handler. Use the other constructor when traffic has to go
        /// through a proxy.
        /// </summary>
        public Client(string url, string repository, string schema, int version, ProductInfo currentProductInfo, ITokenProvider tokenProvider = null, bool buildMinimalTree = false)
        {
            Initialize(url, repository, schema, version, currentProductInfo, tokenProvider, buildMinimalTree);
        }

        /// <summary>
        /// Builds a pipeline in which ProxyHttpMessageHandler wraps a plain HttpClientHandler and
        /// hands it to the HttpClient base. Setup after that is the same as in the other
        /// constructor.
        /// </summary>
        public Client(string url, string repository, string schema, int version, ProductInfo currentProductInfo, IHttpProxy httpProxy, ITokenProvider tokenProvider = null, bool buildMinimalTree = false) : base(HttpClientFactory.CreatePipeline(new HttpClientHandler(), new DelegatingHandler[] { new ProxyHttpMessageHandler(httpProxy) }))
        {
            Initialize(url, repository, schema, version, currentProductInfo, tokenProvider, buildMinimalTree);
        }

        /// <summary>
        /// Shared setup for both constructors. It has to run before any request is built, because
        /// every builder reads m_parser, BaseAddress and Repository.
        /// </summary>
        private void Initialize(string url, string repository, string schema, int version, ProductInfo currentProductInfo, ITokenProvider tokenProvider, bool buildMinimalTree)
        {
            // new Uri throws on a malformed or relative url, so a bad address fails at
            // construction rather than on the first request.
            BaseAddress = new Uri(url);
            Repository = repository;
            m_parser = new Parser(schema, true);
            // The filter builder and sorter receive the parser's GetPrefix method, not a copy of
            // its data, so names in $filter and $orderby are prefixed the same way as names in the
            // select clause.
            m_filter = new FilterBuilder(m_parser.GetPrefix, true);
            m_sorter = new Sorter(m_parser.GetPrefix, true);
            m_token = new Token(BaseAddress);
            m_tokenProvider = tokenProvider;
            m_version = version.ToString();
            m_currentProductInfo = currentProductInfo;
            m_buildMinimalTree = buildMinimalTree;
        }

        /// <summary>
        /// Blocking send used by every synchronous execute path. Headers are added once, before the
        /// loop, so a retry does not add ClientLibraryVersion or User-Agent a second time.
        /// </summary>
        private HttpResponseMessage Send(HttpRequestMessage request)
        {
            request.Headers.Add("ClientLibraryVersion", m_version);
            if (m_currentProductInfo != null)
                request.Headers.UserAgent.Add(new ProductInfoHeaderValue(m_currentProductInfo.Name, m_currentProductInfo.Version));

            // Counts socket failures. With the post-increment test below, failures seen at counts
            // 0 through 4 are retried, five retries in all. The sixth failure sees 5 < 5 as false,
            // leaves attempts at 6 and throws "Tried 6 times".
            var attempts = 0;

            while (true)
            {
                HttpResponseMessage response;

                try
                {
                    // AsyncBridge.Await blocks the calling thread until the base HttpClient send
                    // completes.
                    response = AsyncBridge.Await(() => base.SendAsync(request));

                    // A non-success status is not returned to the caller. The body is read as text
                    // and handed to ThrowWsgError, which always throws.
                    if (!response.IsSuccessStatusCode)
                        ThrowWsgError(response.Content.ReadAsStringAsync().Result);
                }
                catch (System.Net.Sockets.SocketException ex)
                {
                    // The wait is a fixed 100 ms with no backoff, so at most about 500 ms is spent
                    // waiting before giving up.
                    if (attempts++ < 5)
                    {
                        Task.Delay(100).Wait();
                        continue;
                    }

                    throw new RequestFailedException($"Failed to send the request. Tried {attempts} times.", ex);
                }
                catch (HttpRequestException ex)
                {
                    // Other HTTP transport failures are not retried; they are wrapped once in
                    // RequestFailedException with the original as inner exception.
                    throw new RequestFailedException("Failed to send the request.", ex);
                }

                return response;
            }
        }

        /// <summary>
        /// Overrides HttpClient.SendAsync to 1) handle exceptions and 2) retry on socket errors
        /// </summary>
        public override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            // Asynchronous twin of Send with the same header, retry and error rules. It overrides
            // HttpClient.SendAsync, so CreateAsync and any caller using the client as a plain
            // HttpClient go through it.
            request.Headers.Add("ClientLibraryVersion", m_version);
            if (m_currentProductInfo != null)
                request.Headers.UserAgent.Add(new ProductInfoHeaderValue(m_currentProductInfo.Name, m_currentProductInfo.Version));

            var attempts = 0;

            while (true)
            {
                HttpResponseMessage response;

                try
                {
                    response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

                    if (!response.IsSuccessStatusCode)
                        ThrowWsgError(await response.Content.ReadAsStringAsync().ConfigureAwait(false));
                }
                catch (System.Net.Sockets.SocketException ex)
                {
                    if (attempts++ < 5)
                    {
                        // This delay does not take the cancellation token, so cancelling during
                        // the 100 ms wait has no effect until the next send, which does receive
                        // the token.
                        await Task.Delay(TimeSpan.FromMilliseconds(100)).ConfigureAwait(false);
                        continue;
                    }

                    throw new RequestFailedException($"Failed to send the request. Tried {attempts} times.", ex);
                }
                catch (HttpRequestException ex)
                {
                    throw new RequestFailedException("Failed to send the request.", ex);
                }

                return response;
            }
        }

        /// <summary>
        /// Used inside the assembly by callers that already hold a token string. Besides the usual
        /// headers it adds Authorization and an Accept-Language built from the current UI culture,
        /// and its retry delay does observe the cancellation token.
        /// </summary>
        internal async Task<HttpResponseMessage> SendWithRetriesAsync(HttpRequestMessage request, string authenticationToken, CancellationToken cancellationToken = default(CancellationToken))
        {
            // StringWithQualityHeaderValue.Parse throws a FormatException if the culture name is
            // not valid header text; the invariant culture's name is empty.
            request.Headers.AcceptLanguage.Add(StringWithQualityHeaderValue.Parse(CultureInfo.CurrentUICulture.Name));
            request.Headers.Add("Authorization", authenticationToken);
            request.Headers.Add("ClientLibraryVersion", m_version);
            if (m_currentProductInfo != null)
                request.Headers.UserAgent.Add(new ProductInfoHeaderValue(m_currentProductInfo.Name, m_currentProductInfo.Version));

            var attempts = 0;

            while (true)
            {
                HttpResponseMessage response;

                try
                {
                    response = await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

                    if (!response.IsSuccessStatusCode)
                        ThrowWsgError(await response.Content.ReadAsStringAsync().ConfigureAwait(false));
                }
                catch (System.Net.Sockets.SocketException ex)
                {
                    if (attempts++ < 5)
                    {
                        await Task.Delay(100, cancellationToken).ConfigureAwait(false);
                        continue;
                    }

                    throw new RequestFailedException($"Failed to send the request. Tried {attempts} times.", ex);
                }
                catch (HttpRequestException ex)
                {
                    throw new RequestFailedException("Failed to send the request.", ex);
                }
                return response;
            }

        }

        private string GetObjectUrl(Type type, string repositoryId)
        {
            return $"{BaseAddress.AbsoluteUri}v2.4/Repositories/{repositoryId ?? Repository}/{m_parser.Schema}/{m_parser.GetTypeName(type)}";
        }

        /// <summary>
        /// Extracts a repository id from a URI.
        /// </summary>
        public static string GetRepositoryIdFromUri(Uri uri)
        {
            return uri.Segments[3].Replace("/", "");
        }

        /// <summary>
        /// Finds which repository a request targets. For a batch request the answer comes from the
        /// first part inside the multipart body; for any other request it comes from the request's
        /// own URI.
        /// </summary>
        public static async Task<string> TryExtractRepositoryAsync(HttpRequestMessage request, CancellationToken cancellationToken)
        {
            try
            {
                // The path is lowercased before the test, so "$BTSBATCH" and "$btsbatch" are
                // treated alike.
                if (request.RequestUri.AbsolutePath.ToLower().Contains("$btsbatch"))
                {
                    var multipartContent = await request.Content.ReadAsMultipartAsync(cancellationToken).ConfigureAwait(false);
                    // Only the first part is inspected, so a batch is assumed to carry one
                    // repository. First throws on an empty batch, and the catch below turns that
                    // into null.
                    var firstRequestMessage = await multipartContent.Contents.First().ReadAsHttpRequestMessageAsync(cancellationToken).ConfigureAwait(false);
                    return GetRepositoryIdFromUri(firstRequestMessage.RequestUri);
                }

                return GetRepositoryIdFromUri(request.RequestUri);
            }
            catch
            {
                // Any failure is swallowed: a missing Content, unreadable multipart, no parts or
                // too few URI segments all yield null rather than an exception.
                return null;
            }
        }

        /// <summary>
        /// Registers a type with the client and associates it with a WSG schema/class path.
        /// </summary>
        public void RegisterType(Type t, string path)
        {
            // Registrations go into the shared parser, so they affect type names, prefixes and
            // serialization for every request built afterward.
            m_parser.RegisterType(t, path);
        }

        /// <summary>
        /// Creates an instance of a class inheriting from <see cref="IExpressionBuilder{T}"/>
        /// </summary>
        /// <typeparam name="T">Type of object for which to create an expression builder</typeparam>
        /// <remarks>Types should inherit from <see cref="TreeBuilder{T}"/> to access added functionality.</remarks>
        public IExpressionBuilder<T> CreateExpressionBuilder<T>()
        {
            // The builder receives the parser's GetPrefix, so paths it records use the same
            // prefixes as the client's own select and filter clauses. The Get, Create and Update
            // overloads that take an IExpressionBuilder cast it back to TreeBuilder<T>.
            return new TreeBuilder<T>(m_parser.GetPrefix);
        }

        /// <summary>
        /// Always throws. When the body deserializes as a server error, the thrown exception is an
        /// Error carrying that payload, including the ErrorId checked elsewhere; otherwise a plain
        /// Exception with the raw body text is thrown.
        /// </summary>
        internal static void ThrowWsgError(string errorText)
        {
            Error error;

            try
            {
                error = new Error(JsonConvert.DeserializeObject<WSGServerError>(errorText));
            }
            catch
            {
                // Reached when the body is not JSON of the expected shape, for example an HTML
                // error page. The caller then gets a general Exception instead of Error, so catch
                // (Error) handlers do not see it.
                throw new Exception(errorText);
            }

            throw error;
        }

        /// <summary>
        /// Gets the repository name that data is being retrieved from.
        /// </summary>
        public string Repository { get; private set; }

        /// <summary>
        /// Gets the security token used to access the server.
        /// </summary>
        public IToken Token
        {
            // Exposes the token built from BaseAddress; it is the same object whose Base64 value
            // is used as the last Authorization fallback.
            get { return m_token; }
        }

        /// <summary>
        /// Optional. When null, the provider step of each Authorization fallback chain yields null
        /// and the chain moves on to Token.Base64.
        /// </summary>
        private ITokenProvider m_tokenProvider { get; set; }

        /// <summary>
        /// Blocks on the provider with CancellationToken.None, so a slow provider stalls the caller
        /// with no way to cancel. A provider is asked for a token on every request that gets no
        /// explicit token.
        /// </summary>
        private AuthenticationToken GetAuthTokenFromProvider()
        {
            return m_tokenProvider == null ? null : AsyncBridge.Await(() => m_tokenProvider.GetTokenAsync(c_oidcTokenScope, CancellationToken.None));
        }

        /// <summary>
        /// Runs a single-item request synchronously. Authorization is picked in order: explicit
        /// token, then provider token, then Token.Base64. The request object parses the response
        /// body into T.
        /// </summary>
        private T ExecuteSingleItemRequest<T>(SingleItemRequestMessage<T> req, string authenticationToken)
        {
            var authToken = authenticationToken ?? GetAuthTokenFromProvider()?.TokenValue ?? Token.Base64;
            req.RequestMessage.Headers.Add("Authorization", authToken);
            req.RequestMessage.Headers.Add("Accept-Language", System.Globalization.CultureInfo.CurrentUICulture.Name);

            try
            {
                var resp = Send(req.RequestMessage);
                // ParseResponse returns object; the cast to T throws InvalidCastException if the
                // request object produced a different type.
                return (T)req.ParseResponse(resp.Content);
            }
            catch (HttpRequestException)
            {
                throw;
            }
            catch (Error e)
            {
                // A GET whose server error id is "InstanceNotFound" is treated as "no such item"
                // and yields default(T), null for reference types. Other errors, and that same
                // error id on a non-GET, propagate.
                if (req.RequestMessage.Method.Equals(HttpMethod.Get) && e.ErrorId != null && e.ErrorId.Equals("InstanceNotFound"))
                    return default(T);

                throw;
            }
        }

        /// <summary>
        /// Same header and send path as ExecuteSingleItemRequest, but with no InstanceNotFound
        /// handling. Any server error propagates instead of producing an empty sequence.
        /// </summary>
        private IEnumerable<T> ExecuteGetAllRequest<T>(GetAllRequestMessage<T> req, string authenticationToken)
        {
            var authToken = authenticationToken ?? GetAuthTokenFromProvider()?.TokenValue ?? Token.Base64;
            req.RequestMessage.Headers.Add("Authorization", authToken);
            req.RequestMessage.Headers.Add("Accept-Language", System.Globalization.CultureInfo.CurrentUICulture.Name);

            try
            {
                var resp = Send(req.RequestMessage);
                // ParseResponse's object result is cast to IEnumerable<T>; whether that sequence
                // is materialized depends on the request message class.
                return (IEnumerable<T>)req.ParseResponse(resp.Content);
            }
            catch (HttpRequestException)
            {
                throw;
            }
        }

        /// <summary>
        /// Runs one or more prepared requests and returns each request's Response in input order. A
        /// single request is sent directly. Two or more are packed into one multipart batch POST,
        /// and each part of the reply is handed back to the request at the same position.
        /// </summary>
        public IEnumerable<object> ExecuteMultipartRequest(IEnumerable<ICrudRequestMessage> requests, string authenticationToken)
        {
            // Materializes the input once, so the sequence is not enumerated several times. An
            // ICollection is used as is.
            var reqs = requests as ICollection<ICrudRequestMessage> ?? requests.ToArray();
            // True for exactly one request. An empty input also enters this branch, and First then
            // throws InvalidOperationException.
            if (!reqs.Skip(1).Any())
            {
                var req = reqs.First();
                var authToken = authenticationToken ?? GetAuthTokenFromProvider()?.TokenValue ?? Token.Base64;
                req.RequestMessage.Headers.Add("Authorization", authToken);
                req.RequestMessage.Headers.Add("Accept-Language", System.Globalization.CultureInfo.CurrentUICulture.Name);

                try
                {
                    var resp = Send(req.RequestMessage);
                    req.SetResponseMessage(resp);
                }
                catch (HttpRequestException)
                {
                    throw;
                }
                catch (Error error)
                {
                    // Mirrors ExecuteSingleItemRequest: only a GET that fails with
                    // "InstanceNotFound" is tolerated; every other error is rethrown.
                    if (!req.RequestMessage.Method.Equals(HttpMethod.Get) || error.ErrorId == null || !error.ErrorId.Equals("InstanceNotFound"))
                        throw;

                    // The single request's SetResponseMessage is never called here, so the caller
                    // receives a one-element array holding null instead of the request's Response.
                    return new object[1];
                }
            }
            else
            {
                // A random boundary suffix keeps batch boundaries distinct between calls. Each
                // request is embedded whole, headers included, as an application/http part.
                var content = new MultipartContent("batch", "batch_" + Guid.NewGuid());
                foreach (var r in reqs)
                    content.Add(new HttpMessageContent(r.RequestMessage));
                // Only the outer batch request gets Authorization and Accept-Language here;
                // headers already set on the inner requests travel inside their parts unchanged.
                var request = new HttpRequestMessage(HttpMethod.Post, $"{BaseAddress.AbsoluteUri}v2.4/$btsbatch") { Content = content };
                var authToken = authenticationToken ?? GetAuthTokenFromProvider()?.TokenValue ?? Token.Base64;
                request.Headers.Add("Authorization", authToken);
                request.Headers.Add("Accept-Language", System.Globalization.CultureInfo.CurrentUICulture.Name);

                var response = Send(request);
                // Blocks on reading the multipart reply. A batch reply is expected to carry parts
                // in the same order as the requests.
                var respMultipart = response.Content.ReadAsMultipartAsync().Result;
                int i = 0;
                foreach (var r in reqs)
                {
                    // Parts are matched to requests purely by position. If the reply has fewer
                    // parts than requests, this indexer throws before the count check below runs.
                    var respMessage = respMultipart.Contents[i].ReadAsHttpResponseMessageAsync().Result;
                    r.SetResponseMessage(respMessage);
                    i++;
                }
                // After every request has been given a part, this rejects a reply that carries
                // more parts than there were requests.
                if (respMultipart.Contents.Count != i)
                    throw new RequestFailedException("Response count doesn't match request count");
            }

            // Select is lazy, so each request's Response is read when the caller enumerates the
            // result, not at this point.
            return reqs.Select(x => x.Response);
        }

        #region Download 

        #region Synchronous Methods

        /// <summary>
        /// Fetches one item matching the predicate. The query uses $filter with no $top, and the
        /// GetRequestMessage decides how a reply with several or zero matches becomes T.
        /// </summary>
        public T Get<T>(Expression<Func<T, bool>> predicate, string repositoryId, string authenticationToken)
        {
            var req = GetRequestInternal(null, predicate, repositoryId);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        public T Get<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string repositoryId, string authenticationToken)
        {
            var req = GetRequestInternal(propertyAccessExpression, predicate, repositoryId);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        public T Get<T>(string id, Expression<Func<T, object>> propertyAccessExpression, string repositoryId, string authenticationToken)
        {
            var req = GetRequestInternal(id, propertyAccessExpression, repositoryId);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        public T Get<T>(string id, IExpressionBuilder<T> treeBuilder, string repositoryId, string authenticationToken)
        {
            var req = GetRequestInternal(id, treeBuilder, repositoryId);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        public T Get<T>(string id, string repositoryId, string authenticationToken)
        {
            // The cast picks the id-plus-expression overload of GetRequestInternal; with a null
            // expression the tree builder gets nothing to narrow the select.
            var req = GetRequestInternal<T>(id, (Expression<Func<T, object>>)null, repositoryId); 
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        #endregion

        #region GetRequest

        /// <summary>
        /// Request-only counterparts of the Get overloads: they build the message but send nothing,
        /// so the caller can run it through ExecuteMultipartRequest or elsewhere.
        /// </summary>
        public ISingleItemRequestMessage<T> GetRequest<T>(Expression<Func<T, bool>> predicate, string repositoryId)
        {
            return GetRequestInternal(null, predicate, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest<T>(Expression<Func<T, object>> propertyAccessExpression, string repositoryId)
        {
            return GetRequestInternal(propertyAccessExpression, null, repositoryId);
   
        }

        public ISingleItemRequestMessage<T> GetRequest<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string repositoryId)
        {
            return GetRequestInternal(propertyAccessExpression, predicate, repositoryId);
        }

        /// <summary>
        /// Reuses the GetAll URL builder with no ordering and zero skip/top, so neither clause is
        /// appended; only the response parsing differs from GetAll.
        /// </summary>
        private GetRequestMessage<T> GetRequestInternal<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string repositoryId)
        {
            string uri; TreeBuilder treeBuilder;
            BuildForGetRequest(propertyAccessExpression, predicate, null, repositoryId, 0, 0, out treeBuilder, out uri);
            return new GetRequestMessage<T>(uri, treeBuilder);
        }
        public ISingleItemRequestMessage<T> GetRequest<T>(string id, string repositoryId)
        {
            return GetRequestInternal<T>(id, (Expression<Func<T, object>>)null, repositoryId);
        }

        public ISingleItemRequestMessage<T> GetRequest<T>(string id, Expression<Func<T, object>> propertyAccessExpression, string repositoryId)
        {
            return GetRequestInternal(id, propertyAccessExpression, repositoryId);
        }

        /// <summary>
        /// Looks an item up by id through a filter clause rather than a "/&lt;id&gt;" path segment,
        /// and selects the properties named by the optional expression.
        /// </summary>
        private SingleItemRequestMessage<T> GetRequestInternal<T>(string id, Expression<Func<T, object>> propertyAccessExpression, string repositoryId)
        {
            // The tree built from the expression drives the select clause, and it is also handed
            // to the request message for parsing the response.
            var treeBuilder = new TreeBuilder(m_parser.GetPrefix, m_buildMinimalTree);
            treeBuilder.BuildSyntaxTree(propertyAccessExpression);

            var url = new StringBuilder(GetObjectUrl(typeof(T), repositoryId));
            m_parser.MakeSelect(url, treeBuilder.ObjNode.JsonNode);
            // The id is inserted between single quotes exactly as given, with no escaping, after
            // whatever select text MakeSelect appended.
            url.Append(" & $filter=$id eq '" + id + "'");

            return new GetRequestMessage<T>(url.ToString(), treeBuilder);
        }

        /// <summary>
        /// Looks an item up by putting the id in the path, and selects the properties recorded in a
        /// caller-supplied builder.
        /// </summary>
        private SingleItemRequestMessage<T> GetRequestInternal<T>(string id, IExpressionBuilder<T> treeBuilder, string repositoryId)
        {
            // The cast throws InvalidCastException if the builder did not come from
            // CreateExpressionBuilder or otherwise derive from TreeBuilder<T>.
            var builder = (TreeBuilder<T>)treeBuilder;
            var url = new StringBuilder($"{GetObjectUrl(typeof(T), repositoryId)}/{id}");
            m_parser.MakeSelect(url, builder.ObjNode.JsonNode);

            return new GetRequestMessage<T>(url.ToString(), builder);
        }
        #endregion

        #region GetAll

        /// <summary>
        /// Fetches every item of T from the repository, paged by skipCount and topCount. A value of
        /// 0 for either leaves that clause out, so 0/0 asks for everything the server will return.
        /// </summary>
        public IEnumerable<T> GetAll<T>(string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(null, null, null, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }
        public IEnumerable<T> GetAll<T>(Expression<Func<T, bool>> predicate, string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(null, predicate, null, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }

        public IEnumerable<T> GetAll<T>(Expression<Func<T, object>> propertyAccessExpression, string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(propertyAccessExpression, null, null, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }

        public IEnumerable<T> GetAll<T>(Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(null, null, orderbyExpression, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }

        public IEnumerable<T> GetAll<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(propertyAccessExpression, predicate, null, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }

        public IEnumerable<T> GetAll<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(propertyAccessExpression, null, orderbyExpression, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }

        public IEnumerable<T> GetAll<T>(Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(null, predicate, orderbyExpression, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }

        public IEnumerable<T> GetAll<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0, string authenticationToken = null)
        {
            var req = GetAllRequestInternal<T>(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount);
            return ExecuteGetAllRequest(req, authenticationToken);
        }

        /// <summary>
        /// Request-only counterparts of the GetAll overloads. Each builds a GetAllRequestMessage
        /// through the same URL builder without sending it.
        /// </summary>
        public IGetAllRequestMessage<T> GetAllRequest<T>(string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(null, null, null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest<T>(Expression<Func<T, bool>> predicate, string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(null, predicate, null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest<T>(Expression<Func<T, object>> propertyAccessExpression, string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(propertyAccessExpression, null, null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest<T>(Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(null, null, orderbyExpression, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(propertyAccessExpression, predicate, null, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(propertyAccessExpression, null, orderbyExpression, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest<T>(Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(null, predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

        public IGetAllRequestMessage<T> GetAllRequest<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount = 0, uint topCount = 0)
        {
            return GetAllRequestInternal<T>(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount);
        }

        /// <summary>
        /// Single URL builder for all query-style reads. Clauses are appended in fixed order:
        /// select, $filter, $orderby, $skip, $top. With a predicate, skip 10 and top 5, the URL
        /// ends in " &amp; $filter=… &amp; $skip=10 &amp; $top=5".
        /// </summary>
        private void BuildForGetRequest<T>(Expression<Func<T, object>> propertyAccessExpression, Expression<Func<T, bool>> predicate, Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression, string repositoryId, uint skipCount, uint topCount, out TreeBuilder treeBuilder, out string uri)
        {
            // Also returned through the out parameter, because the request message reuses the tree
            // for parsing what the server sends back.
            treeBuilder = new TreeBuilder(m_parser.GetPrefix, m_buildMinimalTree);
            treeBuilder.BuildSyntaxTree(propertyAccessExpression);

            var url = new StringBuilder(GetObjectUrl(typeof(T), repositoryId));
            m_parser.MakeSelect(url, treeBuilder.ObjNode.JsonNode);

            // A null predicate or ordering adds no clause at all; the builders write their
            // translated text straight into the shared StringBuilder after the clause name.
            if (predicate != null)
            {
                url.Append(" & $filter=");
                m_filter.Build(predicate.Body, url);
            }
            if (orderbyExpression != null)
            {
                url.Append(" & $orderby=");
                m_sorter.Build(orderbyExpression.Body, url);
            }

            // The counts are uint, so negative values cannot occur; 0 is the "not set" value and
            // omits the clause.
            if (skipCount > 0)  url.AppendFormat(" & $skip={0}", skipCount);
            if (topCount > 0)   url.AppendFormat(" & $top={0}", topCount);

            uri = url.ToString();
        }

        /// <summary>
        /// Thin wrapper that runs the shared URL builder and packages the resulting URI and tree
        /// into a GetAllRequestMessage.
        /// </summary>
        private GetAllRequestMessage<T> GetAllRequestInternal<T>(Expression<Func<T, object>> propertyAccessExpression,
                                                                 Expression<Func<T, bool>> predicate,
                                                                 Expression<Func<IEnumerable<T>, IOrderedEnumerable<T>>> orderbyExpression,
                                                                 string repositoryId,
                                                                 uint skipCount,
                                                                 uint topCount)
        {
            string uri; TreeBuilder treeBuilder;
            BuildForGetRequest(propertyAccessExpression, predicate, orderbyExpression, repositoryId, skipCount, topCount, out treeBuilder, out uri);
            return new GetAllRequestMessage<T>(uri, treeBuilder);
        }
        #endregion

        #endregion

        #region Create

        #region Sync

        /// <summary>
        /// Creates an item whose body comes from a builder's recorded values. The outExpression
        /// limits which properties are parsed from the reply; without it the reply is read against
        /// the full reflected shape of T.
        /// </summary>
        public T Create<T>(IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string repositoryId, string authenticationToken, bool ignoreNullValues = true)
        {
            var req = CreateRequestInternal(treeBuilder, outExpression, repositoryId, ignoreNullValues);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        /// <summary>
        /// Serializes every reflected property of input. With ignoreNullValues true, which is the
        /// default, null properties are left out of the body.
        /// </summary>
        public T Create<T>(T input, string repositoryId = null, string authenticationToken = null, bool ignoreNullValues = true)
        {
            return Create(input, null, null, repositoryId, authenticationToken, ignoreNullValues);

        }
        public T Create<T>(T input, Expression<Func<T, object>> inExpression, string repositoryId, string authenticationToken, bool ignoreNullValues = true)
        {
            return Create(input, inExpression, null, repositoryId, authenticationToken, ignoreNullValues);
        }

        public T Create<T>(T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string repositoryId = null, string authenticationToken = null, bool ignoreNullValues = true)
        {
            var req = CreateRequestInternal(input, inExpression, outExpression, repositoryId, ignoreNullValues);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        #endregion

        #region Async

        /// <summary>
        /// Asynchronous create. It goes through the SendAsync override, so retries and error
        /// throwing match the synchronous path. Unlike ExecuteSingleItemRequest, a server error is
        /// never turned into a default value.
        /// </summary>
        public async Task<T> CreateAsync<T>(T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string repositoryId = null, string authenticationToken = null, bool ignoreNullValues = true, CancellationToken cancellationToken = default(CancellationToken))
        {
            var req = CreateRequestInternal(input, inExpression, outExpression, repositoryId, ignoreNullValues);
            // Same fallback chain as the synchronous paths, though the provider lookup still
            // blocks this async method on AsyncBridge.
            req.RequestMessage.Headers.Add("Authorization", authenticationToken ?? GetAuthTokenFromProvider()?.TokenValue ?? Token.Base64);
            req.RequestMessage.Headers.Add("Accept-Language", System.Globalization.CultureInfo.CurrentUICulture.Name);

            var response = await SendAsync(req.RequestMessage, cancellationToken).ConfigureAwait(false);
            return (T)await req.ParseResponseAsync(response.Content).ConfigureAwait(false);
        }

        public ICreateRequestMessage<T> CreateRequest<T>(IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string repositoryId, bool ignoreNullValues = true)
        {
            return CreateRequestInternal(treeBuilder, outExpression, repositoryId, ignoreNullValues);
        }

        public ICreateRequestMessage<T> CreateRequest<T>(IExpressionBuilder<T> treeBuilder, string repositoryId, bool ignoreNullValues = true)
        {
            return CreateRequestInternal(treeBuilder, null, repositoryId, ignoreNullValues);
        }

        public ICreateRequestMessage<T> CreateRequest<T>(T input, Expression<Func<T, object>> inExpression, string repositoryId, bool ignoreNullValues = true)
        {
            return CreateRequest(input, inExpression, null, repositoryId, ignoreNullValues);
        }

        public ICreateRequestMessage<T> CreateRequest<T>(T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string repositoryId, bool ignoreNullValues = true)
        {
            return CreateRequestInternal(input, inExpression, outExpression, repositoryId, ignoreNullValues); ;
        }

        #endregion

        /// <summary>
        /// Merges several builder entries into one create body. Each entry pairs an object with the
        /// tree of properties to serialize from it. The first entry's full JSON is the base, and
        /// the "instance" objects of the rest are merged into its "instance".
        /// </summary>
        private CreateRequestMessage<T> CreateRequestInternal<T>(IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string repositoryId, bool ignoreNullValues)
        {
            // Independent of the input side: it defines how the created item in the reply is
            // parsed back into T.
            TreeBuilder outTreeBuilder = new TreeBuilder(m_parser.GetPrefix, m_buildMinimalTree);

            if (outExpression == null)
                outTreeBuilder.BuildSyntaxTreeByReflection(typeof(T));
            else
                outTreeBuilder.BuildSyntaxTree((LambdaExpression)outExpression);

            // The cast requires a TreeBuilder<T>. First throws InvalidOperationException if the
            // builder recorded no data, so at least one entry is required.
            var builders = ((TreeBuilder<T>)treeBuilder).Data.ToArray();
            var firstInstance = builders.First();
            // Serialization is done once per entry with SerializationReason.Create; only the
            // "instance" node of later entries is used, so any other top-level keys they produce
            // are dropped.
            var finalJObject = m_parser.SerializeObject(firstInstance.Key, firstInstance.Value.ObjNode, Parser.SerializationReason.Create, ignoreNullValues);

            // Start with the second element; the first one is already serialized.
            for (int i = 1; i < builders.Length; i++)
            {
                var b = builders[i];
                Parser.Merge((JObject)finalJObject["instance"], (JObject)m_parser.SerializeObject(b.Key, b.Value.ObjNode, Parser.SerializationReason.Create, ignoreNullValues)["instance"]);
            }

            // Hands the finished JSON to the string overload, which sets the target URL and
            // content type.
            return CreateRequestInternal<T>(finalJObject.ToString(), repositoryId, outTreeBuilder);
        }

        public ICreateRequestMessage<T> CreateRequest<T>(T input, IExpressionBuilder<T> inTreeBuilder, Expression<Func<T, object>> outExpression, string repositoryId, bool ignoreNullValues = true)
        {
            return CreateRequestInternal(input, inTreeBuilder, outExpression, repositoryId, ignoreNullValues);
        }

        /// <summary>
        /// Uses an object for the values and a caller-built tree to choose which properties of it
        /// are serialized.
        /// </summary>
        internal CreateRequestMessage<T> CreateRequestInternal<T>(T input, IExpressionBuilder<T> inTreeBuilder, Expression<Func<T, object>> outExpression,
                                                                string repositoryId, bool ignoreNullValues = true)
        {
            var outTreeBuilder = new TreeBuilder(m_parser.GetPrefix, m_buildMinimalTree);
            
            if (outExpression == null)
                outTreeBuilder.BuildSyntaxTreeByReflection(typeof(T));
            else
                outTreeBuilder.BuildSyntaxTree((LambdaExpression)outExpression);

            // The cast throws if inTreeBuilder is not a TreeBuilder<T>; its ObjNode decides which
            // properties of input go into the body.
            var content = m_parser.SerializeObject(input, ((TreeBuilder<T>)inTreeBuilder).ObjNode, Parser.SerializationReason.Create, ignoreNullValues).ToString();
            return CreateRequestInternal<T>(content, repositoryId, outTreeBuilder);
        }

        internal CreateRequestMessage<T> CreateRequestInternal<T>(T input, string repositoryId, bool ignoreNullValues = true)
        {
            return CreateRequestInternal<T>(input, (Expression<Func<T, object>>)null, null, repositoryId, ignoreNullValues);
        }

        /// <summary>
        /// Main create path for a plain object. Both trees fall back to reflecting the whole of T
        /// when their expression is null, so leaving out both expressions sends all properties and
        /// parses all of them back.
        /// </summary>
        internal CreateRequestMessage<T> CreateRequestInternal<T>(T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string repositoryId, bool ignoreNullValues = true)
        {
            // The input tree passes true where output trees pass m_buildMinimalTree, so the
            // body-building tree does not follow the client's setting.
            TreeBuilder inTreeBuilder = new TreeBuilder(m_parser.GetPrefix, true);
            if (inExpression == null)
                inTreeBuilder.BuildSyntaxTreeByReflection(typeof(T));
            else
                inTreeBuilder.BuildSyntaxTree((LambdaExpression)inExpression);

            var outTreeBuilder = new TreeBuilder(m_parser.GetPrefix, m_buildMinimalTree);
            if (outExpression == null)
                outTreeBuilder.BuildSyntaxTreeByReflection(typeof(T));
            else
                outTreeBuilder.BuildSyntaxTree((LambdaExpression)outExpression);

            // With ignoreNullValues true, null-valued properties of input are left out of the
            // JSON; with false they are sent as nulls.
            var content = m_parser.SerializeObject(input, inTreeBuilder.ObjNode, Parser.SerializationReason.Create, ignoreNullValues).ToString();
            return CreateRequestInternal<T>(content, repositoryId, outTreeBuilder);
        }

        /// <summary>
        /// Common end of every create path: the POST target is the class URL with no id, and the
        /// body is sent as UTF-8 application/json.
        /// </summary>
        private CreateRequestMessage<T> CreateRequestInternal<T>(string content, string repositoryId, ITreeBuilder outTreeBuilder)
        {
            return new CreateRequestMessage<T>(GetObjectUrl(typeof(T), repositoryId), outTreeBuilder)
            {
                // The nested object initializer sets Content on the RequestMessage the constructor
                // created; it does not replace that message.
                RequestMessage = { Content = new StringContent(content, Encoding.UTF8, "application/json") }
            };
        }
        #endregion

        #region Upload

        #region Sync

        /// <summary>
        /// Updates only the properties named by inExpression; the reply is parsed against the full
        /// reflected shape of T, because the out expression is null.
        /// </summary>
        public T Update<T>(string id, T input, Expression<Func<T, object>> inExpression, string repositoryId, string authenticationToken)
        {
            return Update(id, input, inExpression, null, repositoryId, authenticationToken);
        }

        public T Update<T>(string id, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string repositoryId, string authenticationToken)
        {
            var req = UpdateRequestInternal(id, input, inExpression, outExpression, repositoryId);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        public T Update<T>(string id, IExpressionBuilder<T> treeBuilder, string repositoryId, string authenticationToken)
        {
            var req = UpdateRequestInternal(id, treeBuilder, null, repositoryId);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        public T Update<T>(string id, IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string repositoryId, string authenticationToken)
        {
            var req = UpdateRequestInternal(id, treeBuilder, outExpression, repositoryId);
            return ExecuteSingleItemRequest(req, authenticationToken);
        }

        #endregion

        #region Async

        public ISingleItemRequestMessage<T> UpdateRequest<T>(string id, T input, Expression<Func<T, object>> inExpression, string repositoryId)
        {
            return UpdateRequest(id, input, inExpression, null, repositoryId);
        }

        public ISingleItemRequestMessage<T> UpdateRequest<T>(string id, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string repositoryId)
        {
            return UpdateRequestInternal(id, input, inExpression, outExpression, repositoryId);
        }

        public ISingleItemRequestMessage<T> UpdateRequest<T>(string id, IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string repositoryId)
        {
            return UpdateRequestInternal(id, treeBuilder, outExpression, repositoryId);
        }

        public ISingleItemRequestMessage<T> UpdateRequest<T>(string id, IExpressionBuilder<T> treeBuilder, string repositoryId)
        {
            return UpdateRequestInternal(id, treeBuilder, null, repositoryId);
        }

        #endregion

        /// <summary>
        /// Builds an update body from the properties named by inExpression. That expression is cast
        /// and used unconditionally, with no reflection fallback, so it must be supplied. The
        /// target URL ends in "/&lt;id&gt;".
        /// </summary>
        private SingleItemRequestMessage<T> UpdateRequestInternal<T>(string id, T input, Expression<Func<T, object>> inExpression, Expression<Func<T, object>> outExpression, string repositoryId)
        {
            // The same true flag as the create input tree, regardless of m_buildMinimalTree.
            TreeBuilder inTreeBuilder = new TreeBuilder(m_parser.GetPrefix, true);
            inTreeBuilder.BuildSyntaxTree((LambdaExpression)inExpression);

            TreeBuilder outTreeBuilder = new TreeBuilder(m_parser.GetPrefix, m_buildMinimalTree);
            if (outExpression == null)
                outTreeBuilder.BuildSyntaxTreeByReflection(typeof(T));
            else
                outTreeBuilder.BuildSyntaxTree((LambdaExpression)outExpression);

            // Update serialization passes false for ignoreNullValues, so selected properties that
            // are null are sent as explicit nulls. The instanceId is then added inside "instance"
            // so the body names the item as the URL does.
            var content = m_parser.SerializeObject(input, inTreeBuilder.ObjNode, Parser.SerializationReason.Update, false);
            ((JObject)content["instance"]).Add(new JProperty("instanceId", id));

            return new UpdateRequestMessage<T>($"{GetObjectUrl(typeof(T), repositoryId)}/{id}", outTreeBuilder)
            {
                RequestMessage = { Content = new StringContent(content.ToString(), Encoding.UTF8, "application/json") }
            };
        }

        /// <summary>
        /// Builder-based update. It merges all entries the way the builder-based create does, then
        /// stamps the id into the merged "instance".
        /// </summary>
        private SingleItemRequestMessage<T> UpdateRequestInternal<T>(string id, IExpressionBuilder<T> treeBuilder, Expression<Func<T, object>> outExpression, string repositoryId)
        {
            var outTreeBuilder = new TreeBuilder(m_parser.GetPrefix, m_buildMinimalTree);
            if (outExpression == null)
                outTreeBuilder.BuildSyntaxTreeByReflection(typeof(T));
            else
                outTreeBuilder.BuildSyntaxTree((LambdaExpression)outExpression);

            // Data is enumerated directly, without copying into an array, and the first entry is
            // detected by finalJObject still being null.
            var builders = ((TreeBuilder<T>)treeBuilder).Data;


            // If the builder holds no entries this stays null, and adding instanceId after the
            // loop throws NullReferenceException.
            JObject finalJObject = null;

            foreach (var b in builders)
            {
                if (finalJObject == null)
                    finalJObject = m_parser.SerializeObject(b.Key, b.Value.ObjNode, Parser.SerializationReason.Update, false);
                else
                    Parser.Merge((JObject)finalJObject["instance"], (JObject)m_parser.SerializeObject(b.Key, b.Value.ObjNode, Parser.SerializationReason.Update, false)["instance"]);
            }

            ((JObject)finalJObject["instance"]).Add(new JProperty("instanceId", id));

            // Both update paths target "<class URL>/<id>" with a JSON body; which HTTP method is
            // used is left to UpdateRequestMessage.
            return new UpdateRequestMessage<T>($"{GetObjectUrl(typeof(T), repositoryId)}/{id}", outTreeBuilder)
            {
                RequestMessage = { Content = new StringContent(finalJObject.ToString(), Encoding.UTF8, "application/json") }
            };
        }
        #endregion

        #region Delete

        /// <summary>
        /// Delete that carries a body: the properties of input named by inExpression are serialized
        /// along with the id. The reply is discarded.
        /// </summary>
        public void Delete<T>(string id, T input, Expression<Func<T, object>> inExpression, string repositoryId, string authenticationToken, bool ignoreNullValues = true)
        {
            var req = DeleteRequestInternal(id, input, inExpression, repositoryId, ignoreNullValues);
            ExecuteDeleteRequest(req, authenticationToken);
        }

        public void Delete<T>(string id, string repositoryId, string authenticationToken)
        {
            var req = DeleteRequestInternal<T>(id, repositoryId);
            ExecuteDeleteRequest(req, authenticationToken);
        }

        /// <summary>
        /// Sends and ignores the response body. Server errors still surface, because Send throws
        /// through ThrowWsgError, and unlike Get there is no InstanceNotFound exception to the
        /// rule.
        /// </summary>
        private void ExecuteDeleteRequest<T>(DeleteRequestMessage<T> req, string authenticationToken)
        {
            var authToken = authenticationToken ?? GetAuthTokenFromProvider()?.TokenValue ?? Token.Base64;
            req.RequestMessage.Headers.Add("Authorization", authToken);
            req.RequestMessage.Headers.Add("Accept-Language", System.Globalization.CultureInfo.CurrentUICulture.Name);

            try
            {
                Send(req.RequestMessage);
            }
            catch (HttpRequestException)
            {
                throw;
            }
        }

        /// <summary>
        /// The second type parameter allows an input expression of any result type, not only object
        /// as in the other overloads; the extra Delete method maps onto this.
        /// </summary>
        public IDeleteRequestMessage<T> DeleteRequest<T, TIn>(string id, T input, Expression<Func<T, TIn>> inExpression, string repositoryId, bool ignoreNullValues = true)
        {
            return DeleteRequestInternal(id, input, inExpression, repositoryId, ignoreNullValues);
        }
        private DeleteRequestMessage<T> DeleteRequestInternal<T, TIn>(string id, T input, Expression<Func<T, TIn>> inExpression, string repositoryId, bool ignoreNullValues = true)
        {
            TreeBuilder inTreeBuilder = new TreeBuilder(m_parser.GetPrefix, true);
            inTreeBuilder.BuildSyntaxTree((LambdaExpression)inExpression);

            // Uses SerializationReason.Update for the body, and unlike update it honours
            // ignoreNullValues. The id is added inside "instance" as for updates.
            var content = m_parser.SerializeObject(input, inTreeBuilder.ObjNode, Parser.SerializationReason.Update, ignoreNullValues);
            ((JObject)content["instance"]).Add(new JProperty("instanceId", id));

            // Delete messages get no output tree, so nothing is set up for parsing a reply.
            return new DeleteRequestMessage<T>($"{GetObjectUrl(typeof(T), repositoryId)}/{id}")
            {
                RequestMessage = { Content = new StringContent(content.ToString(), Encoding.UTF8, "application/json") }
            };
        }

        public IDeleteRequestMessage<T> DeleteRequest<T>(string id, string repositoryId)
        {
            return DeleteRequestInternal<T>(id, repositoryId);
        }

        /// <summary>
        /// Body-less delete addressed by "&lt;class URL&gt;/&lt;id&gt;"; repositoryId null falls
        /// back to Repository.
        /// </summary>
        private DeleteRequestMessage<T> DeleteRequestInternal<T>(string id, string repositoryId)
        {
            return new DeleteRequestMessage<T>($"{GetObjectUrl(typeof(T), repositoryId)}/{id}");
        }

        #endregion
    }
}
