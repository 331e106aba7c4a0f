using System;
using System.Collections.Generic;
using System.IdentityModel;
using System.IdentityModel.Configuration;
using System.IdentityModel.Tokens;
using System.IO;
using System.Linq;
using System.Security.Claims;
using System.Xml;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.IdentityProviderRelyingParty.Core
{
    public class CoreClaimsIdentityProvider
    {
        public bool ValidateSecurityToken(string tokenString, IClaimStore claimStore)
        {
            // in some cases the config file we load is not the one that was used to resolve
            // the configuration, we need to return it as on out parameter as well to allow the update logic
            // (in ValidateSecurityTokenInternal) to work with the right configuration file
            List<ITrustedIssuer> updatableTrustedIssuers = null;
            string configFilePath = null;
            try
            {
                return ValidateSecurityTokenInternal(tokenString, claimStore, ref updatableTrustedIssuers, out configFilePath);
            }
            catch (SecurityTokenValidationException e)
            {
                Log.Debug(Logging.Namespace, this, String.Format("SecurityTokenValidationException occurred: {0}", e));
            }
            catch (SignatureVerificationFailedException e)
            {
                Log.Debug(Logging.Namespace, this,
                    String.Format("SignatureVerificationFailedException occurred: {0}", e));
            }
            catch (EncryptedTokenDecryptionFailedException e)
            {
                Log.Debug(Logging.Namespace, this,
                    String.Format("EncryptedTokenDecryptionFailedException occurred: {0}", e));
            }
            catch (SecurityTokenException e)
            {
                // some other validation exceptions
                Log.Debug(Logging.Namespace, this,
                    String.Format("SecurityTokenException occurred: {0}", e));
                if (!String.IsNullOrWhiteSpace(configFilePath))
                {
                    try
                    {
                        Log.Debug(Logging.Namespace, this,
                    String.Format("Will try to update signing certificate's thumbprint from federation metadata if it is configured in '{0}' config file",
                    configFilePath));
                        var updater = new StsSigningCertificateThumbprintUpdater(configFilePath);
                        if (updater.UpdateThumprints(updatableTrustedIssuers))
                        {
                            // retry the validation if some thumbprints might have been updated
                            Log.Debug(Logging.Namespace, this, "Validating security token after thumbprint update...");
                            return ValidateSecurityTokenInternal(tokenString, claimStore, ref updatableTrustedIssuers, out configFilePath);    
                        }
                    }
                    catch (Exception ex)
                    {
                        Log.Debug(Logging.Namespace, this,
                            String.Format("Exception when updating thumbprint from metadata {0}", ex));
                    }
                }
            }
            catch (Exception e)
            {
                Log.Debug(Logging.Namespace, this, String.Format("Exception occurred: {0}", e));
            }
            return false;
        }

        private bool ValidateSecurityTokenInternal(string tokenString,
            IClaimStore claimStore, ref List<ITrustedIssuer> updatableTrustedIssuers, out string configFilePath)
        {
            IdentityConfiguration identityConfiguration = ConfigurationHelper.GetIdentityConfiguration(out configFilePath);

            BentleyIssuerNameRegistry bentlyIssuerNameRegistry =
                identityConfiguration.IssuerNameRegistry as BentleyIssuerNameRegistry;
            var tokenAttributes = TokenHelper.GetTokenAttributes(tokenString, identityConfiguration);

            // see if we have expected details and config pieces we need
            var issuer = tokenAttributes == null ? null : tokenAttributes.issuer;
            var token = identityConfiguration.SecurityTokenHandlers.ReadToken(new XmlTextReader(new StringReader(tokenString)) { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null });

            // Store Issuer of the token if found.
            bool hasIssuer = !String.IsNullOrWhiteSpace(issuer);
            if (bentlyIssuerNameRegistry != null)
            {
                if (!hasIssuer)
                {

                    updatableTrustedIssuers = bentlyIssuerNameRegistry.UpdatableTrustedIssuers;
                }
                else
                {
                    // NOTE: In order to have parity with WCF (which always works with Absolute URIs) we 
                    // always return absolute URIs.
                    try
                    {
                        Uri issuerUri = new Uri(issuer);
                        issuer = issuerUri.AbsoluteUri;
                    }
                    catch { }

                    claimStore.AddClaim("Issuer", issuer);

                    // Check for configured issuer
                    updatableTrustedIssuers = new List<ITrustedIssuer>();
                    foreach (var ti in bentlyIssuerNameRegistry.UpdatableTrustedIssuers)
                    {
                        if (string.CompareOrdinal(ti.IssuerName, issuer) == 0)
                        {
                            updatableTrustedIssuers.Add(ti);
                            // we need to collect all updatable trusted issuers with same issuer name, out of them
                            // we don't know which one was used to validate the token, so we can't break the loop here
                            // and we can't take the first item from the list, searching for the right one will be
                            // done in RetrieveClaims (which is after the successful validation of the token)
                        }
                    }
                }
            }

            // Validate security token with configuration based registry.
            // NOTE: Just to comply with WCF's token validation mechanism.
            // NOTE: WCF configuration for all sts providers will also have ConfigurationBasedRegistry.
            var claimsIdentityCollection = identityConfiguration.SecurityTokenHandlers.ValidateToken(token);

            if (claimsIdentityCollection == null || 1 != claimsIdentityCollection.Count || !claimsIdentityCollection.First().IsAuthenticated)
            {
                Log.Debug(Logging.Namespace, this, "Security token is not valid.");
                return false;
            }
            var claimsIdentity = claimsIdentityCollection.First();
            // NOTE: Authorization is done on Backend based on Claims and this code snippet will change according to Backend API.

            bool tokenIsValid = false;
            if (bentlyIssuerNameRegistry != null)
            {
                var trustedIssuer = bentlyIssuerNameRegistry.FindTrustedIssuerByName(issuer);

                // in this layer we do not know whether SecurityTokenException was caused
                // by an untrusted issuer, since we don't know if we correctly matched the signature,
                // we would need to go through all trusted issuers, because we retrieved only a subset of it
                // in ValidateSecurityTokenInternal (which should actually never happen as we already calculated
                // updatableTrustedIssuers based on metadata match which is basically superset of the issuers
                // we found by checking signature), but instead let this situation to be handled in Community
                // for now, we don't support metadata configured RPs with intranet STSes protected with windows
                // auth, if we do so in the future, we can address it here
                if (trustedIssuer != null)
                    tokenIsValid = RetrieveClaims(tokenString, claimsIdentity, claimStore, !hasIssuer, trustedIssuer);

            }

            return tokenIsValid;
        }

        protected virtual bool RetrieveClaims(string tokenString, ClaimsIdentity claimsIdentity, IClaimStore claimStore, bool retrieveIssuer, ITrustedIssuer ti)
        {
            if (claimsIdentity == null || claimStore == null)
            {
                return false;
            }
            foreach (Claim claim in claimsIdentity.Claims)
            {
                string keyForClaimUri = ti.GetClaimTypeKeyForClaimUri(claim.Type);
                if (keyForClaimUri == null)
                {
                    // NOTE: Claim type will be included in response only if it is configured.
                    // Nothing is done if Claim type is not configured.
                    continue;
                }

                // Add to claims container.
                claimStore.AddClaim(keyForClaimUri, claim.Value);

                // If nameIdentifier claim is found by default we would consider the issuer of this claim 
                // as the issuer of the token.
                // NOTE: This is done to mimic WCF behaviour.
                if (retrieveIssuer &&
                    claim.Type == ClaimTypes.NameIdentifier)
                {
                    try
                    {
                        Uri issuerUri = new Uri(claim.Issuer);
                        string uriIssuer = issuerUri.AbsoluteUri;
                        claimStore.AddClaim("Issuer", uriIssuer);
                    }
                    catch
                    {
                        claimStore.AddClaim("Issuer", claim.Issuer);
                    }
                    
                }
            }

            return true;
        }
    }
}
