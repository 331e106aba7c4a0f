// Stand-in for the maker's licence-server client Bentley.SelectServer.Client (LicenseClient, LicenseStatus).
// There is no licence server here: this stand-in is one that always refuses a licence.
namespace Bentley.SelectServer.Client
{
    using System;

    /// <summary>Answer of the licence server.</summary>
    public enum LicenseStatus
    {
        LS_OK = 0,
        LS_USAGE_EXCEEDED = 1,
        LS_LICENSE_EXPIRED = 2,
        LS_NO_LICENSE = 3,
    }

    /// <summary>Client of the licence server.</summary>
    public static class LicenseClient
    {
        /// <summary>Usage that belongs to no project.</summary>
        public const string LICCLIENT_NO_PROJECT_ID = null;

        /// <summary>Asks the licence server to start a usage of the product; always refused here.</summary>
        public static LicenseStatus StartServerLicense(int productId, string productVersion, string userName, string machineName,
            string deviceId, IntPtr window, string projectId, ref Guid usageId)
        {
            usageId = Guid.Empty;
            return LicenseStatus.LS_NO_LICENSE;
        }

        /// <summary>Asks the licence server to extend a usage; always refused here.</summary>
        public static int EndServerProject(ref Guid usageId)
        {
            return (int)LicenseStatus.LS_NO_LICENSE;
        }
    }
}
