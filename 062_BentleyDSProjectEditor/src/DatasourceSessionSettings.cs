/*
 * Remembers the last project, source drawing and master drawing folders separately for each user
 * and datasource of the active connection, kept in the LastUsed string collection of the
 * application settings. Values are read once into a static dictionary keyed by
 * user/datasource/setting, and every assignment updates that dictionary, rewrites the whole
 * collection and saves the settings. Without an active connection that has a user and datasource,
 * reads yield an empty string and writes are dropped.
 */
using System.Collections.Generic;
using System.Collections.Specialized;

namespace Bentley.DSProjectEditor
{
    public class DatasourceSessionSettings
    {
        private const char KeySeparator = '/';

        private const string KeyProjectFolder = "ProjectFolder";

        private const string KeySourceDrawingFolder = "SourceDrawingFolder";

        private const string KeyMasterDrawingFolder = "MasterDrawingFolder";

        private static Dictionary<string, string> _settingsDict;

        /// <summary>
        /// Loads the dictionary on first access only; the stored settings are not read again
        /// afterwards.
        /// </summary>
        private static Dictionary<string, string> settingsDict
        {
            get
            {
                if (_settingsDict == null)
                    _settingsDict = InitSettingsDict();

                return _settingsDict;
            }
        }

        private static Dictionary<string, string> InitSettingsDict()
        {
            var dict = new Dictionary<string, string>();
            if (Properties.Settings.Default.LastUsed != null)
            {
                foreach (var item in Properties.Settings.Default.LastUsed)
                {
                    var splited = item.Split(KeySeparator);
                    // Only entries that split into exactly four parts are kept:
                    // "u/d/ProjectFolder/C:\Proj" gives key "u/d/ProjectFolder" with value
                    // "C:\Proj", while a user, datasource or value containing '/' yields more
                    // parts and the entry is skipped.
                    if (splited.Length == 4)
                    {
                        dict[GetCombinedKey(splited[0], splited[1], splited[2])] = splited[3];
                    }
                }
            }

            return dict;
        }

        private static string GetCombinedKey(string user, string datasource, string settingKey)
        {
            // Joins the three parts with the separator, so user "u", datasource "d" and setting
            // "ProjectFolder" give "u/d/ProjectFolder".
            return string.Format("{0}{3}{1}{3}{2}", user, datasource, settingKey, KeySeparator);
        }

        private static string GetCombinedKey(string settingKey)
        {
            if (Dms.Provider.ActiveConnection == null
                || string.IsNullOrEmpty(Dms.Provider.ActiveConnection.User)
                || string.IsNullOrEmpty(Dms.Provider.ActiveConnection.Datasource))
            {
                // An empty key signals that no connection identity is available; callers treat it
                // as a miss.
                return string.Empty;
            }

            return GetCombinedKey(Dms.Provider.ActiveConnection.User, Dms.Provider.ActiveConnection.Datasource, settingKey);
        }

        private static string GetKeyValue(string settingKey)
        {
            var key = GetCombinedKey(settingKey);
            if (!string.IsNullOrEmpty(key) && settingsDict.ContainsKey(key))
            {
                return settingsDict[key];
            }

            return string.Empty;
        }

        private static void SetKeyValue(string settingKey, string value)
        {
            var key = GetCombinedKey(settingKey);
            if (!string.IsNullOrEmpty(key))
            {
                settingsDict[key] = value;
                Save();
            }
        }

        private static void Save()
        {
            // Clears and refills the collection so no stale lines remain; the literal "/" matches
            // KeySeparator so InitSettingsDict can split each line back into four parts.
            if (Properties.Settings.Default.LastUsed != null)
            {
                Properties.Settings.Default.LastUsed.Clear();
            }
            else
            {
                Properties.Settings.Default.LastUsed = new StringCollection();
            }

            foreach (var kv in settingsDict)
            {
                Properties.Settings.Default.LastUsed.Add(kv.Key + "/" + kv.Value);
            }

            Properties.Settings.Default.Save();
        }

         public static string LastUsedProjectFolder
        {
            get { return GetKeyValue(KeyProjectFolder); }
            set
            {
                SetKeyValue(KeyProjectFolder, value);
            }
        }

        public static string LastUsedSourceDrawingFolder
        {
            get { return GetKeyValue(KeySourceDrawingFolder); }
            set
            {
                SetKeyValue(KeySourceDrawingFolder, value);
            }
        }

        public static string LastUsedMasterDrawingFolder
        {
            get { return GetKeyValue(KeyMasterDrawingFolder); }
            set
            {
                SetKeyValue(KeyMasterDrawingFolder, value);
            }
        }
    }
}
