/*
 * Describes one storage gateway endpoint and converts it to and from AssetWiseConfiguration. The
 * configuration holds only URLs and flags. When built from it, Name and Id are derived from
 * GatewayURL, and converting back drops both of them.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using static BTSTypes.Operations;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class EBStorageSettings
    {
        public Guid Id;
        public string Name;
        public string GatewayURL;
        public string PortalURL;
        public bool IsPortalClassic;
        public bool IsEnabled;

        public EBStorageSettings(Guid id, string name, string gatewayURL, string portalURL, bool isPortalClassic)
        {
            Id = id;
            Name = name;
            GatewayURL = gatewayURL;
            PortalURL = portalURL;
            IsPortalClassic = isPortalClassic;
            IsEnabled = true;
        }

        internal EBStorageSettings(AssetWiseConfiguration config)
        {
            GatewayURL = config.GatewayURL;
            PortalURL = config.PortalURL;
            IsPortalClassic = config.IsPortalClassic;
            IsEnabled = config.IsEnabled;

            // With a null or empty GatewayURL, Name stays null and Id stays Guid.Empty. A
            // non-empty value that is not an absolute URI makes the Uri constructor throw.
            if (!string.IsNullOrEmpty(GatewayURL))
            {
                Name = new Uri(GatewayURL).Host;
                Id = ToGuid(GatewayURL);
            }
        }

        private static Guid ToGuid(string src)
        {
            byte[] stringbytes = Encoding.UTF8.GetBytes(src);

            using (SHA1CryptoServiceProvider cryptoService = new SHA1CryptoServiceProvider())
            {
                byte[] hashedBytes = cryptoService.ComputeHash(stringbytes);

                // SHA-1 produces 20 bytes, and keeping the first 16 fits the Guid constructor, so
                // the same URL string always maps to the same Id.
                Array.Resize(ref hashedBytes, 16);

                return new Guid(hashedBytes);
            }
        }

        internal AssetWiseConfiguration ToAssetWiseConfiguration()
        {
            return new AssetWiseConfiguration()
            {
                GatewayURL = GatewayURL,
                PortalURL = PortalURL,
                IsPortalClassic = IsPortalClassic,
                IsEnabled = IsEnabled,
            };
        }
    }
}
