/*
 * Builds absolute links to two plugin pages under the portal address the transmittal library
 * reports. Each link adds an embeddedin query value with the browser user agent, and the learn-PDF
 * link also passes the learning type and a show flag.
 */
using System;
using System.Collections.Specialized;
using System.Web;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.WebUI.Handlers;

namespace Bentley.Deliverables.WebUI
{
    public static class NavigationUrlGenerator
    {
        public static Uri NavigationEndpointUrl
        {
            get
            {
                UriBuilder builder = new UriBuilder(new Uri(TransmittalLibrary.GetInstance().UrlProvider.PortalUri));
                // The segment is appended straight onto the portal's own path, so a portal path of
                // "/portal/" becomes "/portal/PwePlugin/AuthenticateAndNavigate".
                builder.Path = $"{builder.Path}PwePlugin/AuthenticateAndNavigate";
                // Assigning Query replaces any query string the portal address already carried.
                builder.Query = $"embeddedin={ResourceRequestHandler.pwdmUserAgent}";
                return builder.Uri;
            }
        }

        public static Uri LearnPdfUrl(PdfLearnType learnType, bool forceShow)
        {
            UriBuilder builder = new UriBuilder(new Uri(TransmittalLibrary.GetInstance().UrlProvider.PortalUri));
            builder.Path = $"{builder.Path}PwePlugin/LearnPdf";
            // Parsing the portal's existing query keeps its parameters and adds these three.
            // Values are URL-encoded when the collection is turned back into text.
            NameValueCollection queryParams = HttpUtility.ParseQueryString(builder.Query);
            queryParams["embeddedin"] = ResourceRequestHandler.pwdmUserAgent;
            queryParams["learnType"] = learnType.ToString();
            // bool.ToString produces "True" or "False".
            queryParams["forceShow"] = forceShow.ToString();
            builder.Query = queryParams.ToString();
            return builder.Uri;
        }
    }
}
