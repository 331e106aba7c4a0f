/*
 * Holds a service response as three name-to-value maps: the request, its inputs and its result.
 */
using System.Collections.Generic;

namespace IssuesProvider
{
    public class ServiceResponse
    {
        public Dictionary<string, object> request { get; set; }
        public Dictionary<string, object> inputs { get; set; }
        public Dictionary<string, object> result { get; set; }
    }
}
