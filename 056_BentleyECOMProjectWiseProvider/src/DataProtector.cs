/*
 * Encrypts text with RSA using a key pair loaded from an embedded XML string, and stores the
 * ciphertext as a binary value under a subkey of HKEY_LOCAL_MACHINE. The reverse path reads that
 * binary value and decrypts it back to UTF-8 text. Both registry methods go through the internal
 * helpers, which each build a fresh provider in the machine key store and load the same XML key,
 * so a stored value can only be read back with that key.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

namespace Bentley.ECOM.ProjectWiseProvider
{
    /// <summary>
    /// Serves as a single entrpoint for all cryptography services in the ProjectWise ECOM environment.
    /// </summary>
    public class DataProtector
    {
        #region Internal Crypto helper functions

        // Password encryption key (RSA key as XML).
        internal static string rsaXmlString = "<RSAKeyValue><Modulus>RSA_MODULUS_PLACEHOLDER</Modulus><Exponent>RSA_EXPONENT_PLACEHOLDER</Exponent><P>RSA_P_PLACEHOLDER</P><Q>RSA_Q_PLACEHOLDER</Q><DP>RSA_DP_PLACEHOLDER</DP><DQ>RSA_DQ_PLACEHOLDER</DQ><InverseQ>RSA_INVERSEQ_PLACEHOLDER</InverseQ><D>RSA_D_PLACEHOLDER</D></RSAKeyValue>";
        /// <summary>
        /// The false flag selects PKCS#1 v1.5 padding rather than OAEP, which limits the UTF-8
        /// input to the modulus size minus 11 bytes (for instance 245 bytes for a 2048-bit
        /// modulus); longer text throws CryptographicException.
        /// </summary>
        internal static byte[] EncryptString(string plainText)
        {
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(new CspParameters() { Flags = CspProviderFlags.UseMachineKeyStore });
            rsa.FromXmlString(rsaXmlString);

            UTF8Encoding enc = new UTF8Encoding();
            byte[] buffer = enc.GetBytes(plainText);
            byte[] encbuff = rsa.Encrypt(buffer, false);
            return encbuff;
        }

        /// <summary>
        /// Padding must match EncryptString; bytes not produced with this key and padding make
        /// Decrypt throw CryptographicException.
        /// </summary>
        internal static string DecryptString(byte[] encrypted)
        {
            RSACryptoServiceProvider rsa = new RSACryptoServiceProvider(new CspParameters() { Flags = CspProviderFlags.UseMachineKeyStore });
            rsa.FromXmlString(rsaXmlString);

            var decryptedBytes = rsa.Decrypt(encrypted, false);
            UTF8Encoding enc = new UTF8Encoding();
            string plainText = enc.GetString(decryptedBytes);
            return plainText;

        }

        #endregion

        // Store the encrypted string to the registry
        public static void EncryptStringToRegistry(string plainText, string key, string valueName)
        {
            var encryptedBytes = EncryptString(plainText);

            var localMachine = Registry.LocalMachine;
            // Opened writable; if the subkey does not exist this returns null and nothing is
            // written, with no error raised, since the subkey is never created here.
            var subKey = localMachine.OpenSubKey(key, true);
            if (subKey != null)
            {   // Don't worry if the value exists since we create or update
                // A byte array is stored as a binary registry value, replacing any earlier value
                // of that name.
                subKey.SetValue(valueName, encryptedBytes);
                subKey.Close();
            }
            localMachine.Close();
           
        }

        // Retrieve the encrypted string from the registry and unencrypt it for use
        public static string DecryptStringFromRegistry(string key, string valueName)
        {
            byte[] encryptedBytes = null;
            // A null value name returns null before the registry is touched.
            if (valueName == null)
                return null;

            var localMachine = Registry.LocalMachine;
            var subKey = localMachine.OpenSubKey(key, false);

            if (subKey != null)
            {
                    // The as cast yields null when the value is missing or has a non-binary type,
                    // which leads to a null result below.
                    encryptedBytes = subKey.GetValue(valueName) as byte[];
                    subKey.Close();
            }

            localMachine.Close();

            if (encryptedBytes == null)
                return null;

            return DecryptString(encryptedBytes);

        }
    }
}
