/*
 * Keeps user settings in one private static Configuration object and exposes each value through
 * static get/set properties. Load reads that object from a SOAP-serialized file under the user's
 * roaming application-data folder. If Load fails for any reason, it replaces the object with a
 * default one. Save writes the current object back and logs any failure. Setters change only
 * memory, so values persist only after Save. New interval values reach open documents only after
 * Apply calls DocStorage. Until Load runs, every property returns the field-initializer defaults.
 */
using System;
using System.Runtime.Serialization.Formatters.Soap;
using System.IO;
using System.Windows.Forms;
using System.Drawing;

using PWIntegratorNet;

namespace DS
{
    /// <summary>
    /// SoapFormatter stores every instance field, private ones included, by name, so renaming or
    /// retyping a field changes the layout that Load must read back from existing files.
    /// </summary>
    [Serializable]
    public class Configuration
    {
        public const string RevitPWApplication = "PW Revit";

        /// <summary>
        /// These initializers are the defaults used before Load and whenever Load cannot read the
        /// settings file.
        /// </summary>
        private  uint m_CentralFilePollingInterval = 180000;
        private  uint m_ReferencePollingInterval = 3;
        private  uint m_DelayedCheckinInterval = 1000;
        private  uint m_DelayedCheckinTimeout = 10000;
        private bool m_bNotifyLockUnlock = true;
        private bool m_bDontShowDlg = true;
        private bool m_bNotifyOwnershipChanged = true;
        private bool m_bWorksetsSafeUpdate = false;
        private uint m_lBorrowingInactivityInterval = 5;
        private bool m_bResolveLinksOnOpen = true;
        /// <summary>
        /// MappedDriveLetter has only a getter, so this value can differ from the default only
        /// through a loaded settings file.
        /// </summary>
        private string m_MappedDriveLetter = "R:";
        /// <summary>
        /// These three fields have no initializer, so a fresh instance holds Point.Empty,
        /// Size.Empty and the enum's zero value.
        /// </summary>
        private Point m_resolveLinksDialogLocation;
        private Size m_resolveLinksDialogSize;
        private NotificationPriority m_LowestAllowedNotifications;

        /// <summary>
        /// The result names a file, not a folder, inside the roaming application-data folder;
        /// nothing here creates the intermediate folders.
        /// </summary>
        private static string SettingsFileLocation
        {
            get
            {
                string revitIntegrationLocation = @"Bentley\ProjectWise\RevitIntegrationConfig";

                return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), revitIntegrationLocation);
            }
        }

        public static void Load()
        {
            FileStream fstream = null;
            try
            {
                fstream = File.Open(SettingsFileLocation, FileMode.Open);
		        SoapFormatter formatter = new SoapFormatter();
                // Simple assembly style records the assembly name without its version, so a file
                // written by another build of this assembly can still be matched on read.
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
        		
                Instance = formatter.Deserialize(fstream) as Configuration;
                
                fstream.Close();

            }
            catch(Exception)
            {
                //probably no settings file found, create a new one 
                if(fstream != null)
                {
                    fstream.Close();
                }
                // Any failure, whether a missing file, unreadable content or a deserialization
                // error, replaces the whole object with defaults and discards values loaded
                // earlier.
                Instance = new Configuration();
            }
        }
      
        public static void Save()
        {
            FileStream fstream = null;
            try
            {
                // File.Create truncates an existing file first, so if Serialize then throws, the
                // file is left empty or partial and the next Load falls back to defaults.
                fstream = File.Create(SettingsFileLocation);
                SoapFormatter formatter = new SoapFormatter();
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
                formatter.Serialize(fstream, Instance);
                fstream.Close();

            }
            catch(Exception e)
            {

                if(fstream != null)
                {
                    fstream.Close();
                }
                // Failures are only logged; the caller gets no signal that the settings were not
                // written.
                Logger.WriteError("Configuration save failed because of:" + e.Message);
            }

        }

        /// <summary>
        /// Apply pushes settings only through DocStorage's polling-interval update; call it after
        /// changing interval properties so existing documents pick up the new values.
        /// </summary>
        public static void Apply()
        {
            Logger.WriteTrace("Start of applying configuration changes");

            DocStorage.Instance.UpdatePollingIntevalsForAllDocuments();

            Logger.WriteTrace("End of applying configuration changes");

        }

        /// <summary>
        /// Initialized with defaults so the properties work before Load; Load replaces this object
        /// and Save serializes it.
        /// </summary>
        private static Configuration Instance = new Configuration();

        #region Access to Configuration values

        public static string MappedDriveLetter
        {
            get
            {
                return Instance.m_MappedDriveLetter;
            }
        }

        public static bool NotifyOwnershipChanged
        {
            get
            {
                return Instance.m_bNotifyOwnershipChanged;
            }
            set
            {
                Instance.m_bNotifyOwnershipChanged = value;
            }
        }
        /// <summary>
        /// Setters do no validation, so any uint, zero included, is stored as given.
        /// </summary>
        public static uint CentralFilePollingInterval
        {
            get
            {
                return Instance.m_CentralFilePollingInterval;
            }
            set
            {
                Instance.m_CentralFilePollingInterval = value;
            }
        }
        public static uint ReferencePollingInterval
        {
            get
            {
                return Instance.m_ReferencePollingInterval;
            }
            set
            {
                Instance.m_ReferencePollingInterval = value;
            }
        }
        public static uint DelayedCheckinInterval
        {
            get
            {
                return Instance.m_DelayedCheckinInterval;
            }
            set
            {
                Instance.m_DelayedCheckinInterval = value;
            }
        }
        public static uint DelayedCheckinTimeout
        {
            get
            {
                return Instance.m_DelayedCheckinTimeout;
            }
            set
            {
                Instance.m_DelayedCheckinTimeout = value;
            }
        }

        public static NotificationPriority LowestAllowedNotifications
        {
            get
            {
                return Instance.m_LowestAllowedNotifications;
            }
            set
            {
                Instance.m_LowestAllowedNotifications = value;
            }
        }

        public static bool NotifyLockUnlock
        {
            get
            {
                return Instance.m_bNotifyLockUnlock;
            }
            set
            {
                Instance.m_bNotifyLockUnlock = value;
            }
        }

        public static bool DontShowUpdateDlg
        {
            get
            {
                return Instance.m_bDontShowDlg;
            }
            set
            {
                Instance.m_bDontShowDlg = value;
            }
        }

        public static bool WorksetsSafeUpdate
        {
            get
            {
                return Instance.m_bWorksetsSafeUpdate;
            }
            set
            {
                Instance.m_bWorksetsSafeUpdate = value;
            }
        }

	public static uint BorrowingInactivityInterval {
            get
            {
                return Instance.m_lBorrowingInactivityInterval;
            }
            set
            {
                Instance.m_lBorrowingInactivityInterval = value;
            }
	}

        public static bool ResolveLinksOnOpen
        {
            get
            {
                return Instance.m_bResolveLinksOnOpen;
            }
            set
            {
                Instance.m_bResolveLinksOnOpen = value;
            }
        }

        public static Point ResolveLinksDialogLocation
        {
            get
            {
                return Instance.m_resolveLinksDialogLocation;
            }
            set
            {
                Instance.m_resolveLinksDialogLocation = value;
            }
        }

        public static Size ResolveLinksDialogSize
        {
            get
            {
                return Instance.m_resolveLinksDialogSize;
            }
            set
            {
                Instance.m_resolveLinksDialogSize = value;
            }
        }
        #endregion 

    }
}
