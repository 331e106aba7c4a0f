/*
 * Tests the WSG Client against a LocalWsgServer, which records each request and answers with
 * canned JSON. The tests cover how LINQ predicates and orderings become $filter and $orderby text,
 * and how instances are posted, read, deleted and batched. They also check how error bodies become
 * Error exceptions and that RetryMessageHandler resends while the server answers 503. Each test
 * starts its own server on a free loopback port and disposes it at the end. Recorded URLs are
 * unescaped with '+' read as a space, so query strings are compared in readable form.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using LocalWsg;
using Xunit;
using System.Net.Http.Headers;

namespace WSGSharp.Tests
{
    public class Widget
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public int Count { get; set; }
    }

    public class Place
    {
        public string Name { get; set; }
        public Place Within { get; set; }
    }

    public class Part
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public Place Place { get; set; }
    }

    public class ClientTests
    {
        /// <summary>
        /// The client must pass this value through as the Authorization header unchanged, as the
        /// first test asserts.
        /// </summary>
        private const string Token = "Token dGVzdA==";
        /// <summary>
        /// Each instanceId becomes the Widget's Id, and each properties entry fills the member of
        /// the same name.
        /// </summary>
        private const string TwoWidgets = @"{""instances"":[
            {""instanceId"":""w1"",""schemaName"":""Shop"",""className"":""Widget"",""properties"":{""Name"":""Bolt"",""Count"":7}},
            {""instanceId"":""w2"",""schemaName"":""Shop"",""className"":""Widget"",""properties"":{""Name"":""Nut"",""Count"":3}}]}";

        /// <summary>
        /// Sets repository "Shop--main" and schema "Shop", which form the URL path, and registers
        /// Widget under the class name "Widget".
        /// </summary>
        private static Client NewClient(LocalWsgServer server)
        {
            var client = new Client(server.BaseUri.AbsoluteUri, "Shop--main", "Shop", 3, new ProductInfo("Tests", "1.0"));
            client.RegisterType(typeof(Widget), "Widget");
            return client;
        }

        [Fact]
        public void GetAllTurnsThePredicateAndOrderIntoFilterAndOrderBy()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(200, TwoWidgets) })
            {
                // The predicate becomes "Count gt 2 and Name ne 'Washer'" and OrderByDescending
                // becomes "Name desc". With 0 and 10 the URL carries $top=10 and no $skip.
                var widgets = NewClient(server).GetAll<Widget>(x => x.Count > 2 && x.Name != "Washer", x => x.OrderByDescending(y => y.Name), null, 0, 10, Token).ToArray();

                Assert.Equal("/v2.4/Repositories/Shop--main/Shop/Widget?$select=* & $filter=Count gt 2 and Name ne 'Washer' & $orderby=Name desc & $top=10",
                    server.Requests.Single().Url);
                Assert.Equal(new[] { "w1", "w2" }, widgets.Select(w => w.Id));
                Assert.Equal(7, widgets[0].Count);
                Assert.Equal(Token, server.Requests.Single().Headers["Authorization"]);
            }
        }
    
        [Fact]
        public void CreateSendsANewInstanceAndReadsTheCreatedOneAndDeleteTargetsTheId()
        {
            using (var server = new LocalWsgServer())
            {
                // DELETE gets an empty object; any other method gets a 201 whose body holds the
                // created instance w9.
                server.Respond = r => r.Method == "DELETE" ? Tuple.Create(200, "{}") : Tuple.Create(201,
                    @"{""changedInstance"":{""change"":""Created"",""instanceAfterChange"":{""instanceId"":""w9"",""schemaName"":""Shop"",""className"":""Widget"",""properties"":{""Name"":""Washer"",""Count"":4}}}}");
                var client = NewClient(server);

                var created = client.Create(new Widget { Name = "Washer", Count = 4 }, null, Token);
                // The repository given here replaces the client's "Shop--main" in the URL.
                client.Delete<Widget>("w9", "Shop--other", Token);

                var body = JObject.Parse(server.Requests[0].Body);
                Assert.Equal("POST", server.Requests[0].Method);
                Assert.Equal("/v2.4/Repositories/Shop--main/Shop/Widget", server.Requests[0].Url);
                Assert.Equal("new", (string)body["instance"]["changeState"]);
                Assert.Equal("Widget", (string)body["instance"]["className"]);
                Assert.Equal("Washer", (string)body["instance"]["properties"]["Name"]);
                Assert.Equal(4, (int)body["instance"]["properties"]["Count"]);
                // Id is not sent as a property, because the instance's id travels as instanceId.
                Assert.Null(body["instance"]["properties"]["Id"]);
                Assert.Equal("w9", created.Id);
                Assert.Equal("DELETE", server.Requests[1].Method);
                Assert.Equal("/v2.4/Repositories/Shop--other/Shop/Widget/w9", server.Requests[1].Url);
            }
        }

        [Fact]
        public void APropertyOfItsOwnTypeIsSentAndReadWhole()
        {
            using (var server = new LocalWsgServer())
            {
                // The created Part carries a Place nested within a Place, to show that a property
                // of a class type is read back as nested objects.
                server.Respond = r => Tuple.Create(201,
                    @"{""changedInstance"":{""change"":""Created"",""instanceAfterChange"":{""instanceId"":""p2"",""schemaName"":""Shop"",""className"":""Part"",""properties"":{""Name"":""Pump"",""Place"":{""Name"":""Station"",""Within"":{""Name"":""Site""}}}}}}");
                var client = NewClient(server);
                client.RegisterType(typeof(Part), "Part");

                var created = client.Create(new Part { Name = "Pump" }, null, Token);

                Assert.Equal("Pump", (string)JObject.Parse(server.Requests.Single().Body)["instance"]["properties"]["Name"]);
                Assert.Equal("p2", created.Id);
                Assert.Equal("Site", created.Place.Within.Name);
            }
        }

        [Fact]
        public void AMissingInstanceReadsAsNullAndAServerErrorIsThrownAsError()
        {
            using (var server = new LocalWsgServer())
            {
                // A URL containing "missing" gets a 404 InstanceNotFound reply; any other URL gets
                // a 500 with a description and additional data.
                server.Respond = r => r.Url.Contains("missing")
                    ? Tuple.Create(404, @"{""errorId"":""InstanceNotFound"",""errorMessage"":""Not found""}")
                    : Tuple.Create(500, @"{""errorId"":""ServerError"",""errorMessage"":""Broken"",""errorDescription"":""Disk full"",""additionalData"":{""logId"":""L1""}}");
                var client = NewClient(server);

                // A 404 is read as null, not thrown.
                Assert.Null(client.Get<Widget>("missing", null, Token));
                // The 500 body is thrown as Error: errorId, errorMessage as Message,
                // errorDescription, and additionalData through WSGServerError.
                var error = Assert.Throws<Error>(() => client.GetAll<Widget>(null, 0, 0, Token));

                Assert.Equal("ServerError", error.ErrorId);
                Assert.Equal("Broken", error.Message);
                Assert.Equal("Disk full", error.ErrorDescription);
                Assert.Equal("L1", (string)error.WSGServerError.AdditionalData["logId"]);
            }
        }

        [Fact]
        public void ABatchSendsTheRequestsInOneMultipartMessageAndSplitsTheResponses()
        {
            using (var server = new LocalWsgServer())
            {
                // The reply's content type tells the client the body is a multipart batch with the
                // boundary "answer".
                server.ContentType = r => "multipart/batch; boundary=answer";
                // Parses the posted multipart body back into HTTP requests and answers each part
                // in the same order. A GET gets a Widget whose id is the last URL segment; other
                // methods get "{}".
                server.Respond = r =>
                {
                    var content = new StringContent(r.Body);
                    content.Headers.ContentType = MediaTypeHeaderValue.Parse(r.Headers["Content-Type"]);
                    var parts = content.ReadAsMultipartAsync().Result.Contents
                        .Select(p => p.ReadAsHttpRequestMessageAsync().Result).ToArray();
                    var answer = new MultipartContent("batch", "answer");
                    foreach (var part in parts)
                    {
                        var response = new HttpResponseMessage(System.Net.HttpStatusCode.OK)
                        {
                            Content = new StringContent(part.Method == HttpMethod.Get
                                ? @"{""instances"":[{""instanceId"":""" + part.RequestUri.Segments.Last() + @""",""className"":""Widget"",""properties"":{""Name"":""Bolt""}}]}"
                                : "{}")
                        };
                        answer.Add(new HttpMessageContent(response));
                    }
                    return Tuple.Create(200, answer.ReadAsStringAsync().Result);
                };
                var client = NewClient(server);

                var responses = client.ExecuteMultipartRequest(new ICrudRequestMessage[]
                {
                    client.GetRequest<Widget>("w1", null),
                    client.DeleteRequest<Widget>("w2", null)
                }, Token).ToArray();

                // Both requests travel in a single POST to $btsbatch.
                Assert.Equal("/v2.4/$btsbatch", server.Requests.Single().Url);
                Assert.Equal(2, responses.Length);
                Assert.Equal("Bolt", ((Widget)responses[0]).Name);
                // The delete's response reads as null.
                Assert.Null(responses[1]);
            }
        }
    
        [Fact]
        public void TheRetryHandlerSendsAgainWhileTheServerIsUnavailable()
        {
            using (var server = new LocalWsgServer())
            {
                // The server adds each request to Requests before calling Respond, so the count
                // includes the current request. The first two requests get 503 and the third gets
                // 200.
                server.Respond = r => server.Requests.Count < 3 ? Tuple.Create(503, "") : Tuple.Create(200, TwoWidgets);
                // Uses a plain HttpClient with only the retry handler, without the WSG Client.
                var http = HttpClientFactory.Create(new MessageHandlers.RetryMessageHandler());

                var response = http.GetAsync(new Uri(server.BaseUri, "v2.4/Repositories/Shop--main/Shop/Widget")).Result;

                Assert.Equal(System.Net.HttpStatusCode.OK, response.StatusCode);
                Assert.Equal(3, server.Requests.Count);
            }
        }
    }
}
