/*
 * Fills in the file name box of a dialog window and then confirms the dialog. ProcessWindow checks
 * that the window is a dialog with a combo box of the configured control id and removes the
 * WinHook hook. It then either fills the box at once or, when Delayed is set, subclasses the
 * window, makes it transparent and starts a 600 ms timer whose ticks arrive in NewWndProc.
 * SetFilePath writes FileNameToSelect, lets SetupOptions adjust other controls and posts the
 * command for control id 1 to confirm. WinHook and FileNameToSelect must be set before
 * ProcessWindow runs.
 */
using System;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.Utils
{
    public class FileNameHook : WndProcHook, IHook
    {
        private const uint WM_TIMER = 0x0113;
        private const uint WM_CHAR = 0x0102;

        private readonly int _comboid;
        private bool _delayed;
        private bool _addquotte;
        private bool _makeInvisible;

        public FileNameHook(int comboId = 1148, bool delayed = false, bool addquotte = true)
        {
            _comboid = comboId;
            _delayed = delayed;
            _addquotte = addquotte;
            // Starts equal to delayed, so a delayed hook is also marked invisible by default.
            _makeInvisible = delayed;
        }

        private WinHooks _winHook;

        public WinHooks WinHook
        {
            get { return _winHook; }
            set { _winHook = value; }
        }


        private string _fileNameToSelect;

        public string FileNameToSelect
        {
            get { return _fileNameToSelect; }
            set { _fileNameToSelect = value; }
        }


        public bool Delayed
        {
            get
            {
                return _delayed;
            }
            set
            {
                _delayed = value;
            }
        }

        public bool AddQuote
        {
            get
            {
                return _addquotte;
            }
            set
            {
                _addquotte = value;
            }
        }

        public bool MakeInvisible
        {
            get
            {
                return _makeInvisible;
            }
            set
            {
                _makeInvisible = value;
            }
        }


        public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            // Only the tick of this hook's own timer is handled here; every other message,
            // including other timers, goes straight to the base procedure.
            if (msg == WM_TIMER && wParam == TimerId)
            {
                IntPtr rc = base.NewWndProc(hWnd, msg, wParam, lParam);
                // Win32 timers repeat, so if the combo box cannot be found yet, the next tick
                // tries again; the window is detached only after a successful fill.
                if (SetFilePath(hWnd)) Detach(hWnd);
                return rc;
            }
            return base.NewWndProc(hWnd, msg, wParam, lParam);
        }

        private bool SetFilePath(IntPtr hWnd)
        {
            IntPtr comboBox = Win32.GetDlgItem(hWnd, _comboid);
            if (IntPtr.Zero == comboBox) return false;
            // With AddQuote true and FileNameToSelect C:\p\a.rvt, the box receives "C:\p\a.rvt"
            // with the quotes; FileOpenHook passes false, so there the path is written bare.
            String dirname = _addquotte ? "\"" + FileNameToSelect + "\"" : FileNameToSelect;
            Win32.SetWindowText(comboBox, dirname);
            Win32.SendMessage(comboBox, WM_CHAR, new IntPtr(0x20), IntPtr.Zero);
            SetupOptions(hWnd);
            // The message is posted rather than sent, so the dialog handles the confirm (control
            // id 1, the standard IDOK) after this hook returns; SetupOptions has already run, so
            // its changes are in place when the dialog closes.
            Win32.PostMessage(hWnd, Win32.WM_COMMAND, new IntPtr(1), IntPtr.Zero);
            return true;
        }
        /// <summary>
        /// Method try to process the file open window. First will identify the window is file open
        /// Second will identify the control where we will write the selected file if the identification succeed
        /// will unhook the window for ever,and set the window text to FileNameSelect property.
        /// </summary>
        /// <param name="hWnd"></param>
        public void ProcessWindow(IntPtr hWnd)
        {
            if (!Win32.IsDialog(hWnd)) return;
            IntPtr comboBox = Win32.GetDlgItem(hWnd, _comboid);
            if ( IntPtr.Zero == comboBox)
                return;
            // The WinHook hook is removed as soon as a dialog with the expected combo box is
            // found, before that dialog is filled.
            WinHook.UnHook();
            if (_delayed)
            {
                base.Attach(hWnd);
                Win32.MakeTransparent(hWnd);
                Win32.SetTimer(hWnd, TimerId, 600, null);
            }
            else
            {
                SetFilePath(hWnd);
            }
        }
        /// <summary>
        /// Empty extension point for subclasses, called after the file name is written and before
        /// the confirm command is posted.
        /// </summary>
        public virtual void SetupOptions(IntPtr hWnd)
        {
        }

    }
}
