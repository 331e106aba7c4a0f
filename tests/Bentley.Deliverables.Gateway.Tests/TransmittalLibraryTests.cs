/*
 * Checks TransmittalLibrary's sign-in and its read of correspondence subtypes against the local
 * deliverables services. In the first test, GetInstance signs in from the saved token and then
 * reads the subtypes with a single request under /bts/ that carries the new bearer token. The
 * second test revokes that token so GetInstance fails with a display message. It then starts the
 * services again and asks for a project the service does not know.
 */
using System;
using System.Linq;
using Bentley.Deliverables.Tests;
using Bentley.Deliverables.Common.Exceptions;
using Bentley.Deliverables.Login;
using BRIRIBEX.Model.Enum;
using Xunit;

// The library and its sign-in are one instance a process, and the tests sign in and out: one test at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Bentley.Deliverables.Gateway.Tests
{
    [Collection("deliverables services")]
    public class TransmittalLibraryTests
    {
        [Fact]
        public void TheLibrarySignsInWithTheSavedTokenAndReadsTheProjectsCorrespondenceSubtypes()
        {
            var server = DeliverablesServices.Start();

            var library = TransmittalLibrary.GetInstance();
            var subtypes = library.GetAvailableGeneralCorrespondenceSubtypes(new LogScope("tests").Start("correspondence subtypes"), DeliverablesServices.ProjectKey);

            Assert.Equal("user7@example.test", library.CurrentUser);
            Assert.Equal(new[] { "Letter", "Memo" }, subtypes.Select(s => s.Name));
            Assert.All(subtypes, s => Assert.Equal(PackageType.Correspondence, s.PackageType));
            // Single fails if more than one request went under /bts/, so the subtype list must
            // come from exactly one read.
            var read = server.Requests.Single(r => r.Path.StartsWith("/bts/"));
            // Only the path up to the query string is fixed; the query itself is not checked.
            Assert.StartsWith("/bts/v2.4/Repositories/" + DeliverablesServices.ProjectKey + "/BtsSchema/Proj?", read.Path);
            Assert.Equal("Bearer access-2", read.Headers["Authorization"]);
            // The portal address is served by the local service, so the library's UrlProvider must
            // point under the same base URI.
            Assert.Equal(server.BaseUri + "portal/", library.UrlProvider.PortalUri);
        }

        [Fact]
        public void ARefusedSignInAndAnUnknownProjectAreReportedForDisplay()
        {
            var server = DeliverablesServices.Start();
            // Logging out and then saving a refresh token the service refuses leaves GetInstance
            // with no way to sign in.
            OidcLogin.Instance.Logout();
            new TokenRegistryCache().SaveRefreshToken("refresh-revoked");

            var refused = Assert.Throws<ForDisplayException>(() => TransmittalLibrary.GetInstance());
            Assert.Equal("Token client not logged in", refused.Message);

            // Starting the services again lets the next GetInstance succeed after the refused
            // attempt.
            DeliverablesServices.Start();
            var library = TransmittalLibrary.GetInstance();
            // Assert.Throws matches the exact type, so an unknown project must surface as a plain
            // Exception, not as a derived one such as ForDisplayException.
            var unknown = Assert.Throws<Exception>(() =>
                library.GetAvailableGeneralCorrespondenceSubtypes(new LogScope("tests").Start("correspondence subtypes"), "99999999-0000-0000-0000-000000000000"));
            Assert.Equal("Error project not found", unknown.Message);
        }
    }
}
