/*
 * Hands the outgoing HTTP request to a before-request handler, which may replace it.
 */
using System.Net.Http;

namespace Yarc.Events
{
    public class HandleBeforeRequestEventContext
    {
        public virtual HttpRequestMessage Request { get; set; }
    }
}
