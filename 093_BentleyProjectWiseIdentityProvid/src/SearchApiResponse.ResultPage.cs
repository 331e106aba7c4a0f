using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// JSON search API response contract
    /// </summary>
    [DataContract]
    public class SearchApiResponse
    {
        /// <summary>
        /// Gets and sets user numfound
        /// </summary>
        [DataMember(Name = "numFound")]
        public int NumFound { get; set; }

        /// <summary>
        /// Gets and sets start count of the request
        /// </summary>
        [DataMember(Name = "start")]
        public int Start { get; set; }

        /// <summary>
        /// Gets and sets Max score
        /// </summary>
        [DataMember(Name = "maxScore")]
        public double MaxScore { get; set; }

        /// <summary>
        /// Gets and sets list of result docs
        /// </summary>
        [DataMember(Name = "docs")]
        public List<SearchApiResponseDoc> Docs { get; set; }
    }
}
