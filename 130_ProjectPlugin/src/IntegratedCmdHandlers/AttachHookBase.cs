/*
 * Drives a Revit file dialog automatically once it appears. ProcessWindow is given a window
 * handle, and when the subclass recognises the dialog it removes the hook so no later window is
 * handled. It then calls GetParameters to optionally ask the user for settings, writes the file
 * name and, when asked for, the parameters into the dialog, and posts OK. A false result from
 * GetParameters cancels the dialog instead.
 */
using System;
using ProjectPlugin.Utils;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public abstract class AttachHookBase : WndProcHook, IHook
    {
        /// <summary>
        /// These are dialog control ids and command ids, used with GetDlgItem and as WM_COMMAND
        /// values.
        /// </summary>
        protected const int FileHookHandler_ComboBox = 13006;
        protected const int FileOpenHookHandler_WorkSet_All = 3193;
        protected const int FileOpenHookHandler_WorkSet_Specify = 3181;

        private WinHooks _winHook;
        private string _fileName;
        private AttachReferenceVm _attachReferenceVm;

        public WinHooks WinHook
        {
            get { return _winHook; }
            set { _winHook = value; }
        }

        public string FileName
        {
            get { return _fileName; }
            set { _fileName = value; }
        }

        public AttachReferenceVm AttachReferenceVm
        {
            get { return _attachReferenceVm; }
            set { _attachReferenceVm = value; }
        }

        public virtual void ProcessWindow(IntPtr hwnd)
        {
            const uint WmCommand = 0x0111;
            const int IdOk = 1;
            const int IdCancel = 2;

            if (RecognizeWindow(hwnd))
            {
                if (null != WinHook)
                    WinHook.UnHook();

                var getParametersResult = GetParameters(hwnd);
                // GetParameters has three outcomes. False sends Cancel at once. Null, the base
                // default, fills in only the file name before OK. True also applies the parameters
                // when AttachReferenceVm is set.
                if (getParametersResult == false)
                {
                    Win32.SendMessage(hwnd, WmCommand, new IntPtr(IdCancel), IntPtr.Zero);
                }
                else
                {
                    ApplyFileName(hwnd);
                    if (getParametersResult == true && null != AttachReferenceVm)
                        ApplyParameters(hwnd);
                    // OK is posted rather than sent, so it is queued behind the messages the Apply
                    // methods have already sent.
                    Win32.PostMessage(hwnd, WmCommand, new IntPtr(IdOk), IntPtr.Zero);
                }
            }
        }

        /// <summary>
        /// By default the user is not asked for anything, so only the file name is filled in.
        /// </summary>
        protected virtual bool? GetParameters(IntPtr hwnd)
        {
            return null;
        }

        protected abstract void ApplyParameters(IntPtr hwnd);
        protected abstract void ApplyFileName(IntPtr hwnd);
        protected abstract bool RecognizeWindow(IntPtr hwnd);
    }
}
