/*
 * Maps local file paths to "pw:\" monikers and back, and drives a file dialog so that it picks a
 * given file. GetMoniker is the only writer of two static caches, and GetPathFromKnownMoniker
 * reads one of them, so a moniker can be turned back into a path only after GetMoniker has
 * produced it. Reflection adds extension methods that read, write or invoke members by name.
 * FileNameHook finds a dialog and its combo control, removes the WinHook hook, and then posts a
 * cancel, fills in the file name at once, or hides the dialog and fills it on a timer tick.
 * FileOpenHook also sets two option controls through SetupOptions before the dialog is confirmed.
 */
using System;
using ProjectWise.Integrations.Common.Utils;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Text;

namespace ODMAManagedArx.MgdUtils
{
    public static class PwPathUtils
    {
        /// <summary>
        /// VersionFromMoniker returns the text that follows this marker.
        /// </summary>
        const string versionConst = "?version=";
        /// <summary>
        /// These caches are shared by every caller in the process, and GetMoniker writes both of
        /// them together so that each direction of the mapping stays in step.
        /// </summary>
        internal static Dictionary<string, string> pathsToMonikers = new Dictionary<string, string>();
        internal static Dictionary<string, string> monikersToPaths = new Dictionary<string, string>();

        /// <summary>
        /// Returns "" when the path resolves to directory id 0 or when there is no login; otherwise
        /// it returns a cached non-empty moniker or asks SheetSetProcessor. An empty cached entry
        /// is looked up again, not returned.
        /// </summary>
        internal static string GetMoniker(string path)
        {
            if (SheetSetProcessor.GetDirectoryIdFromPath(path) == 0)
            {
                return "";
            }

            if (!odmaClient.NativeMethods.isLoggedIn())
            {
                return "";
            }

            string moniker;
            if (pathsToMonikers.TryGetValue(path, out moniker) && !string.IsNullOrEmpty(moniker))
            {
                return moniker;
            }

            moniker = SheetSetProcessor.GetFileDMSLocation(path);
            // Both directions are recorded so that GetPathFromKnownMoniker can reverse this result
            // later; a later lookup for the same path overwrites the entry.
            pathsToMonikers[path] = moniker;
            monikersToPaths[moniker] = path;
            return moniker;
        }

        /// <summary>
        /// Strings without the "pw:\" prefix pass through unchanged, and a moniker that GetMoniker
        /// has not produced in this process gives "".
        /// </summary>
        internal static string GetPathFromKnownMoniker(string moniker)
        {
            if (!moniker.StartsWith("pw:\\"))
            {
                return moniker;
            }

            string path;
            if (monikersToPaths.TryGetValue(moniker, out path) && !string.IsNullOrEmpty(path))
            {
                return path;
            }

            return "";
        }

        /// <summary>
        /// Gives the moniker when there is one and the path itself otherwise, so the caller always
        /// gets a displayable string.
        /// </summary>
        internal static string GetVisualPath(string path)
        {
            string moniker = GetMoniker(path);
            if (string.IsNullOrEmpty(moniker))
            {
                return path;
            }

            return moniker;
        }

        internal static string GetVisualDirPath(string path)
        {
            // The trailing backslash makes the directory-id lookup treat the path as a folder.
            int dirId = SheetSetProcessor.GetDirectoryIdFromPath(path + "\\");
            StringBuilder pwNodeId = new StringBuilder(255);
            if (0 != dirId && odmaClient.NativeMethods.odmaGetFolderODMAID(dirId, pwNodeId, pwNodeId.Capacity))
            {
                StringBuilder moniker = new StringBuilder(255);
                // The buffer is filled before the call and is also the buffer that receives the
                // result, capped at 255 characters.
                moniker.Append("ODM_PW_MONIKER");
                if (odmaClient.ErrorCodes.ODMACL_Success == odmaClient.NativeMethods.odmaFolderGetInfo(pwNodeId.ToString(), odmaClient.ODM_DMS_DEFINED, moniker, 255))
                {
                    return moniker.ToString();
                }
            }

            // Reached when the directory id is 0 or either native call fails.
            return path;
        }

        /// <summary>
        /// Null is false, and a "pw:\" prefix is true without any lookup; any other path goes
        /// through GetMoniker, which may call native code and fill the caches.
        /// </summary>
        internal static bool IsProjectWisePath(string path)
        {
            if (path == null)
            {
                return false;
            }

            return path.StartsWith("pw:\\") || !string.IsNullOrEmpty(GetMoniker(path));
        }

        /// <summary>
        /// Uses the first occurrence of the marker; for example "pw:\\A\\b.dwg?version=3" gives
        /// "3", and a moniker without the marker gives "".
        /// </summary>
        internal static string VersionFromMoniker(string moniker)
        {
            int indexOfVersion = moniker.IndexOf(versionConst);
            if (-1 != indexOfVersion)
            {
                return moniker.Substring(indexOfVersion + versionConst.Length);
            }

            return "";
        }
    }

    /// <summary>
    /// Members are found on the runtime type of obj. GetField, SetField and CallPrivateMethod see
    /// only non-public instance members, and GetStaticField and CallStaticMethod see only public
    /// static ones.
    /// </summary>
    internal static class Reflection
    {
        internal static object GetField(this object obj, string fieldName)
        {
            return obj.GetType().InvokeMember(fieldName,
                   BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.GetField, null,
                   obj, new object[] { });
        }

        internal static object GetStaticField(this object obj, string fieldName)
        {
            return obj.GetType().InvokeMember(fieldName,
                   BindingFlags.Public | BindingFlags.Static | BindingFlags.GetField, null,
                   obj, new object[] { });
        }

        internal static object SetField(this object obj, string fieldName, object value)
        {
            return obj.GetType().InvokeMember(fieldName,
                   BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.SetField, null,
                   obj, new object[] { value });
        }

        /// <summary>
        /// Type.GetProperty(string) finds only public properties.
        /// </summary>
        internal static object GetProperty(this object obj, string propertyName)
        {
            return obj.GetType().GetProperty(propertyName).GetValue(obj, null);
        }

        internal static void SetProperty(this object obj, string propertyName, object value)
        {
            obj.GetType().GetProperty(propertyName).SetValue(obj, value, null);
        }

        internal static object CallPrivateMethod(this object obj, string methodName, params object[] parameters)
        {
            return obj.GetType().InvokeMember(methodName,
                   BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.InvokeMethod, null,
                   obj, parameters);
        }

        /// <summary>
        /// Passes null as the target because the member is static; obj only supplies the type.
        /// </summary>
        internal static object CallStaticMethod(this object obj, string methodName, params object[] parameters)
        {
            return obj.GetType().InvokeMember(methodName,
                   BindingFlags.Public | BindingFlags.Static | BindingFlags.InvokeMethod, null,
                   null, parameters);
        }
    }
}

namespace ODMAManagedArx.MgdUtils
{
    public class FileNameHook : WndProcHook, IHook
    {
        /// <summary>
        /// Dialog control id that is located with GetDlgItem and receives the file name; the
        /// default is 1148.
        /// </summary>
        private readonly int _comboid;
        private bool _delayed;
        private bool _addQuote;
        private bool _makeInvisible;

        /// <summary>
        /// MakeInvisible starts out equal to delayed.
        /// </summary>
        public FileNameHook(int comboId = 1148, bool delayed = false, bool addQuote = true)
        {
            _comboid = comboId;
            _delayed = delayed;
            _addQuote = addQuote;
            _makeInvisible = delayed;
            CancelDlg = false;
            SetInitialFolder = false;
        }

        #region Properties

        public WinHooks WinHook { get; set; }

        public string FileNameToSelect { get; set; }

        public bool CancelDlg { get; set; }


        public bool Delayed
        {
            get { return _delayed; }
            set { _delayed = value; }
        }

        public bool AddQuote
        {
            get { return _addQuote; }
            set { _addQuote = value; }
        }

        public bool MakeInvisible
        {
            get { return _makeInvisible; }
            set { _makeInvisible = value; }
        }

        public bool SetInitialFolder { get; set; }

        #endregion Properties

        /// <summary>
        /// Only timer ticks that carry TimerId are intercepted. The base handler runs first, and
        /// the hook detaches only after SetFilePath succeeds; if the combo is not there yet, it
        /// stays attached and tries again on the next tick.
        /// </summary>
        public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam,
                                          IntPtr lParam)
        {
            if (msg == Win32.WM_TIMER && wParam == TimerId)

            {
                IntPtr res = base.NewWndProc(hWnd, msg, wParam, lParam);
                if (SetFilePath(hWnd))
                    Detach(hWnd);
                return res;
            }

            return base.NewWndProc(hWnd, msg, wParam, lParam);
        }

        /// <summary>
        /// Returns false and changes nothing when the combo is missing. With SetInitialFolder and
        /// "C:\a\b.dwg", the combo first gets "C:\a\" (quoted when AddQuote is set) and command 1
        /// is sent; then it gets the unquoted "b.dwg". Without SetInitialFolder it gets the whole
        /// path, quoted when AddQuote is set.
        /// </summary>
        private bool SetFilePath(IntPtr hWnd)
        {
            IntPtr fileCombo = Win32.NativeMethods.GetDlgItem(hWnd, _comboid);

            if (IntPtr.Zero == fileCombo)
                return false;

            string filePath = "";

            if (SetInitialFolder)
            {
                string internalPath = Path.GetDirectoryName(FileNameToSelect) + "\\";
                internalPath = _addQuote ? "\"" + internalPath + "\"" : internalPath;
                Win32.NativeMethods.SetWindowText(fileCombo, internalPath);
                // SendMessage is synchronous, so the folder change is handled before the file name
                // is written.
                Win32.NativeMethods.SendMessage(hWnd, Win32.WM_COMMAND, (IntPtr)1, IntPtr.Zero);
                filePath = Path.GetFileName(FileNameToSelect);
            }
            else
            {
                filePath = _addQuote ? "\"" + FileNameToSelect + "\"" : FileNameToSelect;
            }

            Win32.NativeMethods.SetWindowText(fileCombo, filePath);

            Win32.NativeMethods.SendMessage(fileCombo, 258u, (IntPtr)32, IntPtr.Zero);

            SetupOptions(hWnd);

            // Posted, not sent, so the command is queued and runs after SetupOptions has set the
            // options and the current handler has returned.
            Win32.NativeMethods.PostMessage(hWnd, Win32.WM_COMMAND, (IntPtr)1, IntPtr.Zero);

            return true;
        }

        /// <summary>
        /// Windows that are not dialogs or that lack the combo are ignored, so the hook stays
        /// installed until a matching dialog appears. On a match it unhooks first, so no further
        /// windows are processed.
        /// </summary>
        public void ProcessWindow(IntPtr hWnd)
        {
            if (!Win32.IsDialog(hWnd))
                return;

            IntPtr fileCombo = Win32.NativeMethods.GetDlgItem(hWnd, _comboid);

            if (IntPtr.Zero == fileCombo)
                return;

            WinHook.UnHook();

            if (CancelDlg)
            {
                // When CancelDlg is set, command 2 is posted and no file name is entered.
                Win32.NativeMethods.PostMessage(hWnd, Win32.WM_COMMAND, (IntPtr)2, IntPtr.Zero);
                return;
            }

            // In delayed mode the window is subclassed and made transparent, and a 600 ms timer
            // drives SetFilePath from NewWndProc.
            if (_delayed)
            {
                Attach(hWnd);
                Win32.MakeTransparent(hWnd);
                Win32.NativeMethods.SetTimer(hWnd, TimerId, 600u, null);
            }
            else
            {
                SetFilePath(hWnd);
            }
        }

        /// <summary>
        /// Does nothing here. It is called after the file name has been entered and before the
        /// confirming command, so overrides can set dialog controls.
        /// </summary>
        public virtual void SetupOptions(IntPtr hWnd)
        {
        }
    }
}

namespace ODMAManagedArx.MgdUtils
{
    public class FileOpenHook : FileNameHook
    {
        //MicrostationManagedUtils FileOpenHookHandler identifiers
        private const int FileOpenHookHandler_WorkSet_All = 3193;
        private const int FileOpenHookHandler_WorkSet_Editable = 3179;
        private const int FileOpenHookHandler_WorkSet_LastViewed = 3180;
        private const int FileOpenHookHandler_WorkSet_Specify = 3181;
        private const int FileHookHandler_ComboBox = 13006;
        private const int FileHookHandler_FileType = 13002;

        //AutocadManagedArxUtils FileOpenHook identifiers
        private const int FileOpenHookHandler_Audit = 2275;
        private const int FileOpenHookHandler_Detach = 2274;
        private const int FileOpenHookHandler_CreateLocal = 3601;

        #region Private Members

        private bool _createLocal;
        private bool _detachFromCentrall;

        #endregion Private Members

        /// <summary>
        /// Uses FileHookHandler_ComboBox as the file name control, runs without delay and adds no
        /// quotes.
        /// </summary>
        public FileOpenHook(bool createLocal, bool detachFromCentral) : base(FileHookHandler_ComboBox, false, false)
        {
            _createLocal = createLocal;
            _detachFromCentrall = detachFromCentral;
        }

        /// <summary>
        /// Message 241 is sent to both controls with wParam 1 when the flag is set and 0 when it is
        /// not, so each option is set explicitly in both cases.
        /// </summary>
        public override void SetupOptions(IntPtr hWnd)
        {
            if (_detachFromCentrall)
            {
                Win32.NativeMethods.SendMessage(Win32.NativeMethods.GetDlgItem(hWnd, FileOpenHookHandler_Detach), 241u,
                                          new IntPtr(1), IntPtr.Zero);
            }
            else
            {
                Win32.NativeMethods.SendMessage(Win32.NativeMethods.GetDlgItem(hWnd, FileOpenHookHandler_Detach),
                                          241u, new IntPtr(0), IntPtr.Zero);
            }

            if (_createLocal)
            {
                Win32.NativeMethods.SendMessage(Win32.NativeMethods.GetDlgItem(hWnd, FileOpenHookHandler_CreateLocal),
                                          241u, new IntPtr(1), IntPtr.Zero);
            }
            else
            {
                Win32.NativeMethods.SendMessage(Win32.NativeMethods.GetDlgItem(hWnd, FileOpenHookHandler_CreateLocal),
                                          241u, new IntPtr(0), IntPtr.Zero);
            }
        }
    }
}
