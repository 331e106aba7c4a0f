/*
 * Keeps the refresh token in one value under the current user's registry key. The token is UTF-8
 * encoded, encrypted with DPAPI for the current user, then stored as base64. GetRefreshToken
 * reverses these steps, and saving an empty token deletes the value.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Win32;

namespace Bentley.Deliverables.Login
{
    /// <summary>
    /// Keeps the user's refresh token between sessions in the current user's registry, encrypted for that user.
    /// </summary>
    public class TokenRegistryCache
    {
        private const string c_keyPath = @"Software\Bentley\ProjectWise Deliverables Management connector for ProjectWise\Login";
        private const string c_valueName = "RefreshToken";

        public string GetRefreshToken()
        {
            using (var key = Registry.CurrentUser.OpenSubKey(c_keyPath))
            {
                // A missing key, a value that is not a string, or an empty string all count as no
                // token.
                if (!(key?.GetValue(c_valueName) is string stored) || stored.Length == 0)
                {
                    return null;
                }
                try
                {
                    return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(stored), null, DataProtectionScope.CurrentUser));
                }
                catch (Exception e) when (e is FormatException || e is CryptographicException)
                {
                    return null;
                }
            }
        }

        public void SaveRefreshToken(string refreshToken)
        {
            // Null or empty is never stored; it removes any token already saved.
            if (string.IsNullOrEmpty(refreshToken))
            {
                DeleteRefreshToken();
                return;
            }
            var protectedToken = ProtectedData.Protect(Encoding.UTF8.GetBytes(refreshToken), null, DataProtectionScope.CurrentUser);
            using (var key = Registry.CurrentUser.CreateSubKey(c_keyPath))
            {
                key.SetValue(c_valueName, Convert.ToBase64String(protectedToken));
            }
        }

        public void DeleteRefreshToken()
        {
            // The key is opened writable. If it is missing nothing happens, and the false argument
            // keeps a missing value from throwing.
            using (var key = Registry.CurrentUser.OpenSubKey(c_keyPath, true))
            {
                key?.DeleteValue(c_valueName, false);
            }
        }
    }
}
