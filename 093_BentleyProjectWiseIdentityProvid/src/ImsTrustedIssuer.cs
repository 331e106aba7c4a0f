using System;
using System.Diagnostics.CodeAnalysis;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// This class extends TrustedIssuer with IMS search api url.
    /// </summary>
    public class ImsTrustedIssuer : TrustedIssuer
    {
        /// <summary>
        /// Gets or sets url of Search API for IMS
        /// </summary>
        public string SearchApiUrl { get; set; }

        /// <summary>
        /// Gets or sets url of Active STS
        /// </summary>
        public string ActiveStsUrl { get; set; }

        public new string IssuerName
        {
            get
            {
                return base.IssuerName;
            }

            set
            {
                if (string.IsNullOrEmpty(value))
                    base.IssuerName = value;
                else
                {
                    //Issuer name is expected to be absolute uri. It must close with slash character if it is missing in the incoming argument otherwise search api doesn't return user data.
                    //Basically this makes identity provider configuration defined here compliant with active sts setting definition.
                    Uri uriValue = new Uri(value);
                    base.IssuerName = uriValue.AbsoluteUri;
                }
            }
        }

        [SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
        public ImsTrustedIssuer()
        {
            AddClaimMapping(new ImsClaimMapping("Group", "Group", "GroupName"));
            AddClaimMapping(new ImsClaimMapping("GroupId", "GroupId", "GroupId"));
        }
    }
}
