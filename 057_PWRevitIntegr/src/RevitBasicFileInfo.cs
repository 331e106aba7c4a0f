/*
 * Answers questions about a Revit file from a table of its basic-info properties held in
 * m_htbProperties: worksharing state, central and last-save paths, user name, build and format.
 * Each getter looks up one key and falls back to "", false or -1 when that key is absent.
 * FileVersion derives a year-style number from the build text, or from the format text when there
 * is no build. FileVersionCorrect and FileVersionOlder compare that number with the running
 * application's VersionNumber. UserNameCorrect compares the stored user name with the current
 * Revit user only for local copies.
 */
using System;
using System.Collections;
using System.IO;

using DS;
using PwdiProject;


namespace PWRevitIntegr
{
    public class RevitBasicFileInfo
    {
        #region File properties

        /// <summary>
        /// These keys and the compared values below are matched with Hashtable lookup and string
        /// ==, both case-sensitive, so their text must equal the stored entries exactly.
        /// </summary>
        private static string m_sWorkSharing = "Worksharing"; //Worksharing
        private static string m_sRevitBuild = "Revit Build"; //Build
        private static string m_sCentralFilePath = "Central File Path"; //Central File Path
        private static string m_sCentralModelPath = "Central Model Path";
        private static string m_sUsername = "Username"; //Username
        private static string m_sLastSavePath = "Last Save Path"; //Last Save Path
        private static string m_sOpenWorksetDefault = "Open Workset Default"; //Open Workset Default
        private static string m_sNotEnabled = "Not enabled"; //Not enabled
        private static string m_sLocalCopy = "Local";
        private static string m_sCentral = "Central";
        /// <summary>
        /// Build prefixes FileVersion reads directly, taking the first four characters as the
        /// version.
        /// </summary>
        private static string m_s2008 = "2008";
        private static string m_s2007 = "2007";
        private static string m_sAutodesk = "Autodesk";
        private static string m_sBuild = "Build:"; //Build
        private static string m_sFormat = "Format"; //Format

        #endregion

        #region Members

        /// <summary>
        /// Property table read by every getter except Valid and FileLocked. It must be assigned
        /// before those getters run, because each one calls ContainsKey on it.
        /// </summary>
        private Hashtable m_htbProperties = null;
        private bool m_bIsValid = false;
        private string m_sFilePath = "";
        private bool m_bFileLocked = false;

        #endregion

        #region Constructor & distructor overloads ...

        public RevitBasicFileInfo()
        {
            m_htbProperties = null;
            m_bIsValid = false;
            m_sFilePath = "";
            m_bFileLocked = false;
        }

        #endregion

        #region Methods ...

        public bool Valid
        {
            get { return m_bIsValid; }
        }

        public bool WorkShared
        {
            get
            {
                bool bRetVal = false;

                // A missing Worksharing key means false; any stored value other than "Not enabled"
                // means true, including "Local" and "Central".
                if (m_htbProperties.ContainsKey(m_sWorkSharing))
                {
                    bRetVal = (string)m_htbProperties[m_sWorkSharing] != m_sNotEnabled;
                }

                return bRetVal;
            }
        }

        public string CentralFilePath
        {
            get
            {
                string sRetVal = "";

                // "Central File Path" wins when both keys exist; "Central Model Path" is the
                // fallback, and "" is returned when neither exists.
                if (m_htbProperties.ContainsKey(m_sCentralFilePath))
                {
                    sRetVal = (string)m_htbProperties[m_sCentralFilePath];
                    return sRetVal;
                }

                if (m_htbProperties.ContainsKey(m_sCentralModelPath))
                {
                    sRetVal = (string)m_htbProperties[m_sCentralModelPath];
                    return sRetVal;
                }

                return sRetVal;
            }
        }

        public string RevitBuild
        {
            get
            {
                string sRetVal = "";

                if (m_htbProperties.ContainsKey(m_sRevitBuild))
                {
                    sRetVal = (string)m_htbProperties[m_sRevitBuild];
                }

                return sRetVal;
            }
        }

        public string Username
        {
            get
            {
                string sRetVal = "";

                if (m_htbProperties.ContainsKey(m_sUsername))
                {
                    sRetVal = (string)m_htbProperties[m_sUsername];
                }

                return sRetVal;
            }
        }

        public string LastSavePath
        {
            get
            {
                string sRetVal = "";

                if (m_htbProperties.ContainsKey(m_sLastSavePath))
                {
                    sRetVal = (string)m_htbProperties[m_sLastSavePath];
                }

                return sRetVal;
            }
        }

        public int OpenWorksetDefault
        {
            get
            {
                int iRetVal = -1;
                Exception ex = null;

                // Returns -1 when the key is missing or its text does not parse as an int; a parse
                // failure is logged, not thrown. For example "3" gives 3 and "abc" gives -1.
                if (m_htbProperties.ContainsKey(m_sOpenWorksetDefault))
                {
                    try
                    {
                        iRetVal = int.Parse((string)m_htbProperties[m_sOpenWorksetDefault]);
                    }
                    catch (Exception exc)
                    {
                        ex = exc;
                        Logger.WriteError(ex.Message);
                    }
                }

                return iRetVal;
            }
        }

        public bool LocalCopy
        {
            get
            {
                bool bRetVal = false;

                if (m_htbProperties.ContainsKey(m_sWorkSharing))
                {
                    // True only when Worksharing is exactly "Local".
                    bRetVal = (string)m_htbProperties[m_sWorkSharing] == m_sLocalCopy;
                }

                return bRetVal;
            }
        }

        public bool Central
        {
            get
            {
                bool bRetVal = false;

                if (m_htbProperties.ContainsKey(m_sWorkSharing))
                {
                    // True only when Worksharing is exactly "Central".
                    bRetVal = (string)m_htbProperties[m_sWorkSharing] == m_sCentral;
                }

                return bRetVal;
            }
        }

        public int FileVersion
        {
            get
            {
                bool b2008 = false;
                string sBuild = RevitBuild;
                string sVersion = "";
                int iVersion, stop;

                // With no build text, the Format value is used and one is subtracted later; for
                // example Format "2010" yields 2009.
                if (string.IsNullOrEmpty(sBuild))
                {
                    sVersion = FileFormat;
                    b2008 = true;
                }
                else if (sBuild.StartsWith(m_s2008) || sBuild.StartsWith(m_s2007))
                {
                    sVersion = sBuild.Substring(0, 4);
                }
                else if (sBuild.StartsWith(m_sAutodesk))
                {
                    // Returns -1 when an "Autodesk" build has no "Build:" marker. Only the text
                    // before that marker is searched for a year.
                    stop = sBuild.IndexOf(m_sBuild);
                    if (-1 == stop)
                    {
                        return -1;
                    }

                    string sSubString = sBuild.Substring(0, stop);
                    // Years 2009 to 2019 are tried in ascending order, and the first one found as
                    // " YYYY " returns that year minus one. For example "Autodesk Revit 2012
                    // Build: x" searches "Autodesk Revit 2012 " and returns 2011.
                    for (iVersion = 2009; iVersion < 2020; iVersion++)
                    {
                        if (-1 != sSubString.LastIndexOf(" " + iVersion.ToString() + " "))
                        {
                            return iVersion - 1;
                        }
                    }
                }

                // Builds that start with none of the known prefixes, and Autodesk builds with no
                // year, leave sVersion empty and return -1.
                if (string.IsNullOrEmpty(sVersion))
                {
                    return -1;
                }

                try
                {
                    iVersion = int.Parse(sVersion);
                }
                catch (Exception)
                {
                    return -1;
                }

                // Only the Format branch sets b2008, so only that path is decremented.
                if (b2008)
                {
                    --iVersion;
                }

                return iVersion;
            }
        }

        public bool FileVersionCorrect
        {
            get
            {
                // False for an unknown version (-1) or an unparsable application version;
                // otherwise strictly older than the running application. For example 2011 against
                // "2012" is true.
                int iFileVersion = FileVersion;

                if (iFileVersion == -1)
                {
                    return false;
                }

                try
                {
                    return iFileVersion < int.Parse(RevitPlugin.Instance.GetApplication().VersionNumber);
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }

        public bool FileVersionOlder
        {
            get
            {
                // Requires a gap of more than one: against application "2012", 2010 is older but
                // 2011 is not.
                int iFileVersion = FileVersion;

                if (iFileVersion == -1)
                {
                    return false;
                }

                try
                {
                    return iFileVersion < int.Parse(RevitPlugin.Instance.GetApplication().VersionNumber) - 1;
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }

        public bool UserNameCorrect
        {
            get
            {
                // Files that are not local copies always pass.
                if (!LocalCopy)
                {
                    return true;
                }

                // Local copies compare user names case-insensitively through ToLower. A missing
                // Username entry compares as "".
                return Username.ToLower() == Utils.RevitUserName.ToLower();
            }
        }

        public bool FileLocked
        {
            get { return m_bFileLocked; }
        }

        public string FileFormat
        {
            get
            {
                string sRetVal = "";

                if (m_htbProperties.ContainsKey(m_sFormat))
                {
                    sRetVal = (string)m_htbProperties[m_sFormat];
                }

                return sRetVal;
            }
        }

        #endregion
    }
}
