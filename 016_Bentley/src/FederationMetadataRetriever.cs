using System.IdentityModel.Metadata;
using System.IdentityModel.Tokens;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel.Security;
using System.Xml.Schema;
namespace Bentley
{
   public class FederationMetadataRetriever
   {
      #region Members
      private string m_federationMetadataLocation;
      private X509CertificateValidationMode m_certValidationMode;
      private int m_metadataRequestTimeout;
      #endregion

      private X509Certificate2Collection
      GetSigningCertificates (EntityDescriptor entityDescriptor)
      {
         X509RawDataKeyIdentifierClause tokenSigningCert = null;

         X509Certificate2Collection certificates = new X509Certificate2Collection ();

         foreach (RoleDescriptor roleDescriptor in entityDescriptor.RoleDescriptors)
         {
            SecurityTokenServiceDescriptor sts = roleDescriptor as SecurityTokenServiceDescriptor;
            if (null != sts && null != sts.Keys)
            {
               foreach (KeyDescriptor keyDescriptor in sts.Keys)
               {
                  // The MEX end point should have a signing key; that key will be used to
                  // sign the tokens issued by the issuer, so that this MEX end point is trusting.
                  if ((KeyType.Signing == keyDescriptor.Use) && (null != keyDescriptor.KeyInfo) && keyDescriptor.KeyInfo.TryFind (out tokenSigningCert) && (null != tokenSigningCert))
                  {
                     certificates.Add (new X509Certificate2 (tokenSigningCert.GetX509RawData ()));
                  }
               }
            }
         }

         return certificates;
      }
   }
}
