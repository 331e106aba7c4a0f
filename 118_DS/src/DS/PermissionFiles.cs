/*
 * Names the five data files of the permission store and exposes them as a list and a base-name
 * length limit.
 */
using System.IO;
using System.Runtime.Serialization.Formatters.Soap;
using System.Xml.Serialization;

namespace DS
{
    class PermissionFiles
    {
        #region class members

        const string Users = "users.dat";
        const string ElementPermissions = "eperms.dat";
        const string WorksetPermissions = "wperms.dat";
        const string Requests = "requests.dat";
        const string Deltas = "deltas.dat";
        #endregion class members

        #region public properties

        public static string[] Files
        {
            get { 
             // Builds a new array on each call, so callers may change it; the order is fixed.
             return new string[]{Users, Requests, WorksetPermissions, ElementPermissions, Deltas};
            }
        }

        public static int MaxFileNameLength
        {
            get
            {
                // Gives 8, from requests, the longest base name of the five.
                return Path.GetFileNameWithoutExtension(Requests).Length;
            }
        }
        #endregion public properties

        
    }
}
