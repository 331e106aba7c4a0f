/*
 * Recognises the host's print dialog by a set of probe control ids and subclasses it, so that
 * printing to a supported printer lands in a project folder. When a predefined project folder is
 * set, Browse is disabled, and a 700 ms one-shot timer later drives the dialog's own Browse
 * command under a FileNameHook that selects <folder>\<ProjectName>. SyncUiToExistingState
 * reconciles the printer combo, the project folder, the output path overlay and the
 * combine/separate options with the shared state. It runs after attaching, after browsing, after
 * OK, and from a 200 ms timer restarted after other commands. NewWndProc replaces Browse with a
 * project folder browser. On OK it keeps the PrintOutputHook only if the output path is still
 * under _selectedLocation, and starts that hook's progress dialog; Cancel and Preview dispose the
 * hook.
 */
using Messages = PwdiProjectPresentation.Messages;
using NW = ProjectWise.Integrations.Common.Utils.Win32;
using ProjectPlugin.Utils;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using PwdiProject;
using DmsApi;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Browsers;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    class PrintDialogHook : PrintPdfWndHook
    {
        /// <summary>
        /// Print dialog control ids, plus two timer ids used with SetTimer on the dialog.
        /// Print_CreateSeparateFilesBtn and Print_SeparateFiles have the same value.
        /// </summary>
        private const Int32 Print_TypeCombo = 0x473;
        private const Int32 Print_Browse = 0xA48;
        private const Int32 Print_BrowsePath = 0xA47;
        private const Int32 Print_CreateSeparateFilesBtn = 0xA45;
        private const Int32 Print_DelayedInitTimer = 0xFF;
        private const Int32 Print_DelayedSyncTimer = 0xFE;
        private const Int32 Print_CombineAll = 0xA43;
        private const Int32 Print_SeparateFiles = 0xA45;
        private const Int32 Print_PropertiesBtn = 0x401;
        private const Int32 Print_PreviewBtn = 0x909;
        private IntPtr _hOutputPath;
        private IntPtr _hPrinter;
        private IntPtr _createSeparateFilesBtn;
        /// <summary>
        /// Re-entrancy guard for SyncUiToExistingState, which is called from several NewWndProc
        /// paths; a nested call returns at once.
        /// </summary>
        private bool _synchronizingUiState;
        public PrintDialogHook()
        {
            _probeIds = new List<Int32>
                {
                Print_TypeCombo,
                Print_Browse,
                Print_BrowsePath,
                Print_SeparateFiles,
                };
        }

        public override void ProcessWindow(IntPtr hwnd)
        {
            // Any probe id that is not found means another window, which is then neither changed
            // nor subclassed.
            if (_probeIds.All(itm => (NW.GetDlgItem(hwnd, itm) != IntPtr.Zero)))
            {
                _hOutputPath = NW.GetDlgItem(hwnd, Print_BrowsePath);
                _hPrinter = NW.GetDlgItem(hwnd, Print_TypeCombo);
                _createSeparateFilesBtn = NW.GetDlgItem(hwnd, Print_CreateSeparateFilesBtn);
                _thisWindow = hwnd;
                // Browse is disabled at once, and the folder setup waits 700 ms for the
                // delayed-init timer that NewWndProc handles.
                if (PredefinedProjectFolder != null)
                {
                    NW.EnableWindow(NW.GetDlgItem(hwnd, Print_Browse), false);
                    NW.SetTimer(hwnd, new IntPtr(Print_DelayedInitTimer), 700u, null);
                }

                // Subclassing comes before the first sync, so later messages for this dialog
                // already pass through NewWndProc.
                UnHook();
                Attach(hwnd);
                SyncUiToExistingState();
            }
        }
        private void SyncUiToExistingState()
        {
            // The flag is set on entry and cleared at the end; a nested call returns without
            // making changes.
            if (_synchronizingUiState)
                return;

            _synchronizingUiState = true;

            // A configured printer is selected in the combo if it is listed, matched by exact
            // text. The combo is disabled either way, even when the printer is not found.
            if (!String.IsNullOrEmpty(PrinterToUse))
            {
                if (NW.GetWindowText(_hPrinter, 260) != PrinterToUse)
                {
                    Int32 lindex = NW.GetComboBoxItems(_hPrinter).IndexOf(PrinterToUse);

                    if (-1 != lindex)
                    {
                        NW.SetComboBoxItem(IntPtr.Zero, _hPrinter, lindex, (short)Print_TypeCombo);
                    }
                }

                NW.EnableWindow(_hPrinter, false);
            }

            // Without a predefined folder, the folder is resolved from the output path text. A DMS
            // folder is matched by its OdmaId; anything else is matched by comparing the path,
            // ignoring case, with each mapped repository id. No match leaves SelectedProjectFolder
            // null.
            if (PredefinedProjectFolder == null)
            {
                string locationpath = NW.GetWindowText(_hOutputPath, 260);
                DmsApi.Folder folder = locationpath.GetFolderWithConnectionSwitch();

                if (!DmsApi.Folder.IsNullOrNotDms(folder))
                {
                    SelectedProjectFolder = Application.Instance.ProjectDocument.Project.GetAllFolders().
                                               FirstOrDefault(f => f.MappedRepositoryFolder != null &&
                                                              f.MappedRepositoryFolder.RepositoryId == folder.OdmaId);
                }
                else
                {
                    SelectedProjectFolder =
                        Application.Instance.ProjectDocument.Project.GetAllFolders().
                        FirstOrDefault(f => f.MappedRepositoryFolder != null &&
                                       f.MappedRepositoryFolder.RepositoryId.ToLower() == locationpath.ToLower());
                }
            }
            else
            {
                SelectedProjectFolder = PredefinedProjectFolder;
                if(PredefinedProjectFolder != null)
                Win32.EnableWindow(NW.GetDlgItem(_thisWindow, Print_Browse), false);
            }

            if (SelectedProjectFolder != null)
            {
                // With a postponed check-in folder, the current file name is moved into that
                // folder, e.g. C:\Out\Plan.pdf with D:\Stage becomes D:\Stage\Plan.pdf. This
                // happens before the overlay shows the project folder and _selectedLocation is
                // read back.
                if (PrintOutputHook != null && PrintOutputHook.PostponedCheckinFolder != null)
                {
                    string lfullPath = Path.GetFullPath(NW.GetWindowText(_hOutputPath, 260));
                    string lPath = PrintOutputHook.PostponedCheckinFolder + "\\" + Path.GetFileName(lfullPath);
                    NW.SetWindowText(_hOutputPath, lPath);
                }
                NW.SetTextToMappedControl(_hOutputPath, SelectedProjectFolder.GetPresentationPath());
                _selectedLocation = Path.GetFullPath(NW.GetWindowText(_hOutputPath, 260));
            }
            else
            {
                // No project folder applies, so the original path control is shown again in place
                // of the overlay.
                NW.SwitchToOriginalControl(_hOutputPath);
            }
            // A null SingleSheet leaves both options as they are; true or false checks one option
            // and disables the other.
            if (SingleSheet != null)
            {
                if (SingleSheet == true)
                {
                    NW.SetCheckBoxState(NW.GetDlgItem(_thisWindow, Print_CombineAll), true);
                    Win32.EnableWindow(NW.GetDlgItem(_thisWindow, Print_CreateSeparateFilesBtn), false);
                }
                else
                {
                    NW.SetCheckBoxState(NW.GetDlgItem(_thisWindow, Print_CreateSeparateFilesBtn), true);
                    Win32.EnableWindow(NW.GetDlgItem(_thisWindow, Print_CombineAll), false);
                }
            }

            _synchronizingUiState = false;
        }

        /// <summary>
        /// Only needed while the output path is covered by a mapped overlay.
        /// </summary>
        private void SyncIntegratedControlsSize()
        {
            if (SelectedProjectFolder != null)
            {
                NW.SyncMappedControlSize(_hOutputPath);
            }
        }
        public override IntPtr NewWndProc(IntPtr hWnd, UInt32 uMsg, IntPtr wParam, IntPtr lParam)
        {
            // The timer is one-shot because it is killed first. An empty local path shows an error
            // and passes the message on without setting anything.
            if (uMsg == (UInt32)NW.WM.TIMER &&
                (wParam == (IntPtr)Print_DelayedInitTimer))
            {
                NW.KillTimer(hWnd, (IntPtr)Print_DelayedInitTimer);
                if (PredefinedProjectFolder != null)
                {
                    string path = PredefinedProjectFolder.GetLocalPath();

                    if (String.IsNullOrEmpty(path))
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist,
                                                     LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                                     MessageBoxButton.OK, MessageBoxImage.Error);
                        return base.NewWndProc(hWnd, uMsg, wParam, lParam);;
                    }
                    // The path is written into the output control, and the folder is created if it
                    // is absent; any exception shows the error and falls back to default handling.
                    NW.SetWindowText(_hOutputPath, path);
                    try
                    {
                        if (!Directory.Exists(path))
                        {
                            Directory.CreateDirectory(path);
                        }
                    }
                    catch
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist,
                                                     LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                                     MessageBoxButton.OK, MessageBoxImage.Hand);
                        return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                    }

                    // The target is <local folder>\<ProjectName>, made absolute. The FileNameHook
                    // is active only inside the using block, while the dialog handles a command
                    // carrying the Browse id with a zero lParam.
                    path = Path.Combine(path, ProjectName);
                    path = Path.GetFullPath(path);
                    using (new WinHooks(new FileNameHook(13006, true, false) { FileNameToSelect = path }))
                    {
                        base.NewWndProc(hWnd, 273, new IntPtr(Print_Browse), IntPtr.Zero);
                        _selectedLocation = path;
                    }
                    // After syncing, returning zero consumes the timer message.
                    SyncUiToExistingState();
                    return IntPtr.Zero;
                }
            }

            // The delayed-sync timer is also one-shot; it is scheduled after commands whenever a
            // predefined folder is set.
            if (uMsg == (UInt32)NW.WM.TIMER &&
                wParam == (IntPtr)Print_DelayedSyncTimer)
            {
                NW.KillTimer(hWnd, (IntPtr)Print_DelayedSyncTimer);
                SyncUiToExistingState();
                return IntPtr.Zero;
            }

            // Commands are handled only while the printer shown in the combo is one that
            // PrinterRegistry supports; otherwise they go straight to the dialog.
            if (uMsg == (uint)NW.WM.COMMAND &&
                PrinterRegistry.IsSupported(NW.GetWindowText(_hPrinter, 260)))
            {
                // The low word of wParam is the control id.
                int nItem = wParam.ToInt32() & 0xFFFF;
                if (nItem == Print_Browse)
                {
                    // Browse shows the project browser limited to folders, with an option to pick
                    // from disk instead.
                    var lProjectItemsBrowser = new ProjectItemsBrowser
                    {
                        Title = LocalizedStrings.PrintDialogHook_NewWndProc_Select_publish_location,
                        BrowserVm = new BrowserVm
                        {
                            Project = Application.Instance.ProjectDocument.Project,
                            AllowedFolderRoles = new List<FolderRole>
                                {
                                    FolderRole.Folder,
                                },
                            CanOpenFromDisk = true,
                            SelectedItemIsDestination = true
                        }
                    };
                    bool? result = lProjectItemsBrowser.ShowDialog();
                    // A project folder was chosen. Its local path must be known and must exist or
                    // be creatable; otherwise an error is shown and the dialog's own Browse runs
                    // without the hook.
                    if (result == true && !(lProjectItemsBrowser.IsFromDisk))
                    {
                        SelectedProjectFolder = lProjectItemsBrowser.SelectedItem as ProjectFolder;
                        var path = SelectedProjectFolder.GetLocalPath();
                        if (path == null)
                        {
                            Messages.Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist,
                                                         LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                                         MessageBoxButton.OK, MessageBoxImage.Error);
                            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        }
                        try
                        {
                            if (!Directory.Exists(path))
                            {
                                Directory.CreateDirectory(path);
                            }
                        }
                        catch
                        {
                            Messages.Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist,
                                                         LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error,
                                                         MessageBoxButton.OK, MessageBoxImage.Hand);
                            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        }
                        // Same target as the delayed-init path. The real Browse runs under
                        // FileNameHook, and _selectedLocation is recorded before syncing.
                        path = Path.Combine(path, ProjectName);
                        path = Path.GetFullPath(path);
                        IntPtr retVal;
                        using (new WinHooks(new FileNameHook(13006, true, false) { FileNameToSelect = path }))
                        {
                            retVal = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                            _selectedLocation = path;
                            SyncUiToExistingState();
                        }
                        return retVal;
                    }
                    // Picking from disk clears _selectedLocation, which makes the next OK dispose
                    // the output hook; the dialog's own Browse then runs.
                    if (lProjectItemsBrowser.IsFromDisk)
                    {
                        _selectedLocation = "";
                        var lRetVal = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        SyncUiToExistingState();
                        return lRetVal;
                    }
                    // The browser was cancelled, so the command is swallowed and no native browse
                    // appears.
                    return IntPtr.Zero;
                }
                // A nonzero lParam marks a real control notification; only then do Cancel and
                // Preview dispose the output hook.
                if (nItem == (Int32)NW.DlgWndIds.IDCANCEL ||
                    nItem == Print_PreviewBtn)
                {
                    if (IntPtr.Zero != lParam)
                    {
                        if (PrintOutputHook != null)
                        {
                            PrintOutputHook.Dispose();
                            PrintOutputHook = null;
                        }
                    }
                }
                // Id 1 is OK. The output hook is kept only if the chosen path still starts with
                // _selectedLocation, e.g. C:\P\Name.pdf under C:\P\Name. Its destination is then
                // the file's directory, and the separate-files choice is read from the checkbox.
                if (nItem == 1)
                {
                    if (IntPtr.Zero != lParam)
                    {
                        string lfullPath = Path.GetFullPath(NW.GetWindowText(_hOutputPath, 260));
                        if (!String.IsNullOrEmpty(_selectedLocation) &&
                            lfullPath.StartsWith(_selectedLocation))
                        {
                            if (PrintOutputHook != null)
                            {
                                string lDirectoryName = Path.GetDirectoryName(lfullPath);
                                if (lDirectoryName != null)
                                {
                                    lDirectoryName = lDirectoryName.Replace(@"/", @"\");
                                }
                                PrintOutputHook.DestinationFolderPath = (String)lDirectoryName;
                                PrintOutputHook.CreateSeparateFiles = NW.Button_IsChecked(_createSeparateFilesBtn);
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

                        // The progress dialog and the command-in-progress flag start before the
                        // dialog's own OK handler runs.
                        if (PrintOutputHook != null)
                        {
                            PrintOutputHook.ProgressDlg.Start();
                            PrintOutputHook.ProgressDlg.InitStage(LocalizedStrings.PDFPublish_Stage_1,
                                                ProgressBarStyle.Marquee, 0, false);
                            Utils.IntegrationServices.Basic.CommandInProgress = true;
                        }
                        var retVal = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        SyncUiToExistingState();
                        return retVal;
                    }
                }
                // Properties runs under the hook's PropertiesHook, but only for the one output
                // hook type checked here.
                if (Print_PropertiesBtn == nItem)
                {
                    if (PrintOutputHook != null)
                        if (PrintOutputHook is NovaPdf9LocationHook)
                        {
                            IntPtr ret;
                            using (new WinHooks(PrintOutputHook.PropertiesHook))
                            {
                                ret = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                            }
                            return ret;
                        }
                }

                // For any other command the overlay size is resynced. With a predefined folder,
                // Browse is kept disabled after the dialog's handling, and a resync is scheduled
                // 200 ms later.
                SyncIntegratedControlsSize();
                if (PredefinedProjectFolder != null)
                {
                    IntPtr retVal = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                    NW.EnableWindow(NW.GetDlgItem(_thisWindow, Print_Browse), false);
                    NW.SetTimer(hWnd, new IntPtr(Print_DelayedSyncTimer), 200u, null);

                    return retVal;
                }
            }

            // Unmatched timers and all other messages go to the dialog unchanged.
            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
        }
    }
}
