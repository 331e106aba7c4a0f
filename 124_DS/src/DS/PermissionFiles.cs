/*
 * Picks one of two sets of permission data file names depending on the static flag
 * IsRevit2024orHigher. The flag defaults to false, so the older names are used until it is set,
 * and it must be set before Files or MaxFileNameLength is read. "users.dat" is shared by both
 * sets.
 */
using System.IO;

namespace DS
{
    class PermissionFiles
    {
        public static bool IsRevit2024orHigher { get; set; }

        private const string Users = "users.dat";

        private const string ElementPermissions = "editingperms.dat";
        private const string WorksetPermissions = "worksetperms.dat";
        private const string Requests = "editingrequests.dat";

        private const string Deltas = "editingdeltas.dat";

        private const string ElementPermissionsRevit2023 = "eperms.dat";
        private const string WorksetPermissionsRevit2023 = "wperms.dat";
        private const string RequestsRevit2023 = "requests.dat";

        private const string DeltasRevit2023 = "deltas.dat";

        public static string[] Files
        {
            get
            {
                if(IsRevit2024orHigher)
                {
                    return new string[] {Users, Requests, WorksetPermissions, ElementPermissions, Deltas};
                }
                else
                {
                    return new string[] { Users, RequestsRevit2023, WorksetPermissionsRevit2023, ElementPermissionsRevit2023, DeltasRevit2023 };
                }
            }
        } 

        /// <summary>
        /// Derived from the requests name, the longest base name in each set: "editingrequests"
        /// gives 15 and "requests" gives 8.
        /// </summary>
        public static int MaxFileNameLength
        {
            get
            {
                if(IsRevit2024orHigher)
                {
                    return Path.GetFileNameWithoutExtension(Requests).Length;
                }
                else
                {
                    return Path.GetFileNameWithoutExtension(RequestsRevit2023).Length;
                }
            }
        }

    }
}
