/*
 * Adapts FileNameHook to the Revit open dialog: it targets the combo box with id 13006 and fills
 * it at once without quotes. Before the dialog is confirmed, it also sets two check boxes from the
 * constructor flags.
 */
using System;
using ProjectWise.Integrations.Common.Utils;
using DmsApi;
using DmsApi.Interfaces;
using Revit = Autodesk.Revit.UI;

namespace ProjectPlugin.Utils
{
    public class FileOpenHook : FileNameHook
    {
        private const int FileOpenHookHandler_WorkSet_All = 3193;
        private const int FileOpenHookHandler_WorkSet_Editable = 3179;
        private const int FileOpenHookHandler_WorkSet_LastViewed = 3180;
        private const int FileOpenHookHandler_WorkSet_Specify = 3181;
        private const int FileHookHandler_ComboBox = 13006;
        private const int FileHookHandler_FileType = 13002;
        private const int FileOpenHookHandler_Audit = 2275;
        private const int FileOpenHookHandler_Detach = 2274;
        private const int FileOpenHookHandler_CreateLocal = 3601;


        private bool _createLocal;
        private bool _detachFromCentrall;
        
        /// <summary>
        /// These base arguments make ProcessWindow call SetFilePath directly instead of waiting for
        /// a timer, and they write the path without surrounding quotes.
        /// </summary>
        public FileOpenHook(bool createLocal, bool detachFromCentral) : base(FileHookHandler_ComboBox, false, false)
        {
            _createLocal = createLocal;
            _detachFromCentrall = detachFromCentral;
        }

        /// <summary>
        /// Each check box is set explicitly either way (wParam 1 checks, 0 clears), so the result
        /// does not depend on the state the dialog opened with. Control 2274 receives the detach
        /// flag and control 3601 the create-local flag.
        /// </summary>
        public override void SetupOptions(IntPtr hWnd)
        {
            if (_detachFromCentrall)
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_Detach), Win32.BM_SETCHECK, new IntPtr(1), IntPtr.Zero);
            else
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_Detach), Win32.BM_SETCHECK, new IntPtr(0), IntPtr.Zero);
            if (_createLocal)
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_CreateLocal), Win32.BM_SETCHECK, new IntPtr(1), IntPtr.Zero);
            else
                Win32.SendMessage(Win32.GetDlgItem(hWnd, FileOpenHookHandler_CreateLocal), Win32.BM_SETCHECK, new IntPtr(0), IntPtr.Zero);

        }
    }
}
