/*
 * Checks the search-service client against a LocalServer that answers with canned JSON shaped like
 * a search response (numFound, start, docs). Docs builds that envelope and User builds one user
 * document, so each test can script what the service returns for each request. The tests then read
 * back the request paths and Authorization headers the server recorded. They cover reading a
 * token's groups, paging through the members of a group, and what each lookup returns when the
 * service answers with an error status.
 */
using System;
using System.Linq;
using Bentley.ProjectWise.IdentityProviderRelyingParty.Core;
using Xunit;

namespace Bentley.ProjectWise.IdentityProviderRP.Core.Tests
{
    public class ImsSearchApiProviderTests
    {
        /// <summary>
        /// numFound is the total the client is told to expect, and it may exceed the docs passed
        /// here, so a test can force the client to page; start is fixed at 0.
        /// </summary>
        static string Docs(int numFound, params string[] docs)
        {
            return "{\"response\":{\"numFound\":" + numFound + ",\"start\":0,\"docs\":[" + string.Join(",", docs) + "]}}";
        }

        /// <summary>
        /// With a group, the user doc gets parallel one-element arrays: GroupName, GroupId (the
        /// name prefixed with "g-") and IsFederatedGroup set to true. Without one it holds only
        /// UserId and an Email derived from the id.
        /// </summary>
        static string User(string id, string group = null)
        {
            return "{\"UserId\":\"" + id + "\",\"Email\":\"" + id + "@example.org\""
                + (group == null ? "" : ",\"GroupName\":[\"" + group + "\"],\"GroupId\":[\"g-" + group + "\"],\"IsFederatedGroup\":[true]") + "}";
        }

        [Fact]
        public void GetUserGroupsReadsTheGroupsOfTheTokensUser()
        {
            // The single user holds parallel arrays, so the assertion shows the client pairs
            // GroupName, GroupId and IsFederatedGroup by position: Design/g1/False and
            // Review/g2/True.
            using (var server = new LocalServer(r => Tuple.Create(200, Docs(1,
                "{\"UserId\":\"u1\",\"GroupName\":[\"Design\",\"Review\"],\"GroupId\":[\"g1\",\"g2\"],\"IsFederatedGroup\":[false,true]}"))))
            {
                var groups = ImsSearchApiProvider.GetUserGroups(server.Url, "the-token", 5000);

                Assert.Equal(new[] { "Design/g1/False", "Review/g2/True" }, groups.Select(g => g.GroupName + "/" + g.GroupId + "/" + g.IsFederatedGroup).ToArray());
                // The token is not in the query; it travels in the Authorization header with a
                // SAML scheme.
                Assert.Equal("/token/IMS/User/select?wt=json&indent=true", server.Requests.Single());
                Assert.Equal("SAML the-token", server.Authorizations.Single());
            }
        }

        [Fact]
        public void GetMembersOfGroupFetchesTheRemainingRowsUntilAllAreFound()
        {
            // The first answer reports numFound 3 but holds two docs. The client must then ask
            // from start 2 for the one remaining row, which this handler answers with user c.
            using (var server = new LocalServer(r => r.QueryString["start"] == "2"
                ? Tuple.Create(200, Docs(3, User("c", "Design")))
                : Tuple.Create(200, Docs(3, User("a", "Design"), User("b")))))
            {
                var members = ImsSearchApiProvider.GetMembersOfGroup(server.Url, "t", 5000, "Design");

                Assert.Equal(new[] { "a", "b", "c" }, members.Select(m => m.UserId).ToArray());
                Assert.Equal("g-Design", members[2].GroupName.Single().GroupId);
                Assert.Equal(2, server.Requests.Count);
                // Quotes in the recorded query are normalized to %22, so the check holds whether
                // or not the client encoded them.
                Assert.EndsWith("fq=GroupName:%22Design%22&start=2&rows=1", server.Requests[1].Replace("\"", "%22"));
            }
        }

        [Fact]
        public void AFailingSearchServiceGivesNoGroupsAndNoMembers()
        {
            // Status 500 with an empty body: the group lookup gives an empty list while the
            // organization lookup gives null, two different failure results for callers to handle.
            using (var server = new LocalServer(r => Tuple.Create(500, "")))
            {
                Assert.Empty(ImsSearchApiProvider.GetUserGroups(server.Url, "t", 5000));
                Assert.Null(ImsSearchApiProvider.GetUsersOfOrganization(server.Url, "t", 5000, "org"));
            }
        }
    }
}
