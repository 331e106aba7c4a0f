/*
 * Checks how Repository turns typed calls into WSG requests against a local stub and reads the
 * answers. A query with a projection lambda becomes a $select of properties and a related-class
 * path, plus a $filter on the instance id, and related instances in the answer fill the projected
 * collection. Creating a draft posts a new OP instance linked to its project through Proj_OPs and
 * returns the id from the created answer, which the following delete puts in its URL. Token,
 * ProjectId and NewRepository are shared with the other tests of this project.
 */
using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using WSGSharp;
using LocalWsg;
using Xunit;

namespace BTSTypes.Tests
{
    public class RepositoryTests
    {
        /// <summary>
        /// This is the whole Authorization header value, and tests compare it verbatim with the
        /// header the stub received.
        /// </summary>
        internal const string Token = "Token dXNlcg==";
        /// <summary>
        /// A fixed Guid, so that expected URLs can be built from it. It serves both as repository
        /// id and as project instance id.
        /// </summary>
        internal static readonly Guid ProjectId = new Guid("11111111-2222-3333-4444-555555555555");

        /// <summary>
        /// This six-argument constructor passes no routing proxy, so every request goes straight to
        /// the given stub.
        /// </summary>
        internal static Repository NewRepository(LocalWsgServer server) =>
            new Repository(server.BaseUri.AbsoluteUri, ProjectId.ToString(), null, null, null, new ProductInfo("Tests", "1.0"));

        [Fact]
        public void AProjectIsReadWithItsOutgoingPackages()
        {
            using (var server = new LocalWsgServer
            {
                Respond = r => Tuple.Create(200, @"{""instances"":[{""instanceId"":""" + ProjectId + @""",""schemaName"":""BtsSchema"",""className"":""Proj"",
                    ""properties"":{""Name"":""Bridge"",""Code"":""B-1""},
                    ""relationshipInstances"":[
                      {""className"":""Proj_OPs"",""direction"":""forward"",""relatedInstance"":{""instanceId"":""aaaaaaaa-0000-0000-0000-000000000001"",""schemaName"":""BtsSchema"",""className"":""OP"",""properties"":{""Name"":""Drawings""}}},
                      {""className"":""Proj_OPs"",""direction"":""forward"",""relatedInstance"":{""instanceId"":""aaaaaaaa-0000-0000-0000-000000000002"",""schemaName"":""BtsSchema"",""className"":""OP"",""properties"":{""Name"":""Reports""}}}]}]}")
            })
            {
                // The projection names Name, Code and each outgoing package's Name, and only these
                // are requested.
                var project = NewRepository(server).Projects.Get(ProjectId.ToString(), ProjectId,
                    p => new { p.Name, p.Code, OutgoingPackages = p.OutgoingPackages.Select(op => new { op.Name }) }, Token);

                // The related packages appear in $select as Proj_OPs-forward-OP. StartsWith and
                // EndsWith leave the middle of the query string unchecked.
                Assert.StartsWith("/v2.4/Repositories/" + ProjectId + "/BtsSchema/Proj?$select=Name,Code,Proj_OPs-forward-OP", server.Requests.Single().Url);
                Assert.EndsWith("$filter=$id eq '" + ProjectId + "'", server.Requests.Single().Url);
                Assert.Equal("Bridge", project.Name);
                // The two related instances come back in the order of the answer.
                Assert.Equal(new[] { "Drawings", "Reports" }, project.OutgoingPackages.Select(op => op.Name));
            }
        }
    
        [Fact]
        public void ADraftIsCreatedInItsProjectAndDeleted()
        {
            var draftId = new Guid("dddddddd-0000-0000-0000-000000000001");
            using (var server = new LocalWsgServer())
            {
                // One handler serves both steps: a DELETE gets 200 with an empty object, and any
                // other method gets the 201 created answer carrying draftId.
                server.Respond = r => r.Method == "DELETE" ? Tuple.Create(200, "{}") : Tuple.Create(201,
                    @"{""changedInstance"":{""change"":""Created"",""instanceAfterChange"":{""instanceId"":""" + draftId + @""",""schemaName"":""BtsSchema"",""className"":""OP"",""properties"":{}}}}");
                var repository = NewRepository(server);

                var draft = repository.OutgoingPackages.Create(ProjectId.ToString(), "Weekly drawings", ProjectId, comment: "first issue", authenticationToken: Token);
                // draft.Id is read from the created answer, so the delete reaches draftId's URL
                // only if that answer was parsed.
                repository.OutgoingPackages.Delete(ProjectId.ToString(), draft.Id, Token);

                Assert.Equal(draftId, draft.Id);
                var create = server.Requests[0];
                Assert.Equal("POST", create.Method);
                Assert.Equal("/v2.4/Repositories/" + ProjectId + "/BtsSchema/OP", create.Url);
                var instance = JObject.Parse(create.Body)["instance"];
                Assert.Equal("OP", (string)instance["className"]);
                Assert.Equal("new", (string)instance["changeState"]);
                Assert.Equal("Weekly drawings", (string)instance["properties"]["Name"]);
                Assert.Equal("first issue", (string)instance["properties"]["Comment"]);
                // The draft is tied to its project through a Proj_OPs relationship sent backward,
                // with the project id as related instance.
                var toProject = instance["relationshipInstances"].Single(x => (string)x["className"] == "Proj_OPs");
                Assert.Equal("backward", (string)toProject["direction"]);
                Assert.Equal(ProjectId.ToString(), (string)toProject["relatedInstance"]["instanceId"]);
                Assert.Equal(Token, create.Headers["Authorization"]);

                Assert.Equal("DELETE", server.Requests[1].Method);
                Assert.Equal("/v2.4/Repositories/" + ProjectId + "/BtsSchema/OP/" + draftId, server.Requests[1].Url);
            }
        }
    }
}
