using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// Represents the Response of API queries to the Bentley Universal Discovery and Integration (BUDDI) service.
    /// </summary>
    [DataContract]
    public class BuddiApiResponse
    {
        /// <summary>
        /// Gets or sets the request.
        /// </summary>
        [DataMember(Name = "request")]
        public BuddiApiRequest Request { get; set; }

        /// <summary>
        /// Gets or sets the result info.
        /// </summary>
        [DataMember(Name = "resultInfo")]
        public BuddiApiResultInfo ResultInfo { get; set; }

        /// <summary>
        /// Gets or sets the result.
        /// </summary>
        [DataMember(Name = "result")]
        public BuddiApiResult Result { get; set; }
    }

    [DataContract]
    public class BuddiApiRequest
    {
        /// <summary>
        /// Gets or sets the request identifier.
        /// </summary>
        [DataMember(Name = "requestId")]
        public string RequestId { get; set; }

        /// <summary>
        /// Gets or sets the inputs to BUDDI.
        /// </summary>
        [DataMember(Name = "inputs")]
        public IEnumerable<BuddiApiInput> Inputs { get; set; }
    }

    [DataContract]
    public class BuddiApiResultInfo
    {
        /// <summary>
        /// Gets or sets the count of results in the response.
        /// </summary>
        [DataMember(Name = "resultCount")]
        public int ResultCount { get; set; }

        /// <summary>
        /// Gets or sets the message.
        /// </summary>
        [DataMember(Name = "message")]
        public string Message { get; set; }
    }

    [DataContract]
    public class BuddiApiResult
    {
        [DataMember(Name = "url")]
        public string Url { get; set; }
    }

    [DataContract]
    public class BuddiApiInput
    {
        /// <summary>
        /// Gets or sets the name of the input (a query parameter of the request).
        /// </summary>
        [DataMember(Name = "name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the value of the input.
        /// </summary>
        [DataMember(Name = "value")]
        public string Value { get; set; }
    }
}
