// Stand-in for the maker's thick-client utility library: the user agent that a cloud connector exposes
// (ICloudServiceConnector.UserAgent). No built code reads its members.
namespace Bentley.Cloud.ThickClient.Util
{
    public class ClientUserAgent
    {
    }
}
