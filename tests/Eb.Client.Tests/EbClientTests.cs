/*
 * Points the client at a local server whose Respond callback returns a fixed status and JSON body
 * for each request. Each test then checks both sides: the request URL the client built and the
 * objects or error it made from the reply. The server records every request, so a test can assert
 * on the exact query string.
 */
using System;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Eb.Client.Objects;
using WSGSharp;
using LocalWsg;
using Xunit;

namespace Eb.Client.Tests
{
    public class EbClientTests
    {
        /// <summary>
        /// The repository string is passed as given and appears verbatim in every expected URL.
        /// </summary>
        private static EbClient NewClient(LocalWsgServer server) =>
            new EbClient(new HttpClient { BaseAddress = server.BaseUri }, "Bentley.eB--local,Plant");

        [Fact]
        public async Task DocumentsAreQueriedWithThePredicateAndCarryTheirClass()
        {
            using (var server = new LocalWsgServer
            {
                Respond = r => Tuple.Create(200, @"{""instances"":[{""instanceId"":""12"",""schemaName"":""eB"",""className"":""Document"",
                    ""properties"":{""Id"":12,""Code"":""D-12"",""Name"":""Pump data sheet"",""Revision"":""B"",""IsLatestRevision"":true}}]}")
            })
            {
                // The predicate becomes $filter joined with and, the ordering becomes
                // $orderby=Name asc, and the 0 and 5 yield only $top=5, as the expected URL shows
                // with no $skip.
                var documents = (await NewClient(server).Documents.GetAsync(d => d.Code == "D-12" && d.IsLatestRevision == true,
                    d => d.OrderBy(x => x.Name), 0, 5)).ToArray();

                Assert.Equal("/v2.5/Repositories/Bentley.eB--local,Plant/eB/Document!poly?$select=*&$filter=Code eq 'D-12' and IsLatestRevision eq true&$orderby=Name asc&$top=5",
                    server.Requests.Single().Url);
                var document = documents.Single();
                Assert.Equal(12, document.Id);
                Assert.Equal("Pump data sheet", document.Name);
                Assert.Equal("B", document.Revision);
                // The class name comes from the instance's className, not from its properties.
                Assert.Equal("Document", ((IWsgEntity)document).Metadata.ClassName);
            }
        }
    
        [Fact]
        public async Task CanAccessAsksTheMetaSchemaForTheEbSchema()
        {
            using (var server = new LocalWsgServer())
            {
                // Answers the first request with one schema definition and every later one with
                // none, so the same call gives true and then false.
                server.Respond = r => Tuple.Create(200, server.Requests.Count == 1
                    ? @"{""instances"":[{""instanceId"":""eB"",""className"":""ECSchemaDef"",""properties"":{""Name"":""eB""}}]}"
                    : @"{""instances"":[]}");
                var client = NewClient(server);

                Assert.True(await client.CanAccessAsync());
                Assert.False(await client.CanAccessAsync());
                Assert.Equal("/v2.5/Repositories/Bentley.eB--local,Plant/MetaSchema/ECSchemaDef?$filter=Name eq 'eB'&$top=2", server.Requests[0].Url);
            }
        }

        [Fact]
        public async Task ARefusedRepositoryIsReportedAsTheServerError()
        {
            using (var server = new LocalWsgServer { Respond = r => Tuple.Create(401, @"{""errorId"":""LoginFailed"",""errorMessage"":""Denied""}") })
            {
                // A 401 reply with an errorId body surfaces as an Error carrying that id rather
                // than as a false result.
                var error = await Assert.ThrowsAsync<Error>(() => NewClient(server).CanAccessAsync());

                Assert.Equal("LoginFailed", error.ErrorId);
            }
        }

        [Fact]
        public async Task TheItemsOfABasketFolderAreReadFromItsPolymorphicRelation()
        {
            using (var server = new LocalWsgServer
            {
                Respond = r => Tuple.Create(200, @"{""instances"":[{""instanceId"":""3"",""schemaName"":""eB"",""className"":""BasketFolder"",""properties"":{""Name"":""Basket""},
                    ""relationshipInstances"":[{""className"":""AllItemsInFolder"",""direction"":""forward"",""relatedInstance"":
                        {""instanceId"":""40"",""schemaName"":""EB_ECPLUGIN_SCHEMA"",""className"":""EB_Tag_Item"",""properties"":{""Code"":""T-40""}}}]}]}")
            })
            {
                var folder = (await NewClient(server).BasketFolders.GetAsync(f => f.AllItemsInFolder)).Single();

                // The relation is requested through $select on the polymorphic base class, so
                // items of any derived class are returned.
                Assert.Contains("$select=AllItemsInFolder-forward-EBBaseClass!poly.Id", server.Requests.Single().Url);
                var item = folder.AllItemsInFolder.Single();
                // The related item has no Id property, only an instanceId of 40, so the asserted
                // Id comes from the instance id.
                Assert.Equal(40, item.Id);
                Assert.Equal("EB_Tag_Item", ((IWsgEntity)item).Metadata.ClassName);
            }
        }
    }
}
