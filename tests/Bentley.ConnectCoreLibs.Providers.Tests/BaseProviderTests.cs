/*
 * Defines a Widget entity and a WidgetProvider derived from BaseProvider over a WsgRepository.
 * Through a LocalWsgServer it checks how BaseProvider runs an operation. Request options become
 * query parameters, and a failed answer becomes a ProviderException whose message an optional
 * IExceptionMapper builds. SilentFailures turns a failure into a null result, and the options'
 * Polly policy retries. The before-request event adds the correlation id and authorization, and
 * still authorizes when there is no HTTP context.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using Bentley.ConnectCoreLibs.Common.Authorization;
using Bentley.ConnectCoreLibs.Middleware.Abstractions;
using Bentley.REST.Yarc;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Microsoft.Extensions.Logging.Abstractions;
using Newtonsoft.Json.Linq;
using Polly;
using LocalWsg;
using Xunit;

namespace Bentley.ConnectCoreLibs.Providers.Tests
{
    /// <summary>
    /// The schema and class names form the Inventory/Widget segments of the request path.
    /// </summary>
    [WsgSchema("Inventory")]
    [WsgClassName("Widget")]
    public class Widget : IWsgRepositoryEntity
    {
        public string InstanceId { get; set; }
        public string SchemaName { get; set; }
        public string ClassName { get; set; }
        public string Name { get; set; }
    }

    /// <summary>A provider as the service libraries derive them.</summary>
    public class WidgetProvider : BaseProvider
    {
        private readonly WsgRepository m_repository;

        /// <summary>
        /// Each provider gets its own HttpClient; with no mapper, a failure's message is the
        /// service's errorMessage as it stands.
        /// </summary>
        public WidgetProvider(Uri server, IExceptionMapper mapper = null)
            : base(new HttpClient(), NullLogger.Instance, mapper)
        {
            // The version and repository id appear in the path as /v2.5/Repositories/Repo--1/.
            m_repository = new WsgRepository(new WsgRepositoryContext(server, "v2.5", "Repo--1"));
        }

        /// <summary>
        /// Exposed so tests can attach events to the repository context.
        /// </summary>
        public WsgRepositoryContext Context => m_repository.RepositoryContext;

        /// <summary>
        /// BaseProvider runs the GetAll operation under the given options; the tests also pass null
        /// options.
        /// </summary>
        public Task<IEnumerable<Widget>> GetWidgets(RequestOptions<Widget> options) =>
            EnumerableExecuteOperation(m_repository.GetAll<Widget>(), options);
    }

    public class BaseProviderTests
    {
        private const string OneWidget = @"{""instances"":[{""instanceId"":""w1"",""schemaName"":""Inventory"",""className"":""Widget"",""properties"":{""Name"":""Bolt""}}]}";
        private const string Failure = @"{""errorId"":""ClassNotFound"",""errorMessage"":""No such $class$""}";

        private class StripDollars : IExceptionMapper
        {
            /// <summary>
            /// Drops every '$' from errorMessage and appends the status code: No such $class$ with
            /// 404 gives No such class (404).
            /// </summary>
            public string MapResultToMessage(string responsePhrase, HttpStatusCode statusCode, JToken body) =>
                ((string)body["errorMessage"]).Replace("$", "") + " (" + (int)statusCode + ")";
        }

        private class Services : IServiceProvider, ICorrelationIdAccessor
        {
            /// <summary>
            /// Resolves only ICorrelationIdAccessor, to itself, and gives null for any other type;
            /// its id is corr-42.
            /// </summary>
            public object GetService(Type serviceType) => serviceType == typeof(ICorrelationIdAccessor) ? this : null;
            public string GetCorrelationId() => "corr-42";
        }

        // The accessor of a call made outside an HTTP request, from a background task: it has no context.
        private class NoRequest : Microsoft.AspNetCore.Http.IHttpContextAccessor
        {
            /// <summary>
            /// HttpContext is never set, so it stays null.
            /// </summary>
            public Microsoft.AspNetCore.Http.HttpContext HttpContext { get; set; }
        }

        [Fact]
        public async Task AnOperationAppliesTheRequestOptionsAndReturnsTheResults()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(200, OneWidget) })
            {
                var provider = new WidgetProvider(server.BaseUri);

                var widgets = await provider.GetWidgets(new RequestOptions<Widget>
                {
                    DataFilter = "Name eq 'Bolt'", Top = 5, Skip = 10, OrderBy = "Name",
                    SelectGroup = s => s.Select(w => w.Name),
                    ExtendedRequestOptions = new Dictionary<string, string> { { "api.filter", "mine" } }
                });

                // Parameters come out as filter, orderby, extended options, top, skip and select,
                // whatever order the initializer uses; SelectGroup turns into a select list of
                // Name.
                Assert.Equal("/v2.5/Repositories/Repo--1/Inventory/Widget?$filter=Name eq 'Bolt'&$orderby=Name&api.filter=mine&$top=5&$skip=10&$select=Name",
                    server.Requests.Single().Url);
                Assert.Equal("Bolt", widgets.Single().Name);
            }
        }

        [Fact]
        public async Task AFailureBecomesAProviderExceptionWithTheMappedMessage()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(404, Failure) })
            {
                // The same 404 answer is thrown once through the mapper and once without one.
                var mapped = await Assert.ThrowsAsync<ProviderException>(() => new WidgetProvider(server.BaseUri, new StripDollars()).GetWidgets(null));
                var unmapped = await Assert.ThrowsAsync<ProviderException>(() => new WidgetProvider(server.BaseUri).GetWidgets(null));

                Assert.Equal("No such class (404)", mapped.Message);
                Assert.Equal(HttpStatusCode.NotFound, mapped.StatusCode);
                // The exception keeps the status code and the raw answer body alongside the
                // message.
                Assert.Equal(Failure, mapped.HttpMessage);
                Assert.Equal("No such $class$", unmapped.Message);
            }
        }

        [Fact]
        public async Task SilentFailuresGiveNoResultInsteadOfAnException()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(500, Failure) })
            {
                // With SilentFailures set, a 500 answer yields null instead of a
                // ProviderException.
                var provider = new WidgetProvider(server.BaseUri) { SilentFailures = true };

                Assert.Null(await provider.GetWidgets(null));
            }
        }

        [Fact]
        public async Task ThePolicyOfTheOptionsRetriesAFailedOperation()
        {
            using (var server = new LocalWsgServer())
            {
                // The first request gets 503 and every later one the widget. RetryAsync(1) allows
                // one retry, so two requests are made and the second answer is returned.
                server.Respond = r => server.Requests.Count == 1 ? Tuple.Create(503, Failure) : Tuple.Create(200, OneWidget);
                var provider = new WidgetProvider(server.BaseUri);

                var widgets = await provider.GetWidgets(new RequestOptions<Widget> { PolicyConfiguration = p => p.RetryAsync(1) });

                Assert.Equal(2, server.Requests.Count);
                Assert.Equal("w1", widgets.Single().InstanceId);
            }
        }

        [Fact]
        public async Task TheBeforeRequestEventAddsTheCorrelationIdAndAuthorizesTheRequest()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(200, OneWidget) })
            {
                var provider = new WidgetProvider(server.BaseUri);
                var authorize = new AuthorizationHandler((sp, request, context) =>
                {
                    request.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", "token-1");
                    return Task.CompletedTask;
                });
                // The event is built from a service provider that resolves the correlation id
                // accessor. It is attached to OnBeforeRequest so it runs on each outgoing request.
                var beforeRequest = BeforeRequestEvent.Event((IServiceProvider)new Services(), authorize);
                provider.Context.Events.OnBeforeRequest = context => beforeRequest(context.Request);

                await provider.GetWidgets(null);

                Assert.Equal("corr-42", server.Requests.Single().Headers["x-correlation-id"]);
                Assert.Equal("Bearer token-1", server.Requests.Single().Headers["Authorization"]);
            }
        }

        [Fact]
        public async Task OutsideAnHttpRequestTheBeforeRequestEventStillAuthorizesTheRequest()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(200, OneWidget) })
            {
                var provider = new WidgetProvider(server.BaseUri);
                var authorize = new AuthorizationHandler((sp, request, context) =>
                {
                    request.Headers.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", "token-1");
                    return Task.CompletedTask;
                });
                // Given an accessor with no HttpContext, as in a background task, the event still
                // applies the authorization handler; no correlation id is checked here.
                var beforeRequest = BeforeRequestEvent.Event(new NoRequest(), authorize);
                provider.Context.Events.OnBeforeRequest = context => beforeRequest(context.Request);

                await provider.GetWidgets(null);

                Assert.Equal("Bearer token-1", server.Requests.Single().Headers["Authorization"]);
            }
        }
    }
}
