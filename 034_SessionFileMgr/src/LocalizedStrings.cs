/*
 * Looks up user interface texts by resource name in the assembly's embedded resources, in the
 * culture held by Culture. The ResourceManager is created on first use and then kept. Each
 * property fetches its text again at every read, so a change to Culture shows in later reads
 * without rebuilding anything.
 */
using System.Globalization;
using System.Resources;

namespace SessionFileMgr
{
    /// <summary>
    /// The user interface texts, looked up in the culture that the DMS client gives (LocalizedStrings.resx).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]
    internal class LocalizedStrings
    {
        private static ResourceManager resourceMan;

        internal static ResourceManager ResourceManager
        {
            get
            {
                // Only the first access creates it, and every later one reuses the same instance.
                if (resourceMan == null)
                    resourceMan = new ResourceManager("SessionFileMgr.LocalizedStrings", typeof(LocalizedStrings).Assembly);
                return resourceMan;
            }
        }

        /// <summary>
        /// When left null, the ResourceManager uses the current thread's UI culture.
        /// </summary>
        internal static CultureInfo Culture { get; set; }

        private static string Get(string name)
        {
            // An unknown name gives null rather than an exception, and a culture lacking the text
            // falls back through its parent cultures to the neutral resources.
            return ResourceManager.GetString(name, Culture);
        }

        internal static string SFMName { get { return Get("SFMName"); } }
        internal static string SessionFiles { get { return Get("SessionFiles"); } }
        internal static string RecentDocuments { get { return Get("RecentDocuments"); } }
        internal static string DocumentReferences { get { return Get("DocumentReferences"); } }
        internal static string ShowInPWE { get { return Get("ShowInPWE"); } }
        internal static string CheckOut { get { return Get("CheckOut"); } }
        internal static string CheckIn { get { return Get("CheckIn"); } }
        internal static string CopyOut { get { return Get("CopyOut"); } }
        internal static string Free { get { return Get("Free"); } }
        internal static string Description { get { return Get("Description"); } }
        internal static string LastUpdate { get { return Get("LastUpdate"); } }
        internal static string Location { get { return Get("Location"); } }
        internal static string LastUsage { get { return Get("LastUsage"); } }
        internal static string RecenListClearConfirm { get { return Get("RecenListClearConfirm"); } }
        internal static string Confirmation { get { return Get("Confirmation"); } }
    }
}
