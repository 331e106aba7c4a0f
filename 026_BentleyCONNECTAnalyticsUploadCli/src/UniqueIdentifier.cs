/*
 * Builds a version-5 name-based UUID as RFC 4122 describes. The name is the object type followed
 * by each id. The namespace bytes and the UTF-8 name are hashed together with SHA-1. The first 16
 * hash bytes, with the version and variant bits set, become the Guid, so equal inputs give equal
 * Guids on any machine and in any culture.
 */
namespace Bentley.CONNECT.Analytics.UploadClient
{
    using System;
    using System.Globalization;
    using System.Security.Cryptography;
    using System.Text;

    /// <summary>
    /// Makes stable identifiers from a namespace and a list of ids (name-based UUID, version 5).
    /// </summary>
    public static class UniqueIdentifier
    {
        /// <summary>
        /// The same namespace, object type and ids always give the same identifier.
        /// </summary>
        public static Guid FromNamespaceAndIds(Guid uniqueContext, string objectType, params object[] ids)
        {
            var name = new StringBuilder(objectType);
            foreach (var id in ids)
            {
                // Ids are joined with '/' in invariant culture, so type Project with ids 7 and "a"
                // gives "Project/7/a".
                name.Append('/').Append(Convert.ToString(id, CultureInfo.InvariantCulture));
            }

            byte[] ns = uniqueContext.ToByteArray();
            // Guid.ToByteArray stores the first three fields little-endian; reversing them gives
            // the big-endian order the standard hashes.
            SwapByteOrder(ns);
            byte[] nameBytes = Encoding.UTF8.GetBytes(name.ToString());
            byte[] hash;
            using (var sha1 = SHA1.Create())
            {
                var input = new byte[ns.Length + nameBytes.Length];
                Buffer.BlockCopy(ns, 0, input, 0, ns.Length);
                Buffer.BlockCopy(nameBytes, 0, input, ns.Length, nameBytes.Length);
                hash = sha1.ComputeHash(input);
            }

            var result = new byte[16];
            Array.Copy(hash, result, 16);
            // The high nibble of byte 6 becomes 5 (the version), and the top two bits of byte 8
            // become 10 (the variant).
            result[6] = (byte)((result[6] & 0x0F) | 0x50);
            result[8] = (byte)((result[8] & 0x3F) | 0x80);
            SwapByteOrder(result);
            return new Guid(result);
        }

        private static void SwapByteOrder(byte[] guid)
        {
            Array.Reverse(guid, 0, 4);
            Array.Reverse(guid, 4, 2);
            Array.Reverse(guid, 6, 2);
        }
    }
}
