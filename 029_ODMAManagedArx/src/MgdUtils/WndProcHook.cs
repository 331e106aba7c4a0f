/*
 * Subclasses a Win32 window by swapping its window procedure, and uses this to fill a file
 * dialog's name control and post an OK command. WndProcHook keeps the original procedure and
 * forwards messages to it. FileNameHook.ProcessWindow checks that a window is a dialog holding the
 * name control. It then either fills the control at once, or attaches, calls MakeTransparent and
 * fills it on a timer tick before detaching. FileOpenHook sets two check boxes after the name is
 * filled and before OK is posted.
 */
using System;
using System.Runtime.InteropServices;

namespace ODMAManagedArx.MgdUtils
{
    public class WndProcHook
    {
        /// <summary>
        /// Held in a field so the delegate stays reachable while native code holds the function
        /// pointer made from it. Otherwise the garbage collector could reclaim it while the window
        /// still calls it.
        /// </summary>
        private Win32.WndProcDelegate _newWndProc;
        /// <summary>
        /// Nonzero exactly while attached, and IsAttached reads only this.
        /// </summary>
        private IntPtr _origWndProc = IntPtr.Zero;

        protected readonly IntPtr TimerId = new IntPtr(64751);
        public WndProcHook()
        {
            HookedWnd = IntPtr.Zero;
        }


        /// <summary>
        /// Does nothing and returns false if already attached. The old procedure is read before it
        /// is replaced so messages can be forwarded and Detach can restore it.
        /// </summary>
        internal bool Attach(IntPtr hWnd)
        {
            if (IsAttached)
                return false;

            _newWndProc = NewWndProc;
            _origWndProc = Win32.GetWindowLongPtr(hWnd, Win32.GWL_WNDPROC);
            Win32.SetWindowLongPtr(hWnd, Win32.GWL_WNDPROC, Marshal.GetFunctionPointerForDelegate(_newWndProc));
            HookedWnd = hWnd;

            return true;
        }

        /// <summary>
        /// Restores the procedure onto the given handle, whereas Detach() uses HookedWnd. Both do
        /// nothing unless attached.
        /// </summary>
        public void Detach(IntPtr hWnd)
        {
            if (_origWndProc != IntPtr.Zero)
            {
                Win32.SetWindowLongPtr(hWnd, Win32.GWL_WNDPROC, _origWndProc);
                _origWndProc = IntPtr.Zero;
                _newWndProc = null;
                HookedWnd = IntPtr.Zero;
            }
        }

        public void Detach()
        {
            if (_origWndProc != IntPtr.Zero)
            {
                Win32.SetWindowLongPtr(HookedWnd, Win32.GWL_WNDPROC, _origWndProc);
                _origWndProc = IntPtr.Zero;
                _newWndProc = null;
                HookedWnd = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Overrides should pass messages here so the window keeps its normal handling.
        /// </summary>
        public virtual IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            return Win32.CallWindowProc(_origWndProc, hWnd, msg, wParam, lParam);
        }

        public bool IsAttached
        {
            get { return _origWndProc != IntPtr.Zero; }
        }


        public IntPtr HookedWnd { get; set; }
    }

    public class FileNameHook : WndProcHook, ODMAManagedArx.MgdUtils.IHook
    {
        private readonly int _comboid;
        private bool _delayed;
        private bool _addquotte;
        private bool _makeInvisible;

        public FileNameHook(int comboId = 1148, bool delayed = false, bool addquotte = true)
        {
            _comboid = comboId;
            _delayed = delayed;
            _addquotte = addquotte;
            _makeInvisible = delayed;
        }

        //IHook
        public WinHooks WinHook{ get; set;}
        public string FileNameToSelect { get; set; }
        public bool Delayed { get { return _delayed; } set { _delayed = value; } }
        public bool AddQuote { get { return _addquotte; } set { _addquotte = value; } }
        public bool MakeInvisible { get { return _makeInvisible; } set { _makeInvisible = value; } }


        /// <summary>
        /// Only this hook's timer id triggers filling. The tick is forwarded first, and the hook
        /// detaches only after the control was found, so a failed attempt waits for the next tick.
        /// </summary>
        public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            if (msg == Win32.WM_TIMER && wParam == TimerId)
            {
                var res = base.NewWndProc(hWnd, msg, wParam, lParam);
                if ( SetFilePath(hWnd))
                {
                    Detach(hWnd);
                }
                return res;
            }
            else
            {
                return base.NewWndProc(hWnd, msg, wParam, lParam);
            }
        }

        private bool SetFilePath(IntPtr hWnd)
        {
            IntPtr hwndEdit = Win32.GetDlgItem(hWnd, _comboid);
            if (IntPtr.Zero == hwndEdit)
                return false;

            // With quoting on, C:\a b.dwg becomes "C:\a b.dwg" with the quote characters in the
            // control text.
            var txt = _addquotte ? "\"" + FileNameToSelect + "\"" : FileNameToSelect;

            Win32.SetWindowText(hwndEdit, txt); 
            Win32.SendMessage(hwndEdit, /*WM_CHAR*/ 0x0102, new IntPtr(0x20),  IntPtr.Zero); // Man, this works!

            // Options are applied after the name is set. PostMessage then queues the OK so it is
            // handled after this call returns.
            SetupOptions(hWnd);

            Win32.PostMessage(hWnd, Win32.WM_COMMAND, new IntPtr(1), IntPtr.Zero); //Click ok
            return true;
        }

        /// <summary>
        /// Returns quietly for windows that are not dialogs or that lack the name control. On a
        /// match it calls WinHook.UnHook before touching the dialog.
        /// </summary>
        public void ProcessWindow(IntPtr hWnd)
        {
            if (!Win32.IsDialog(hWnd))
                return;
            

            IntPtr comboEdit = Win32.GetDlgItem(hWnd, _comboid);

            if (IntPtr.Zero == comboEdit)
                return;

            WinHook.UnHook();

            if (_delayed)
            {
                Attach(hWnd);
                Win32.MakeTransparent(hWnd);
                // The tick arrives every 600 ms at NewWndProc, which fills the name and detaches.
                Win32.SetTimer(hWnd, TimerId, 600, null);
            }
            else
            {   
                SetFilePath(hWnd);
            }
        }

        public virtual void SetupOptions(IntPtr hWnd)
        {
            
        }
    }

    public class FileOpenHook : FileNameHook
    {
        #region File open ids
        private const int FileOpenHookHandler_WorkSet_All = 0xC79;
        private const int FileOpenHookHandler_WorkSet_Editable = 0xC6B;
        private const int FileOpenHookHandler_WorkSet_LastViewed = 0xC6C;
        private const int FileOpenHookHandler_WorkSet_Specify = 0xC6D;
        private const int FileHookHandler_ComboBox = 0x32CE;
        private const int FileHookHandler_FileType = 0x32CA;
        private const int FileOpenHookHandler_Audit = 0x8E3;
        private const int FileOpenHookHandler_Detach = 0x8E2;
        private const int FileOpenHookHandler_CreateLocal = 0xE11;
        #endregion

        bool _createLocal;
        bool _detachFromCentrall;
        /// <summary>
        /// Passes the open dialog's name control id with no delay and no added quotes.
        /// </summary>
        public FileOpenHook(bool createLocal, bool detachFromCentral) : base(FileHookHandler_ComboBox, false, false)
        {
              _createLocal = createLocal;
              _detachFromCentrall = detachFromCentral;
        }

        /// <summary>
        /// BM_SETCHECK with 1 checks a box and with 0 clears it, so each box ends up matching its
        /// flag whatever its earlier state.
        /// </summary>
        public override void SetupOptions(IntPtr hWnd)
        {
            if (_detachFromCentrall)
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_Detach), /*BM_SETCHECK*/ 0x00f1, new IntPtr(1), IntPtr.Zero);
            else
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_Detach), /*BM_SETCHECK*/ 0x00f1, new IntPtr(0), IntPtr.Zero);

            if (_createLocal)
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_CreateLocal), /*BM_SETCHECK*/ 0x00f1, new IntPtr(1), IntPtr.Zero);
            else
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_CreateLocal), /*BM_SETCHECK*/ 0x00f1, new IntPtr(0), IntPtr.Zero);
        }
    }
}
