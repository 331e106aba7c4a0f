/*
 * Recognises the host's PDF export dialog by checking that a set of control ids exists, caches the
 * handles of its controls, and subclasses the dialog so NewWndProc sees its messages. When a
 * predefined project folder is set, it fills the location, the file name and the view options, and
 * overlays several controls with mapped ones that show presentation text. After that, resizes keep
 * the overlays in step, and option clicks keep the combine checkbox and the file name display
 * consistent. OK or Cancel decides whether the shared PrintOutputHook keeps routing output or is
 * disposed. When separate files are chosen, OK starts a two-step automation: Step1 clicks the
 * naming-rules button, and that modal dialog's WM_ENTERIDLE notification lets Step2 fill it in and
 * close it.
 */
using NW = ProjectWise.Integrations.Common.Utils.Win32;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows;
using System;
using System.IO;
using ProjectPlugin.Utils;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    class ExportPdfDialogHook : PrintPdfWndHook
    {
        /// <summary>
        /// Child control ids of the export dialog and of its naming-rules dialog. They are passed
        /// to GetDlgItem, or sent as WM_COMMAND ids to simulate clicks.
        /// </summary>
        private const Int32 ExportPDF_BrowseBtn = 0xB97;
        private const Int32 ExportPDF_SetupNamingRulesBtn = 0xB96;
        private const Int32 ExportPDF_CombineToSingleFileBtn = 0xB94;
        private const Int32 ExportPDF_FileName = 0xB91;
        private const Int32 ExportPDF_SetupComboBox = 0xB92;
        private const Int32 ExportPDF_SetupComboBtn = 0xB95;
        private const Int32 ExportPDF_Location = 0xB93;
        private const Int32 ExportPDF_FileGroup = 0xBAB;
        private const Int32 ExportPDF_SizeGroup = 0xBAC;
        private const Int32 ExportPDF_OrientationGroup = 0xBAD;
        private const Int32 ExportPDF_CurrentWindowBtn = 0xB80;
        private const Int32 ExportPDF_VisiblePortionBtn = 0xB81;
        private const Int32 ExportPDF_SelectedViewsBtn = 0xB82;
        private const Int32 SetupNamingRules_PreviewEditBox = 0xB1A;
        private const Int32 SetupNamingRules_AddParamBtn = 0xB15;
        private const Int32 SetupNamingRules_RemoveParamBtn = 0xB16;
        private const Int32 SetupNamingRules_ParamListBox = 0xB14;
        /// <summary>
        /// Win32 message codes: WM_ENTERIDLE reaches the owner while a modal dialog is idle, and
        /// the CB_ and LB_ codes select combo box and list box items.
        /// </summary>
        private const UInt32 WM_ENTERIDLE = 0x121;
        private const UInt32 CB_SETCURSEL = 0x14E;
        private const UInt32 LB_SETSEL = 0x185;
        private const UInt32 LB_FINDSTRING = 0x18F;
        /// <summary>
        /// Set once Step2 has filled the naming-rules dialog, so later idle notifications and OK
        /// presses do not run the automation again for this hook instance.
        /// </summary>
        bool IsDefaultNamingRulesSetuped;
        /// <summary>
        /// Set on OK so that the next dialog-box idle notification sends the Alt+N keystroke once;
        /// it is cleared as soon as that happens.
        /// </summary>
        bool IsOkBtnPressed;
        private IntPtr _hOutputPath;
        private IntPtr _hFileName;
        private IntPtr _hBrowseBtn;
        private IntPtr _combineToSingleFileBtn;
        private IntPtr _setupNamingRulesBtn;
        private IntPtr _setupComboBox;
        private IntPtr _setupComboBtn;
        /// <summary>
        /// Shown in the file name box while combine is unchecked. On OK the real control is reset
        /// to _defaultFileName.
        /// </summary>
        const string _defaultNamingRule = "<Project Name>-<Type>-<View Name>";
        /// <summary>
        /// Name of the active document, computed in ProcessWindow. It stays null when no predefined
        /// project folder was set.
        /// </summary>
        string _defaultFileName;
        public ExportPdfDialogHook()
        {
            // Every one of these ids must resolve for ProcessWindow to treat a window as the
            // export dialog.
            _probeIds = new List<Int32>
                {
                ExportPDF_BrowseBtn,
                ExportPDF_FileName,
                ExportPDF_CombineToSingleFileBtn,
                ExportPDF_Location,
                ExportPDF_FileGroup,
                ExportPDF_SizeGroup,
                };
        }

        public override void ProcessWindow(IntPtr hwnd)
        {
            // GetDlgItem returns zero for an id that is not present, so a single absent probe
            // means this is some other window, and nothing is touched or subclassed.
            if (_probeIds.All(itm => (NW.GetDlgItem(hwnd, itm) != IntPtr.Zero)))
            {
                _hOutputPath = NW.GetDlgItem(hwnd, ExportPDF_Location);
                _hBrowseBtn = NW.GetDlgItem(hwnd, ExportPDF_BrowseBtn);
                _hFileName = NW.GetDlgItem(hwnd, ExportPDF_FileName);
                _setupComboBox = NW.GetDlgItem(hwnd, ExportPDF_SetupComboBox);
                _setupComboBtn = NW.GetDlgItem(hwnd, ExportPDF_SetupComboBtn);
                _combineToSingleFileBtn = NW.GetDlgItem(hwnd, ExportPDF_CombineToSingleFileBtn);
                _setupNamingRulesBtn = NW.GetDlgItem(hwnd, ExportPDF_SetupNamingRulesBtn);
                _thisWindow = hwnd;
                // Without a predefined project folder the dialog is only subclassed, and its
                // fields are left as the host filled them.
                if (PredefinedProjectFolder != null)
                {
                        // When a postponed check-in folder is set, it is written into the
                        // underlying location control before the overlay below shows the project
                        // folder's presentation path.
                        if (PrintOutputHook != null && PrintOutputHook.PostponedCheckinFolder != null)
                        {
                            NW.SetWindowText(_hOutputPath, PrintOutputHook.PostponedCheckinFolder);
                        }
                        // Each mapped control is given the original control's current caption, so
                        // the overlay shows the same text over it.
                        NW.SetTextToMappedControl(_hBrowseBtn, NW.GetWindowText(_hBrowseBtn, 260), true, true);
                        NW.SetTextToMappedControl(_setupNamingRulesBtn, NW.GetWindowText(_setupNamingRulesBtn, 260), true, true);
                        NW.SetTextToMappedControl(_hOutputPath, PredefinedProjectFolder.GetPresentationPath());
                        NW.SetTextToMappedControl(_setupComboBox, NW.GetWindowText(_setupComboBox, 260), true, true);
                        NW.SetTextToMappedControl(_setupComboBtn, NW.GetWindowText(_setupComboBtn, 260), true, true);
                        // Selects the first setup entry, checks the current-window option and
                        // clears the other two, then checks combine, so a single output file is
                        // the default.
                        NW.SendMessage(_setupComboBox, CB_SETCURSEL, new IntPtr(0), IntPtr.Zero);
                        NW.SendMessage(NW.GetDlgItem(hwnd, ExportPDF_SelectedViewsBtn), (uint)NW.BM.SETCHECK, new IntPtr(0), IntPtr.Zero);
                        NW.SendMessage(NW.GetDlgItem(hwnd, ExportPDF_VisiblePortionBtn), (uint)NW.BM.SETCHECK, new IntPtr(0), IntPtr.Zero);
                        NW.SendMessage(NW.GetDlgItem(hwnd, ExportPDF_CurrentWindowBtn), (uint)NW.BM.SETCHECK, new IntPtr(1), IntPtr.Zero);
                        NW.SendMessage(_combineToSingleFileBtn, (uint)NW.BM.SETCHECK, new IntPtr(1), IntPtr.Zero);
                        // An unsaved document has an empty PathName, so its Title is used;
                        // otherwise the file name without extension is used, e.g.
                        // C:\Models\Tower.dat gives Tower.
                        _defaultFileName = String.IsNullOrEmpty(Application.Instance.UIApp.ActiveUIDocument.Document.PathName) ?
                            Application.Instance.UIApp.ActiveUIDocument.Document.Title :
                            System.IO.Path.GetFileNameWithoutExtension(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
                        NW.SetTextToMappedControl(_hFileName, _defaultFileName, true, true);
                        NW.SetTextToMappedControl(_combineToSingleFileBtn, NW.GetWindowText(_combineToSingleFileBtn, 260), true, true);

                        NW.SendMessage(NW.GetDlgItem(hwnd, 11156), (uint)NW.BM.SETCHECK, new IntPtr(1), IntPtr.Zero);
                        // _selectedLocation is read back from the underlying location control.
                        // IDOK treats an empty value as having no project destination.
                        SelectedProjectFolder = PredefinedProjectFolder;
                        _selectedLocation = Path.GetFullPath(NW.GetWindowText(_hOutputPath, 260));
                }

                // Detaches from any earlier window before subclassing this one, so that NewWndProc
                // receives this dialog's messages.
                UnHook();
                Attach(hwnd);
            }
        }

        public override IntPtr NewWndProc(IntPtr hWnd, UInt32 uMsg, IntPtr wParam, IntPtr lParam)
        {
            // The dialog lays out its own controls first; each mapped overlay is then resized to
            // match its resized original.
            if (uMsg == (uint)NW.WM.SIZE)
            {
                var lRetVal = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                NW.SyncMappedControlSize(_hOutputPath);
                NW.SyncMappedControlSize(_hBrowseBtn);
                NW.SyncMappedControlSize(_setupNamingRulesBtn);
                NW.SyncMappedControlSize(_combineToSingleFileBtn);
                NW.SyncMappedControlSize(_hFileName);
                NW.SyncMappedControlSize(_setupComboBox);
                NW.SyncMappedControlSize(_setupComboBtn);
                return lRetVal;
            }
            else if (uMsg == WM_ENTERIDLE &&
                    lParam != IntPtr.Zero &&
                    wParam.ToInt32() == 0)
            {
                // A wParam of zero (MSGF_DIALOGBOX) means lParam is the idling modal dialog. While
                // the naming-rules dialog opened by Step1 is showing, that handle goes to Step2.
                if (PrintOutputHook != null && PrintOutputHook.CreateSeparateFiles && !IsDefaultNamingRulesSetuped)
                {
                    SetDefaultNamingRules_Step2(lParam);
                }
                else if (IsOkBtnPressed)
                {
                    // The message is forwarded first, then Alt+N is sent as keystrokes to the
                    // active window. Clearing the flag limits this to one keystroke per OK.
                    var result = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                    SendKeys.SendWait("%{n}");
                    IsOkBtnPressed = false;
                    return result;
                }
            }
            else if (uMsg == (uint)NW.WM.COMMAND)
            {
                // The low word of wParam carries the id of the control that sent the command.
                int ctlID = wParam.ToInt32() & 0xFFFF;

                if (ctlID == (Int32)NW.DlgWndIds.IDOK)
                {
                    // An empty _selectedLocation means no predefined folder was applied, so the
                    // output hook is disposed and the export goes ahead without it.
                    if (!String.IsNullOrEmpty(_selectedLocation))
                    {
                        if (PrintOutputHook != null)
                        {
                            // The destination is the parent directory of _selectedLocation, with
                            // forward slashes turned into backslashes.
                            string lDirectoryName = Path.GetDirectoryName(_selectedLocation);
                            if (lDirectoryName != null)
                            {
                                lDirectoryName = lDirectoryName.Replace(@"/", @"\");
                            }
                            PrintOutputHook.DestinationFolderPath = (String)lDirectoryName;
                            // An unchecked combine box means separate files. The first such OK
                            // runs Step1 to apply the default naming rule; otherwise the real file
                            // name control gets _defaultFileName back in place of the displayed
                            // pattern.
                            PrintOutputHook.CreateSeparateFiles = !NW.Button_IsChecked(_combineToSingleFileBtn);
                            if (PrintOutputHook.CreateSeparateFiles && !IsDefaultNamingRulesSetuped)
                            {
                                SetDefaultNamingRules_Step1();
                            }
                            else
                            {
                                NW.SetWindowText(_hFileName, _defaultFileName);
                            }
                        }
                    }
                    else
                    {
                        if (PrintOutputHook != null)
                        {
                            PrintOutputHook.Dispose();
                            PrintOutputHook = null;
                        }
                    }
                    // Set after the branches above, so it is still false while Step1's synchronous
                    // click and Step2 run.
                    IsOkBtnPressed = true;
                }
                else if (ctlID == ExportPDF_CurrentWindowBtn || ctlID == ExportPDF_VisiblePortionBtn)
                {
                    // Current-window and visible-portion exports always combine, so the box is
                    // re-checked and its overlay caption is refreshed.
                    NW.SendMessage(_combineToSingleFileBtn, (uint)NW.BM.SETCHECK, new IntPtr(1), IntPtr.Zero);
                    NW.SetTextToMappedControl(_combineToSingleFileBtn, NW.GetWindowText(_combineToSingleFileBtn, 260), true, true);
                }
                else if (ctlID == ExportPDF_SelectedViewsBtn)
                {
                    // Selected views restores the original combine control, so the user can choose
                    // between one file and several.
                    NW.SwitchToOriginalControl(_combineToSingleFileBtn);
                }
                else if (ctlID == ExportPDF_CombineToSingleFileBtn)
                {
                    // The file name display follows the checkbox: the document name when
                    // combining, and the naming-rule pattern otherwise.
                    if(NW.Button_IsChecked(_combineToSingleFileBtn))
                    {
                        NW.SetTextToMappedControl(_hFileName, _defaultFileName, true, true);
                    }
                    else
                    {
                        NW.SetTextToMappedControl(_hFileName, _defaultNamingRule, true, true);
                    }
                }
                else if (ctlID == (Int32)NW.DlgWndIds.IDCANCEL)
                {
                    // Cancel drops the output hook, so nothing is routed for this dialog.
                    if (PrintOutputHook != null)
                    {
                        PrintOutputHook.Dispose();
                        PrintOutputHook = null;
                    }
                }
            }
            // Every message, handled above or not, finishes in the original dialog procedure.
            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
        }

        private void SetDefaultNamingRules_Step1()
        {
            // Simulates a click on the naming-rules button. SendMessage returns only after the
            // host has handled the click, and Step2 runs from the WM_ENTERIDLE that arrives while
            // that dialog is modal.
            NW.SendMessage(_thisWindow, (uint)NW.WM.COMMAND, new IntPtr(ExportPDF_SetupNamingRulesBtn), IntPtr.Zero);
        }
        private void SetDefaultNamingRules_Step2(IntPtr window)
        {
            // window is the modal dialog reported by WM_ENTERIDLE. If any expected control is
            // missing, it is some other dialog; it is left alone and the flag stays unset.
            IntPtr hAddParamBtn = NW.GetDlgItem(window, SetupNamingRules_AddParamBtn);
            IntPtr hRemoveParamBtn = NW.GetDlgItem(window, SetupNamingRules_RemoveParamBtn);
            IntPtr hParamListBox = NW.GetDlgItem(window, SetupNamingRules_ParamListBox);
            IntPtr hPreviewEdit = NW.GetDlgItem(window, SetupNamingRules_PreviewEditBox);
            if (hAddParamBtn == IntPtr.Zero ||
                hRemoveParamBtn == IntPtr.Zero ||
                hPreviewEdit == IntPtr.Zero ||
                hParamListBox == IntPtr.Zero)
            {
                return;
            }
            // Clicks Add once, then clicks Remove until the preview text is empty, which clears
            // all existing parameters.
            NW.SendMessage(window, (uint)NW.WM.COMMAND, new IntPtr(SetupNamingRules_AddParamBtn), IntPtr.Zero);
            while (!String.IsNullOrEmpty(NW.GetWindowText(hPreviewEdit, 260)))
            {
                NW.SendMessage(window, (uint)NW.WM.COMMAND, new IntPtr(SetupNamingRules_RemoveParamBtn), IntPtr.Zero);
            }
            List<string> ruleList = new List<string>();
            ruleList.Add("Type");
            ruleList.Add("View name");

            // LB_FINDSTRING with -1 searches from the first item for an entry that starts with the
            // text, ignoring case, and LB_SETSEL with 1 adds the returned index to the selection.
            // Each string is copied to unmanaged memory for the call and freed straight after it.
            foreach (var rule in ruleList)
            {
                IntPtr buffer = Marshal.StringToHGlobalUni(rule);
                Int32 retVal = NW.SendMessage(hParamListBox, LB_FINDSTRING, new IntPtr(-1), buffer).ToInt32();
                Marshal.FreeHGlobal(buffer);
                NW.SendMessage(hParamListBox, LB_SETSEL, new IntPtr(1), new IntPtr(retVal));
            }

            // Adds the two selected parameters, closes the dialog with OK, and marks the
            // automation as done.
            NW.SendMessage(window, (uint)NW.WM.COMMAND, new IntPtr(SetupNamingRules_AddParamBtn), IntPtr.Zero);
            NW.SendMessage(window, (uint)NW.WM.COMMAND, new IntPtr((int)NW.DlgWndIds.IDOK), IntPtr.Zero);

            IsDefaultNamingRulesSetuped = true;
        }
    }
}
