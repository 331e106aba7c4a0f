/*
 * Checks PwdmRoutingProxy, which sends a project's requests to the server that a routing lookup
 * names. A repository built with the proxy first calls GetServerUrlByProject in the Pwdm
 * repository of the global server and then sends the request to the returned URL, and two reads
 * cause a single lookup. A repository whose id is the Pwdm repository name is not routed. When the
 * named server fails, the request is repeated on the global server and later requests skip the
 * named server.
 */
using System;
using System.Linq;
using WSGSharp;
using LocalWsg;
using Xunit;

namespace BTSTypes.Tests
{
    public class PwdmRoutingProxyTests
    {
        /// <summary>
        /// Builds a query answer with one Proj instance of the given id, where Name shows which
        /// server answered.
        /// </summary>
        private static string ProjectAnswer(Guid id, string name) =>
            @"{""instances"":[{""instanceId"":""" + id + @""",""schemaName"":""BtsSchema"",""className"":""Proj"",""properties"":{""Name"":""" + name + @"""}}]}";

        /// <summary>
        /// The proxy gets the global URL with the Pwdm repository name, schema and version for its
        /// lookups. The repository gets that same global URL as its own and relies on the proxy to
        /// send requests elsewhere.
        /// </summary>
        private static Repository RoutedRepository(LocalWsgServer global, string repositoryId)
        {
            var productInfo = new ProductInfo("Tests", "1.0");
            var proxy = new PwdmRoutingProxy(global.BaseUri.AbsoluteUri, Repository.PwdmRepositoryName, Repository.PwdmSchemaName,
                Repository.Version, productInfo, null);
            return new Repository(global.BaseUri.AbsoluteUri, repositoryId, null, null, null, productInfo, null, proxy);
        }

        [Fact]
        public void TheRequestsOfAProjectGoToTheServerThatTheRoutingServiceNames()
        {
            var projectId = Guid.NewGuid();
            using (var regional = new LocalWsgServer { Respond = r => Tuple.Create(200, ProjectAnswer(projectId, "Regional")) })
            using (var global = new LocalWsgServer())
            {
                // The global stub plays both roles. A routing lookup, recognised by the operation
                // name in the URL, gets the regional URL, and anything else gets a project named
                // Global, so a Global result means routing did not happen.
                global.Respond = r => r.Url.Contains("GetServerUrlByProject")
                    ? Tuple.Create(201, OperationsTests.ServerUrlAnswer(regional.BaseUri.AbsoluteUri))
                    : Tuple.Create(200, ProjectAnswer(projectId, "Global"));
                var repository = RoutedRepository(global, projectId.ToString());

                var first = repository.Projects.Get(projectId.ToString(), projectId, RepositoryTests.Token);
                var second = repository.Projects.Get(projectId.ToString(), projectId, RepositoryTests.Token);

                Assert.Equal("Regional", first.Name);
                Assert.Equal("Regional", second.Name);
                // Both reads reach the regional server while the global server sees exactly one
                // request, so the looked-up URL is kept for later requests of the same repository.
                Assert.Equal(2, regional.Requests.Count);
                Assert.StartsWith("/v2.4/Repositories/" + projectId + "/BtsSchema/Proj", regional.Requests[0].Url);
                var routing = global.Requests.Single();
                Assert.Equal("/v2.4/Repositories/" + Repository.PwdmRepositoryName + "/BtsSchema/GetServerUrlByProject", routing.Url);
                // The lookup carries the caller's token unchanged in its Authorization header.
                Assert.Equal(RepositoryTests.Token, routing.Headers["Authorization"]);
            }
        }

        [Fact]
        public void ARepositoryThatIsNoProjectIsNotRouted()
        {
            using (var global = new LocalWsgServer { Respond = r => Tuple.Create(200, ProjectAnswer(Guid.Empty, "Global")) })
            {
                // Here the repository id is the Pwdm repository name itself rather than a project
                // Guid.
                var project = RoutedRepository(global, Repository.PwdmRepositoryName)
                    .Projects.Get(Repository.PwdmRepositoryName, Guid.Empty, RepositoryTests.Token);

                Assert.Equal("Global", project.Name);
                Assert.DoesNotContain(global.Requests, r => r.Url.Contains("GetServerUrlByProject"));
            }
        }

        [Fact]
        public void WhenTheNamedServerFailsTheRequestGoesToTheOriginalServerAndRoutingStops()
        {
            var projectId = Guid.NewGuid();
            // The regional stub answers every request with 503 and an empty body.
            using (var regional = new LocalWsgServer { Respond = r => Tuple.Create(503, "") })
            using (var global = new LocalWsgServer())
            {
                global.Respond = r => r.Url.Contains("GetServerUrlByProject")
                    ? Tuple.Create(201, OperationsTests.ServerUrlAnswer(regional.BaseUri.AbsoluteUri))
                    : Tuple.Create(200, ProjectAnswer(projectId, "Global"));
                var repository = RoutedRepository(global, projectId.ToString());

                Assert.Equal("Global", repository.Projects.Get(projectId.ToString(), projectId, RepositoryTests.Token).Name);
                Assert.Equal("Global", repository.Projects.Get(projectId.ToString(), projectId, RepositoryTests.Token).Name);

                // Trace of the counts: the first Get makes a lookup on global (1), fails once on
                // regional, then retries on global (2). The second Get goes straight to global
                // (3), so regional sees one request and global three.
                Assert.Single(regional.Requests);
                Assert.Equal(3, global.Requests.Count);
            }
        }
    }
}
