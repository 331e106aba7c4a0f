/*
 * Models the JSON reply of the URL directory service so JsonConvert can deserialize it. The
 * provider reads only result.url, the resolved address, and resultInfo.message, where the text
 * "URL not found!" marks a missing key.
 */
namespace Bentley.ConnectCoreLibs.Providers
{
    internal class BuddiJsonResponse
    {
        public RequestObject        request { get; set; }
        public ResultObject         result { get; set; }
        public InfoObject           resultInfo { get; set; }
    }

    internal class RequestObject
    {
        public string       requestId { get; set; }
        public Input[ ]     inputs { get; set; }
    }

    internal class Input
    {
        public string       name { get; set; }
        public string       value { get; set; }
    }

    internal class InfoObject 
    {
        public int          resultCount { get; set; }
        public string       message { get; set; }
    }

    internal class ResultObject
    {
        public string       url { get; set; }
    }
}
