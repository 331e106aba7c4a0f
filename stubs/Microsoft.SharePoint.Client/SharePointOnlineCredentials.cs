// Stand-in for the SharePoint client object model: SharePoint Online's sign-in, a sign-in service that can't be
// had here. It signs in nobody: asking for its cookie fails.
namespace Microsoft.SharePoint.Client
{
    using System;
    using System.Net;
    using System.Security;

    public class SharePointOnlineCredentials : ICredentials
    {
        public SharePointOnlineCredentials(string username, SecureString password)
        {
            UserName = username;
        }

        public string UserName { get; private set; }

        public string GetAuthenticationCookie(Uri url)
        {
            throw new NotSupportedException("SharePoint Online sign-in is not available");
        }

        public NetworkCredential GetCredential(Uri uri, string authType)
        {
            return null;
        }
    }
}
