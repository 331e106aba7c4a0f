/*
 * Works out which locale folder holds the localized menu file and builds paths of the form
 * <AppData>\AutoCAD\support\<locale>\idacad<major>_<minor>menu.cuix. The locale and the file name
 * are cached in static fields on first use. If the localized file is missing, the locale falls
 * back to "en".
 */
using System;
using System.IO;

using Autodesk.AutoCAD.ApplicationServices;

namespace ODMAManagedArx
{
    public class PWLocaleMgr
    {
        public const string NeutralLanguage = "en";

        static private string s_sLocale;
        static private string s_sMenuFileName;

        /// <summary>
        /// Example: if GetLocale returns "fr" and &lt;base&gt;\fr\idacad24_1menu.cuix does not
        /// exist, the cached locale becomes "en" and a warning is logged; the "en" file itself is
        /// not checked.
        /// </summary>
        static private string EnsureValidLocale()
        {
            s_sLocale = odmaClient.GetLocale();
 
            if (!File.Exists(GetMenuFilePath(s_sLocale)))
            {
                //Back to default
                s_sLocale = NeutralLanguage;

                odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "Failed to load menu/ribbon localized resources, loading default locale resources");
            }

            return s_sLocale;
        }

        public static string GetValidLocale()
        {
            // Only the first call queries the client; later calls return the cached value.
            if (null == s_sLocale)
            {
                EnsureValidLocale();
            }

            return s_sLocale;
        }

        static private string GetMenuFilePath(string locale)
        {
            string strBaseDir = GetSupportBaseDirPath();

            // A null locale falls back to asking odmaClient directly.
            strBaseDir = Path.Combine(strBaseDir, locale != null ? locale : odmaClient.GetLocale());

            if (string.IsNullOrEmpty(s_sMenuFileName))
            {
                // Built from the host version; for example, version 24.1 gives
                // "idacad24_1menu.cuix". It is then cached for the life of the process.
                s_sMenuFileName = String.Format("idacad{0}_{1}menu.cuix", Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.Major.ToString(), Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.Minor.ToString());
            }

            return Path.Combine(strBaseDir, s_sMenuFileName);
        }

        public static string GetMenuFilePath()
        {
            return GetMenuFilePath(GetValidLocale());
        }


        public static string GetSupportBaseDirPath()
        {
            string s = odmaClient.GetAppDataFolder();
            s = Path.Combine(s, "AutoCAD");
            s = Path.Combine(s, "support");

            return s;
        }
    }
}
