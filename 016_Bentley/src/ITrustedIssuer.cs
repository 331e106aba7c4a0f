using System;
using System.Linq;
namespace Bentley
{
    /// <summary>
    /// Represents a TrustedIssuer.
    /// </summary>
    public interface ITrustedIssuer
    {
        /// <summary>
        /// A uniquely identifiable string for the Trusted Issuer.
        /// </summary>
        String IssuerName { get; set; }

        /// <summary>
        /// The thumbprint of a token signing certificate associated with the Trusted Issuer.
        /// </summary>
        String Thumbprint { get; set; }

        /// <summary>
        /// Location to the .xml containing the Federation Metadata of the Security Token Service (STS).
        /// </summary>
        String FederationMetadataLocation { get; set; }

        /// <summary>
        /// Request time out in miliiseconds for retrieving the metadata file or the security token from the STS.
        /// </summary>
        int Timeout { get; set; }

        /// <summary>
        /// When the cached metadata will be retrieved and updated.
        /// </summary>
        TimeSpan UpdateFrequency { get; set; }

        /// <summary>
        /// Last retrieval of metadata.
        /// </summary>
        DateTime LastMetadataAccess { get; set; }

        /// <summary>
        /// Provider type, maybe used when more than one type of user profile providers (e.g. IMS, LDAP) are set up.
        /// </summary>
        string ProviderType { get; set; }

        /// <summary>
        /// Add a claim into the map table.
        /// </summary>
        void AddClaimMapping(IClaimMapping claimMapping);

        /// <summary>
        /// Given a claim type uri, returns the claim type key.
        /// </summary>
        string GetClaimTypeKeyForClaimUri(string claimTypeUri);

        /// <summary>
        /// Predicate that helps finding specified issuer by name in an enumerable collection.
        /// </summary>
        public class TrustedIssuerPredicate
        {
            private string m_issuerNameToFind;

            /// <summary>
            /// Constructor for TrustedIssuerPredicate.
            /// </summary>
            ///<param name="nameOfIssuerToFind">issuer name to find</param>
            public TrustedIssuerPredicate(string nameOfIssuerToFind)
            {
                m_issuerNameToFind = nameOfIssuerToFind;
            }

            /// <summary>
            /// Check if the issuer name of the trusted issuer matches with the issuer name being searched for.
            /// </summary>
            /// <param name="target">ITrustedIssuer being matched</param>
            /// <returns>true if there is a match, false otherwise</returns>
            public bool DoesMatchByName(ITrustedIssuer target)
            {
                return (0 == String.Compare(target.IssuerName, m_issuerNameToFind));
            }
        }
    }
}
