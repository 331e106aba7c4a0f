using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace WSGSharp
{
    /// <summary>
    /// The error body that the WSG service returns.
    /// </summary>
    public class WSGServerError
    {
        public string ErrorId { get; set; }

        public string ErrorMessage { get; set; }

        public string ErrorDescription { get; set; }

        public Dictionary<string, JToken> AdditionalData { get; set; }
    }
}
