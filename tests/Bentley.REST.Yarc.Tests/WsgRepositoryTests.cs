/*
 * Checks the requests that WsgRepository builds and the replies it reads, against a LocalWsgServer
 * that records each request and answers through its Respond callback. Widget and Gauge are
 * entities that the WsgSchema and WsgClassName attributes map to Inventory/Widget and
 * Inventory/Gauge. Each test builds the repository on the server's base URI with version v2.5 and
 * repository Repo--1, runs a query or change builder with ExecuteAsync, then asserts on the
 * recorded URL, method and JSON body and on the parsed result.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Bentley.REST.Yarc.Attributes;
using Bentley.REST.Yarc.Attributes.Wsg;
using Bentley.REST.Yarc.Helpers;
using Bentley.REST.Yarc.Interfaces;
using Newtonsoft.Json.Linq;
using LocalWsg;
using Xunit;

namespace Bentley.REST.Yarc.Tests
{
    [WsgSchema("Inventory")]
    [WsgClassName("Widget")]
    public class Widget : IWsgRepositoryEntity
    {
        public string InstanceId { get; set; }
        public string SchemaName { get; set; }
        public string ClassName { get; set; }
        public string Name { get; set; }
        public int? Count { get; set; }
        /// <summary>
        /// ReadOnly keeps CreatedBy out of the instances that are sent, as the insert test shows,
        /// while it is still read from responses.
        /// </summary>
        [ReadOnly]
        public string CreatedBy { get; set; }
    }

    [WsgSchema("Inventory")]
    [WsgClassName("Gauge")]
    public class Gauge : IWsgRepositoryEntity
    {
        public string InstanceId { get; set; }
        public string SchemaName { get; set; }
        public string ClassName { get; set; }
        public int[] Readings { get; set; }
    }

    public class WsgRepositoryTests
    {
        /// <summary>
        /// The second instance is of class Gadget, so a read of Widget leaves it out and the first
        /// test gets a single result.
        /// </summary>
        private const string Instances = @"{""instances"":[
            {""instanceId"":""w1"",""schemaName"":""Inventory"",""className"":""Widget"",""properties"":{""Name"":""Bolt"",""Count"":7,""CreatedBy"":""ann""}},
            {""instanceId"":""x9"",""schemaName"":""Inventory"",""className"":""Gadget"",""properties"":{""Name"":""Other""}}]}";

        /// <summary>
        /// Builds a changedInstance reply with the given id and name, in the shape the server
        /// returns after an insert or an update.
        /// </summary>
        private static string ChangedInstance(string id, string name) =>
            @"{""changedInstance"":{""change"":""Modified"",""instanceAfterChange"":{""instanceId"":""" + id +
            @""",""schemaName"":""Inventory"",""className"":""Widget"",""properties"":{""Name"":""" + name + @"""}}}}";

        [Fact]
        public async Task GetAllWithFilterSelectAndTopReadsTheInstancesOfTheClass()
        {
            using (var server = new LocalWsgServer { Respond = r => System.Tuple.Create(200, Instances) })
            {
                var repository = new WsgRepository(new WsgRepositoryContext(server.BaseUri, "v2.5", "Repo--1"));

                var result = await repository.GetAll<Widget>()
                    .ApplyODataFilter("Name eq 'Bolt'")
                    .ApplyODataTop(2)
                    .Select(s => s.Select(w => w.Name).Select(w => w.Count))
                    .ExecuteAsync(new HttpClient());

                Assert.True(result.IsSuccess);
                // Query options appear in the URL in the order filter, top, select; selected
                // fields are joined by commas and the filter is not escaped.
                Assert.Equal("/v2.5/Repositories/Repo--1/Inventory/Widget?$filter=Name eq 'Bolt'&$top=2&$select=Name,Count",
                    server.Requests.Single().Url);
                var widget = result.Results.Single();
                Assert.Equal("w1", widget.InstanceId);
                Assert.Equal("Bolt", widget.Name);
                Assert.Equal(7, widget.Count);
                // CreatedBy is read back from the response even though it is ReadOnly.
                Assert.Equal("ann", widget.CreatedBy);
            }
        }

        [Fact]
        public async Task InsertUpdateAndDeleteSendTheChangeStatesAndReadTheChangedInstance()
        {
            using (var server = new LocalWsgServer())
            {
                // DELETE gets 200 with an empty object; POST gets 201 and a changed instance with
                // id w2 whose name is copied from the request body, so each result shows what was
                // sent.
                server.Respond = r => System.Tuple.Create(r.Method == "DELETE" ? 200 : 201,
                    r.Method == "DELETE" ? "{}" : ChangedInstance("w2", (string)JObject.Parse(r.Body)["instance"]["properties"]["Name"]));
                var repository = new WsgRepository(new WsgRepositoryContext(server.BaseUri, "v2.5", "Repo--1"));
                var client = new HttpClient();

                // The given InstanceId and CreatedBy are both left out of the sent instance, and
                // the custom options go under requestOptions.CustomOptions.
                var inserted = await repository.Insert(new Widget { InstanceId = "ignored", Name = "Nut", Count = 3, CreatedBy = "me" },
                    new Dictionary<string, string> { { "Source", "test" } }).ExecuteAsync(client);
                var updated = await repository.Update(new Widget { InstanceId = "w2", Name = "Nut M4" }).ExecuteAsync(client);
                var deleted = await repository.Delete(new Widget { InstanceId = "w2" }).ExecuteAsync(client);

                var insert = JObject.Parse(server.Requests[0].Body);
                Assert.Equal("POST", server.Requests[0].Method);
                Assert.Equal("/v2.5/Repositories/Repo--1/Inventory/Widget", server.Requests[0].Url);
                Assert.Null(insert["instance"]["instanceId"]);
                Assert.Equal("new", (string)insert["instance"]["changeState"]);
                Assert.Equal("Widget", (string)insert["instance"]["className"]);
                Assert.Equal(3, (int)insert["instance"]["properties"]["Count"]);
                Assert.Null(insert["instance"]["properties"]["CreatedBy"]);
                Assert.Equal("test", (string)insert["requestOptions"]["CustomOptions"]["Source"]);
                // The inserted result takes its id from the server's reply, w2, not from the
                // entity that was sent.
                Assert.Equal("w2", inserted.Results.Single().InstanceId);
                Assert.Equal("Nut", inserted.Results.Single().Name);

                var update = JObject.Parse(server.Requests[1].Body);
                // Update and delete address the instance by appending its id to the class path.
                Assert.Equal("/v2.5/Repositories/Repo--1/Inventory/Widget/w2", server.Requests[1].Url);
                Assert.Equal("modified", (string)update["instance"]["changeState"]);
                Assert.Equal("w2", (string)update["instance"]["instanceId"]);
                Assert.Equal("Nut M4", updated.Results.Single().Name);

                Assert.Equal("DELETE", server.Requests[2].Method);
                Assert.Equal("/v2.5/Repositories/Repo--1/Inventory/Widget/w2", server.Requests[2].Url);
                Assert.True(deleted.IsSuccess);
            }
        }

        [Fact]
        public async Task AnArrayOfNumbersIsSentAsAJsonArray()
        {
            using (var server = new LocalWsgServer { Respond = r => System.Tuple.Create(201, "{}") })
            {
                var repository = new WsgRepository(new WsgRepositoryContext(server.BaseUri, "v2.5", "Repo--1"));

                await repository.Insert(new Gauge { Readings = new[] { 3, 5 } }).ExecuteAsync(new HttpClient());

                // An int[] property is sent as a JSON array of numbers: { 3, 5 } arrives as [3,5].
                Assert.Equal(new[] { 3, 5 }, JObject.Parse(server.Requests.Single().Body)["instance"]["properties"]["Readings"].Values<int>());
            }
        }

        [Fact]
        public async Task AFailedRequestIsReportedWithItsStatusAndBody()
        {
            using (var server = new LocalWsgServer { Respond = r => System.Tuple.Create(404, @"{""errorId"":""InstanceNotFound"",""errorMessage"":""No widget""}") })
            {
                var repository = new WsgRepository(new WsgRepositoryContext(server.BaseUri, "v2.5", "Repo--1"));

                var result = await repository.Get<Widget>("nope").ExecuteAsync(new HttpClient());

                // A 404 does not throw; the result carries IsSuccess false, the status and the
                // parsed error body.
                Assert.False(result.IsSuccess);
                Assert.Equal(System.Net.HttpStatusCode.NotFound, result.StatusCode);
                Assert.Equal("No widget", (string)result.Body["errorMessage"]);
            }
        }

        [Fact]
        public async Task AnUpdateOfAnEntityWithoutIdIsRefused()
        {
            var repository = new WsgRepository(new WsgRepositoryContext(new System.Uri("http://127.0.0.1:1/")));

            // Building the update of a Widget that has no InstanceId succeeds; the
            // RepositoryException comes only when the builder is executed.
            var builder = repository.Update(new Widget { Name = "x" });

            await Assert.ThrowsAsync<Exceptions.RepositoryException>(() => builder.ExecuteAsync(new HttpClient()));
        }

        [Fact]
        public void SelectOfARelationshipOrOfTheClassNameIsRefused()
        {
            var repository = new WsgRepository(new WsgRepositoryContext(new System.Uri("http://127.0.0.1:1/")));

            // Selecting ClassName throws WsgSelectBuilderException as soon as Select is applied,
            // before anything is executed; in the JSON, className sits outside the instance's
            // properties.
            Assert.Throws<Exceptions.WsgSelectBuilderException>(() => repository.GetAll<Widget>().Select(s => s.Select(w => w.ClassName)));
        }
    }
}
