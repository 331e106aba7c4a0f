/*
 * Holds one process-wide set of user settings in a private static Instance, reached through static
 * properties that read and write its fields. Load replaces Instance with an object read by
 * SoapFormatter from a file under the roaming application data folder, and falls back to a fresh
 * default object on any failure. Save writes Instance back to that file and only logs errors.
 * Setters change memory only, so a change is lost unless Save runs, and Apply is the separate step
 * that pushes the change to DocStorage.
 */
using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Soap;
using System.Xml.Serialization;
using System.Drawing;
namespace DS
{
    /// <summary>
    /// SoapFormatter needs this attribute; only instance fields are written, so the static Instance
    /// and the const never go into the file.
    /// </summary>
    [Serializable]
    public class Configuration
    {
        #region public static members

        public const string RevitPWApplication = "PW Revit";

        #endregion

        #region constructors
        public Configuration()
        {
        }
        #endregion constructors

        #region load/save
        private const string revitIntegrationLocation = @"Bentley\ProjectWise\RevitIntegrationConfig";
        /// <summary>
        /// Combines the roaming application data folder with a relative path; the result names a
        /// file, not a folder, and has no extension.
        /// </summary>
        static private string SettingsFileLocation
        {
            get
            {
                string dir = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                return Path.Combine(dir, revitIntegrationLocation);
            }
        }

        public static void Load()
        {
            FileStream fs = null;

            try
            {
                // FileMode.Open throws when the file is missing, so a first run lands in the catch
                // and keeps the defaults.
                fs = File.Open(SettingsFileLocation, FileMode.Open);
                SoapFormatter formatter = new SoapFormatter();
                // Simple style matches types by assembly name without version, so a file written
                // by another build of this assembly can still be read.
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
                Instance = formatter.Deserialize(fs) as Configuration;
                fs.Close();
            }
            catch (Exception)
            {
                if (fs != null)
                {
                    fs.Close();
                }

                // Any read or format error discards what was loaded and resets every setting to
                // its field default, replacing whatever Instance held before.
                Instance = new Configuration();
            }
        }
        public static void Save()
        {
            FileStream fs = null;

            try
            {
                // File.Create overwrites an existing file; a missing folder makes it throw, and
                // the settings then stay unsaved.
                fs = File.Create(SettingsFileLocation);
                SoapFormatter formatter = new SoapFormatter();
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
                formatter.Serialize(fs, Instance);
                fs.Close();
            }
            catch (Exception e)
            {
                if (fs != null)
                {
                    fs.Close();
                }

                // The exception is swallowed after logging, so callers get no sign that the save
                // failed.
                Logger.WriteError("Configuration save failed because of:" + e.Message);
            }
        }
        #endregion load/save

        #region interface to apply changes

        public static void Apply()
        {
            Logger.WriteTrace("Start of applying configuration changes");
            // Only the polling intervals of open documents are refreshed here; no other setting is
            // re-applied.
            DocStorage.Instance.UpdatePollingIntevalsForAllDocuments();
            Logger.WriteTrace("End of applying configuration changes");
        }

        #endregion

        #region accessors

        /// <summary>
        /// Read-only, so the value comes from the field default or from a loaded file.
        /// </summary>
        public static string MappedDriveLetter
        {
            get {return Instance.m_MappedDriveLetter; }
        }
        public static Boolean NotifyOwnershipChanged
        {
            set { Instance.m_bNotifyOwnershipChanged = value; }
            get { return Instance.m_bNotifyOwnershipChanged; }
        }
        /// <summary>
        /// Setters store the value with no range check; zero is accepted, and UInt32 rules out
        /// negatives.
        /// </summary>
        public static UInt32 CentralFilePollingInterval
        {
            set { Instance.m_CentralFilePollingInterval = value; }
            get { return Instance.m_CentralFilePollingInterval; }
        }
        public static UInt32 ReferencePollingInterval
        {
            set { Instance.m_ReferencePollingInterval = value; }
            get { return Instance.m_ReferencePollingInterval; }
        }
        public static UInt32 DelayedCheckinInterval
        {
            set { Instance.m_DelayedCheckinInterval = value; }
            get { return Instance.m_DelayedCheckinInterval; }
        }
        public static UInt32 DelayedCheckinTimeout
        {
            set { Instance.m_DelayedCheckinTimeout = value; }
            get { return Instance.m_DelayedCheckinTimeout; }
        }
        public static NotificationPriority LowestAllowedNotifications
        {
            set { Instance.m_LowestAllowedNotifications = value; }
            get { return Instance.m_LowestAllowedNotifications; }
        }
        public static Boolean NotifyLockUnlock
        {
            set { Instance.m_bNotifyLockUnlock = value; }
            get { return Instance.m_bNotifyLockUnlock; }
        }
        public static Boolean DontShowUpdateDlg
        {
            set { Instance.m_bDontShowDlg = value; }
            get { return Instance.m_bDontShowDlg; }
        }
        public static Boolean WorksetsSafeUpdate
        {
            set { Instance.m_bWorksetsSafeUpdate = value; }
            get { return Instance.m_bWorksetsSafeUpdate; }
        }
        public static UInt32 BorrowingInactivityInterval
        {
            set { Instance.m_lBorrowingInactivityInterval = value; }
            get { return Instance.m_lBorrowingInactivityInterval; }
        }
        public static Boolean ResolveLinksOnOpen
        {
            set { Instance.m_bResolveLinksOnOpen = value; }
            get { return Instance.m_bResolveLinksOnOpen; }
        }
        public static Point ResolveLinksDialogLocation
        {
            set { Instance.m_resolveLinksDialogLocation = value; }
            get { return Instance.m_resolveLinksDialogLocation; }
        }
        public static Size ResolveLinksDialogSize
        {
            set { Instance.m_resolveLinksDialogSize = value; }
            get { return Instance.m_resolveLinksDialogSize; }
        }
        #endregion accessors

        #region members

        /// <summary>
        /// Initialised with defaults so the accessors work before Load has run.
        /// </summary>
        private static Configuration Instance = new Configuration();
        
        // NOTE: remember to add upgrade logic if add new member
        private bool m_bWorksetsSafeUpdate = false;

        /// <summary>
        /// Field initialisers run only through the constructor, so they set the defaults for new
        /// objects and for the fallback in Load; a deserialised object takes its values from the
        /// file instead.
        /// </summary>
        private UInt32 m_CentralFilePollingInterval = 180000u;	// 3 minuty
        private UInt32 m_ReferencePollingInterval = 3u;
        private UInt32 m_DelayedCheckinInterval = 1000u;		// 1s Delayed Checkin Internal Polling Interval
        private UInt32 m_DelayedCheckinTimeout = 10000u;		// 10s Delayed Checkin Timeout

        private Boolean m_bNotifyLockUnlock = true;
        private Boolean m_bDontShowDlg = true;
        private Boolean m_bNotifyOwnershipChanged = true;
        private UInt32 m_lBorrowingInactivityInterval = 5u;
        private bool m_bResolveLinksOnOpen = true;
        private string m_MappedDriveLetter = "R:";

        // Dialog sizes
        private Point m_resolveLinksDialogLocation;
        /// <summary>
        /// Point and Size start as all zeros until set or loaded, and m_LowestAllowedNotifications
        /// stays at its enum's zero value.
        /// </summary>
        private Size m_resolveLinksDialogSize;

        // Notification
        NotificationPriority m_LowestAllowedNotifications;
        #endregion members
    }
}
