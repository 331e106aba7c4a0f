using System;

namespace ODMAManagedArx
{
    /// <summary>
    /// The DMS integration state that the DMS ribbon's Integration button switches (its body was native, in the ODMA
    /// ARX's start). The ODMA client has the integration on or off for all applications (GlobalDmsEnabled); the user
    /// switches it off and on for this session; it is temporarily off while the client has no session, and cannot be
    /// switched while DMS documents are open.
    /// </summary>
    public class DmsOnOffProvider : IDmsOnOffProvider
    {
        public static DmsOnOffProvider Instance { get; set; }

        private bool m_bDmsEnabled = true;

        public event EventHandler DmsStateChanged;

        public bool DmsEnabled
        {
            get { return m_bDmsEnabled; }
            set
            {
                if (m_bDmsEnabled == value || !CanChangeState)
                    return;
                m_bDmsEnabled = value;
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "DMS integration " + (value ? "enabled" : "disabled"));
                RaiseUpdateEvent();
            }
        }

        public bool CanChangeState
        {
            get { return odmaClient.NativeMethods.haveDocumentsToClose() == 0; }
        }

        public bool GlobalDmsEnabled
        {
            get { return odmaClient.NativeMethods.GetDmsEnabled(); }
        }

        public bool TemporaryDisabled
        {
            get { return !odmaClient.NativeMethods.isLoggedIn(); }
        }

        /// <summary>Tells the ribbon that the state may have changed (documents opened or closed, DMS switched).</summary>
        public static void RaiseUpdateEvent()
        {
            if (Instance != null && Instance.DmsStateChanged != null)
                Instance.DmsStateChanged(Instance, EventArgs.Empty);
        }
    }
}
