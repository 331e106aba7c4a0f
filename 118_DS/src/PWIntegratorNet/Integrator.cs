/*
 * Wraps the pwintegrator COM library for .NET callers. Integrator.I creates one shared
 * IPWIntegrator2 on first access; if creation throws, the message is traced, null is returned and
 * the next access tries again. PWPollingSet owns a COM polling set: its constructor registers a
 * private callback, callers add local paths, set TimeToWait and call Start. When the COM side
 * reports a changed document by GUID, the callback maps it to an ODMA id through Integrator.I, and
 * PWPollingSet logs it at trace level and raises its own documentChanged event.
 */
using System;
using System.Security.Permissions;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace PWIntegratorNet
{
    /// <summary>
    /// None is -1; after Overlay = 1 the rest count on implicitly, so Image is 2 and Sheet is 6.
    /// </summary>
    public enum ReferenceType
    {
        None = -1,
        Attachment = 0,
        Overlay = 1,
        Image,
        DWF_Underlay,
        DGN_Underlay,
        Datalink,
        Sheet
    };

    /// <summary>
    /// These are the standard COM HRESULT values; the unchecked casts are needed because codes from
    /// 0x80000000 up do not fit a positive int and become negative.
    /// </summary>
    internal enum HRESULT
    {
        // Success Codes
        S_OK = 0,
        // Error Codes
        E_NOTIMPL = unchecked((int)0x80004001),
        E_NOINTERFACE = unchecked((int)0x80004002),
        E_POINTER = unchecked((int)0x80004003),
        E_ABORT = unchecked((int)0x80004004),
        E_FAIL = unchecked((int)0x80004005),
        E_UNEXPECTED = unchecked((int)0x8000FFFF),
        E_ACCESSDENIED = unchecked((int)0x80070005),
        E_HANDLE = unchecked((int)0x80070006),
        E_OUTOFMEMORY = unchecked((int)0x8007000E),
        E_INVALIDARG = unchecked((int)0x80070057)
    };

    /// <summary>
    /// Single-bit flags meant to be OR-combined, for example ARF_READ | ARF_WRITE is 0x6; ARF_FULL
    /// sets all low 16 bits.
    /// </summary>
    internal enum AccessRightsFlags
    {
        ARF_None = 0x00000000,
        ARF_CNTRL = 0x00000001,
        ARF_WRITE = 0x00000002,
        ARF_READ = 0x00000004,
        ARF_FWRITE = 0x00000008,
        ARF_FREAD = 0x00000010,
        ARF_CREATE = 0x00000020,
        ARF_DELETE = 0x00000040,
        ARF_FREE = 0x00000080,
        ARF_CWST = 0x00000100,
        ARF_OWNER = 0x00000200,
        ARF_FULL = 0x0000FFFF
    };

    /// <summary>
    /// ComImport with this GUID binds to the COM interface of that IID; with InterfaceIsIUnknown
    /// the vtable follows declaration order, so the methods must not be reordered.
    /// </summary>
    [Guid("C226C952-E92E-442A-87BC-C7BC487113FD"),
    ComImport,
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IwpsWOdm_ReferencePollingSinkModified
    {
        /// <summary>
        /// PreserveSig makes the call go through exactly as declared, with no HRESULT-to-exception
        /// translation.
        /// </summary>
        [PreserveSig]
        void Changed(
            IntPtr referenceODMAIDs,
            int referenceCount);
        [PreserveSig]
        void IgnoreChanges(
            int IgnoreChanges);
    }

    internal class Integrator
    {
        private static pwintegrator.Interop.IPWIntegrator2 m_integrator;
        public static pwintegrator.Interop.IPWIntegrator2 I
        {
            get
            {
                try
                {
                    if (m_integrator == null)
                    {
                        m_integrator = new pwintegrator.Interop.PWIntegratorClass();
                    }
                }
                catch (Exception ex)
                {
                    // On failure m_integrator stays null, so the getter returns null.
                    Trace.WriteLine("m_integrator creation failed:" + ex.Message);
                }
                return (m_integrator);
            }
        }
    }

    public class PWPollingSet
    {
        public delegate void DocumentChangedEventHandler(object sender, DocumentChangedEventArgs e);
        /// <summary>
        /// Reuses OpenEventArgs so subscribers read the changed document's ODMA id from OdmaID.
        /// </summary>
        public class DocumentChangedEventArgs : PWProvider.OpenEventArgs
        {
            public DocumentChangedEventArgs(string sOdmaid)
                : base(sOdmaid)
            {
            }
        }

        private class PWPollingSetCallback : pwintegrator.Interop.IPollingSetCallback
        {
            internal delegate void DocumentChangedEventHandler(object sender, DocumentChangedEventArgs e);
            internal event DocumentChangedEventHandler documentChanged;

            /// <summary>
            /// The COM set passes a GUID; it is turned into an ODMA id before the event fires, so
            /// subscribers never see the GUID.
            /// </summary>
            public void DocumentsChanged(Guid docGuid)
            {
                string sOdmaId = PWIntegratorNet.Integrator.I.GetODMAIdByGUID(docGuid);
                if (documentChanged != null)
                    documentChanged(this, new DocumentChangedEventArgs(sOdmaId));
            }
        }

        pwintegrator.Interop.PollingSet pollingSet;
        PWPollingSetCallback callback = new PWPollingSetCallback();
        /// <summary>
        /// Only AddDocument and Clear change this flag; RemoveDocument leaves it false even after
        /// the last path is removed.
        /// </summary>
        bool isEmpty;

        public PWPollingSet()
        {
            pollingSet = new pwintegrator.Interop.PollingSetClass();
            pollingSet.SetCallback(callback);
            isEmpty = true;

            callback.documentChanged += new PWPollingSetCallback.DocumentChangedEventHandler(callback_documentChanged);

        }
        /// <summary>
        /// Any exception from the COM call is swallowed and reported as false, and isEmpty changes
        /// only on success.
        /// </summary>
        public bool AddDocument(string localpath)
        {
            try
            {
                pollingSet.AddDocument(localpath);
                isEmpty = false;
            }
            catch
            {
                return false;
            }
            return true;

        }
        public bool RemoveDocument(string localpath)
        {
            try
            {
                pollingSet.RemoveDocument(localpath);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Start and Stop follow the same pattern: a COM exception becomes a false return.
        /// </summary>
        public bool Start()
        {
            try
            {
                pollingSet.Start();
            }
            catch
            {
                return false;
            }
            return true;
        }
        public bool Stop()
        {
            try
            {
                pollingSet.Stop();
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Write-only; the value is handed straight to the COM set.
        /// </summary>
        public uint TimeToWait
        {
            set
            {
                pollingSet.SetTimeToWait(value);
            }
        }

        public void Clear()
        {
            pollingSet.Clear();
            isEmpty = true;
        }

        public bool IsEmpty()
        {
            return (isEmpty);
        }
        public event DocumentChangedEventHandler documentChanged;

        /// <summary>
        /// Logs at LOG_TRACE (-5), then re-raises with this PWPollingSet as sender, so outside
        /// subscribers see this object rather than the private callback.
        /// </summary>
        private void callback_documentChanged(object sender, DocumentChangedEventArgs e)
        {
            Integrator.I.WriteOdmaLogMessage((int)LOGGER_SEVERITY.LOG_TRACE, "Document changed: " + e.OdmaID.ToString());
            if (documentChanged != null)
                documentChanged(this, e);
        }
    }



    /// <summary>
    /// Severity falls from 0 for fatal to -5 for trace; the int value is what WriteOdmaLogMessage
    /// receives.
    /// </summary>
    public enum LOGGER_SEVERITY
    {
        LOG_FATAL = (int)0,
        LOG_ERROR = (int)-1,
        LOG_WARNING = (int)-2,
        LOG_INFO = (int)-3,
        LOG_DEBUG = (int)-4,
        LOG_TRACE = (int)-5,
    }

    /// <summary>
    /// Later members count on implicitly: Cancel is 1, ProcessInApplication 2, Fail 3, NotConnected
    /// 4.
    /// </summary>
    public enum FileDialogResult
    {
        OK = 0,
        Cancel,
        ProcessInApplication,
        Fail,
        NotConnected
    }
}
