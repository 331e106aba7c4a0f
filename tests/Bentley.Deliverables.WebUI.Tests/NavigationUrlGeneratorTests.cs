/*
 * Checks that the navigation URL points at the signed-in portal's AuthenticateAndNavigate page
 * with an embeddedin query. Building the URL also has to go through a token request.
 */
using System;
using Bentley.Deliverables.Gateway.Tests;
using Xunit;

namespace Bentley.Deliverables.WebUI.Tests
{
    public class NavigationUrlGeneratorTests
    {
        [Fact]
        public void ThePortalWindowOpensTheSignedInPortalsNavigationEndpointAsThePlugin()
        {
            var server = DeliverablesServices.Start();

            Uri url = NavigationUrlGenerator.NavigationEndpointUrl;

            Assert.Equal(server.BaseUri + "portal/PwePlugin/AuthenticateAndNavigate", url.GetLeftPart(UriPartial.Path));
            // the plug-in's user agent: <name>/<assembly version>
            Assert.Matches(@"^\?embeddedin=[^&/]+/\d+\.\d+\.\d+\.\d+$", Uri.UnescapeDataString(url.Query));
            // Reading the property makes a sign-in happen, which shows as a request to the token
            // endpoint.
            Assert.Contains(server.Requests, r => r.Path.StartsWith("/ims/connect/token"));
        }
    }
}
