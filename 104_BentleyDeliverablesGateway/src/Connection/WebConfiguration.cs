/*
 * Decides once per process whether SSL certificate validation stays on, by reading a machine-wide
 * registry value and caching the negated answer in a nullable static field. The value counts as
 * "skip validation" when it parses as true or as a nonzero integer; anything else leaves
 * validation on.
 */
using Microsoft.Win32;

namespace Bentley.Deliverables.Gateway.Connection
{
    public static class WebConfiguration
    {
        private static bool? s_isSslValidationEnabled;

        public static bool IsSslValidationEnabled
        {
            get
            {
                // Null means the registry has not been read yet, so the lookup happens only on the
                // first access.
                if (s_isSslValidationEnabled == null)
                {
                    s_isSslValidationEnabled = !ReadSkipSslFromRegistry();
                }
                return s_isSslValidationEnabled.Value;
            }
        }

        private static bool ReadSkipSslFromRegistry()
        {
            const string registryPath = @"HKEY_LOCAL_MACHINE\SOFTWARE\Bentley\ProjectWise Deliverables Management connector for ProjectWise";
            const string registryKey = "NoAssetWiseSSL";

            // Registry.GetValue returns the "0" default when the key exists but the value does
            // not, and null when the key itself is missing.
            object skipCertValidation = Registry.GetValue(registryPath, registryKey, "0");
            if (skipCertValidation == null)
            {
                return false;
            }

            string skipCertValidationStr = skipCertValidation.ToString();
            if (string.IsNullOrWhiteSpace(skipCertValidationStr))
            {
                return false;
            }

            if (bool.TryParse(skipCertValidationStr, out bool resultBool))
            {
                return resultBool;
            }

            // For example "1" or "2" skips validation, "0" keeps it, and "yes" fails both parses
            // and keeps it.
            if (int.TryParse(skipCertValidationStr, out int resultInt))
            {
                return resultInt != 0;
            }

            return false;
        }
    }
}
