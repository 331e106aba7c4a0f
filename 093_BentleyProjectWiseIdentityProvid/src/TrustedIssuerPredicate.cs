using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    /// <summary>
    /// This class provides methods that search lists of <see cref="ITrustedIssuer" /> instances.
    /// </summary>
    internal class TrustedIssuerPredicate
    {
        private readonly string m_issuerNameToFind;

        /// <summary>
        /// Initializes a new instance of the <see cref="TrustedIssuerPredicate" /> class.
        /// </summary>
        /// <param name="nameOfIssuerToFind">Name of the issuer to find.</param>
        public TrustedIssuerPredicate(string nameOfIssuerToFind)
        {
            Uri uriValue = new Uri(nameOfIssuerToFind);
            m_issuerNameToFind = uriValue.AbsoluteUri;
        }

        /// <summary>
        /// Check if an item matches using the name of the issuer.
        /// </summary>
        /// <param name="target">Item to check for a match.</param>
        /// <returns>True if a match is found.</returns>
        public bool DoesMatchByName(ITrustedIssuer target)
        {
            return string.Compare(target.IssuerName, m_issuerNameToFind) == 0;
        }

        /// <summary>
        /// Finds an instance of <see cref="ITrustedIssuer" /> by name.
        /// </summary>
        /// <param name="trustedIssuerList">List of trusted issuers to search.</param>
        /// <param name="issuerName">Name of the issuer to find.</param>
        /// <returns>Instance of <see cref="ITrustedIssuer" /> or null if unable to find.</returns>
        public static ITrustedIssuer FindTrustedIssuerByName(List<ITrustedIssuer> trustedIssuerList, string issuerName)
        {
            TrustedIssuerPredicate predicate = new TrustedIssuerPredicate(issuerName);
            return trustedIssuerList.Find(predicate.DoesMatchByName);
        }
    }
}
