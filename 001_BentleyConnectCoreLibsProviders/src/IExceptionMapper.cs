/*
 * Turns a failed response's phrase, status and JSON body into a ProviderException message.
 */
using System.Net;
using Newtonsoft.Json.Linq;

namespace Bentley.ConnectCoreLibs.Providers
{
    public interface IExceptionMapper
    {
        string MapResultToMessage(string responsePhrase, HttpStatusCode statusCode, JToken body);
    }
}
