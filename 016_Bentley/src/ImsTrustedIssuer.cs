using System;
using System.Collections.Generic;
namespace Bentley
{
    public class ImsTrustedIssuer : TrustedIssuer
    {
        #region Members
        /// <summary>
        /// URL of the STS's search API; needed for querying group membership for a SAML assertion.
        /// </summary>
        protected String m_searchApiUrl;
        /// <summary>
        /// STS address of the WS-endpoint (port.wst) that consumes WS-Trust RequestSecurityToken message and returns an OS tokenon success operation.
        /// </summary>
        protected String m_activeStsUrl;

        /// <summary>
        /// Since IMS Search API results returns a bunch of fields that cannot be filled into one claim type, we need a dictionary to map the fields to the claim entries.
        /// The dictionary takes field name as the key, and takes the list of corresponding claim type keys as the value.
        /// For example, 
        /// m_searchApiFieldMapping["RoleName"].Add("UsageRight");
        /// </summary>
        protected Dictionary<string, List<string>> m_searchApiFieldMapping { get; set; }

        #endregion

        public ImsTrustedIssuer()
        {
            this.m_searchApiFieldMapping = new Dictionary<string, List<string>>();
            IImsClaimMapping groupMap = new ImsClaimMapping("Group", "Group", "GroupName");
            this.AddClaimMapping(groupMap);
            String groupIdString = "GroupId";
            IImsClaimMapping groupIdMap = new ImsClaimMapping(groupIdString, groupIdString, groupIdString);
            this.AddClaimMapping(groupIdMap);
        }
        /// <summary>
        /// URL of the STS's search API; needed for querying group membership for a SAML assertion.
        /// </summary>
        public virtual String SearchApiUrl
        {
            get
            {
                return this.m_searchApiUrl;
            }
            set
            {
                this.m_searchApiUrl = value;
            }
        }

        /// <summary>
        /// STS address of the WS-endpoint (port.wst) that consumes WS-Trust RequestSecurityToken messge and returns an OS token on success operation.
        /// </summary>
        public virtual String ActiveStsUrl
        {
            get
            {
                return this.m_activeStsUrl;
            }
            set
            {
                this.m_activeStsUrl = value;
            }
        }

        /// <summary>
        /// Given a field name in search API result, returns a list of corresponding claim type keys.
        /// </summary>
        public List<string> GetClaimTypeKeyForSearchApiField(string searchApiResultField)
        {
            if (!m_searchApiFieldMapping.ContainsKey(searchApiResultField))
                return null;

            return m_searchApiFieldMapping[searchApiResultField];
        }
    }
}
