/*
 * Recognises a print dialog by the presence of four known child controls and then subclasses it,
 * so the dialog publishes into a project folder instead of wherever the user points it.
 * ProcessWindow captures the control handles, removes the window-creation hook and attaches
 * NewWndProc. SyncUiToExistingState forces the dialog to match the hook's properties: the printer,
 * the output path shown through a mapped overlay control, and the one-document or
 * separate-documents choice. NewWndProc handles two timers and, only while the selected printer is
 * supported, the Browse, OK, Cancel and Properties commands. _selectedLocation ties those handlers
 * together: OK keeps PrintOutputHook only if the final output path still starts with it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using DmsApi;
using ZalteRen;
using ZalteRenPresentation;
using ZalteRenPresentation.Browsers;
using ZalteRenPresentation.Extensions;
using ZalteRenPresentation.Messages;
using ProjectPlugin.Properties;
using ProjectPlugin.Utils;
using MessageBoxButtons = System.Windows.MessageBoxButton;
using MessageBoxIcon = System.Windows.MessageBoxImage;
using ProgressBarStyle = System.Windows.Forms.ProgressBarStyle;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class PrintDialogHook : WndProcHook, IHook
    {
        /// <summary>
        /// Dialog control IDs and timer IDs. Print_CreateSeparateFilesBtn and Print_SeparateFiles
        /// hold the same value. The two timer IDs are passed to SetTimer and matched against wParam
        /// of WM_TIMER in NewWndProc.
        /// </summary>
        const int Print_TypeCombo = 0x0473;
        const int Print_Browse = 0x0A48;
        const int Print_BrowsePath = 0x0A47;
        const int Print_CreateSeparateFilesBtn = 0x0A45;
        const int Print_DelayedInitTimer = 255;
        const int Print_DelayedSyncTimer = 254;
        const int Print_CombineAll = 0xA43;
        const int Print_SeparateFiles = 0xA45;
        const int Print_PropertiesBtn = 0x0401;

        public WinHooks WinHook { get; set; }
        public string ProjectName { get; set; }
        public string PrinterToUse { get; set; }
        public PrintOutputHookBase PrintOutputHook { get; set; }
        public ProjectFolder PredefinedProjectFolder { get; set; }
        public ProjectFolder SelectedProjectFolder { get; set; }
        public bool? SingleSheet { get; set; }

        nint _hOutputPath;
        nint _hPrinter;
        string _selectedLocation;
        nint _createSeparateFilesBtn;
        nint _thisWindow;
        /// <summary>
        /// A window counts as the print dialog only when every one of these IDs resolves to a child
        /// window.
        /// </summary>
        private readonly List<int> _probeIds = new List<int> { Print_TypeCombo, Print_Browse, Print_BrowsePath, Print_CreateSeparateFilesBtn };
        private bool _synchronizingUiState = false;


        public void ProcessWindow(nint hwnd)
        {
            // Any other window is ignored, and the WinHook stays installed so later windows are
            // still checked.
            if (_probeIds.All(itm => Win32.GetDlgItem(hwnd, itm) != IntPtr.Zero))
            {
                // Printing
                _hOutputPath = Win32.GetDlgItem(hwnd, Print_BrowsePath);
                _hPrinter = Win32.GetDlgItem(hwnd, Print_TypeCombo);
                _createSeparateFilesBtn = Win32.GetDlgItem(hwnd, Print_SeparateFiles);
                _thisWindow = hwnd;

                // With a predefined folder the user cannot browse. Filling the path is deferred by
                // 700 ms to the WM_TIMER branch of NewWndProc.
                if (null != PredefinedProjectFolder)
                {
                    Win32.EnableWindow(Win32.GetDlgItem(hwnd, Print_Browse), false);
                    Win32.SetTimer(hwnd, new IntPtr(Print_DelayedInitTimer), 700, null);
                }
                // The window hook is removed once the dialog is found; from here on, messages
                // reach this object through the subclassed procedure.
                WinHook.UnHook();
                Attach(hwnd);
                SyncUiToExistingState();
            }
        }

        /// <summary>
        /// Reapplies every forced setting to the dialog controls. It is called after init, after
        /// Browse and OK, and from the delayed sync timer, so each step must tolerate running
        /// repeatedly.
        /// </summary>
        private void SyncUiToExistingState()
        {
            // Prevents nested calls from re-running the sync while one is under way.
            if (_synchronizingUiState) return;
            _synchronizingUiState = true;
            if (!string.IsNullOrEmpty(PrinterToUse))
            {
                var current = Win32.GetWindowText(_hPrinter);

                if (current != PrinterToUse)
                {
                    // The printer is chosen by exact item text. If PrinterToUse is not in the
                    // list, the selection is left alone, but the combo is still disabled.
                    var items = Win32.GetComboBoxItems(_hPrinter);
                    var idx = items.IndexOf(PrinterToUse);

                    if (-1 != idx)
                        Win32.SetComboBoxItem(IntPtr.Zero, _hPrinter, idx, Print_TypeCombo, -1);
                }
                Win32.EnableWindow(_hPrinter, false);
            }
            // With no predefined folder, the project folder is inferred from the current output
            // path. A DMS folder is matched by OdmaId; otherwise the raw path is compared
            // case-insensitively with RepositoryId. No match leaves SelectedProjectFolder null.
            if (null == PredefinedProjectFolder)
            {
                var path = Win32.GetWindowText(_hOutputPath);
                var folder = path.GetFolderWithConnectionSwitch();

                if (!DmsApi.Folder.IsNullOrNotDms(folder))
                {
                    SelectedProjectFolder =
                        Application.Instance.ProjectDocument.Project.GetAllFolders()
                            .FirstOrDefault(f => null != f.MappedRepositoryFolder && f.MappedRepositoryFolder.RepositoryId == folder.OdmaId);
                }
                else
                {
                    SelectedProjectFolder =
                        Application.Instance.ProjectDocument.Project.GetAllFolders()
                            .FirstOrDefault(f => null != f.MappedRepositoryFolder && f.MappedRepositoryFolder.RepositoryId.ToLower() == path.ToLower());
                }
            }
            else
            {
                SelectedProjectFolder = PredefinedProjectFolder;
                if (null != PredefinedProjectFolder)
                    Win32.EnableWindow(Win32.GetDlgItem(_thisWindow, Print_Browse), false);
            }
            if (null != SelectedProjectFolder)
            {
                // A postponed check-in folder replaces the directory part and keeps the file name.
                // For example, "C:\Out\Plan.pdf" with "D:\Stage" becomes "D:\Stage\Plan.pdf".
                if (null != PrintOutputHook && null != PrintOutputHook.PostponedCheckinFolder)
                {
                    var newVal = PrintOutputHook.PostponedCheckinFolder + "\\" + Path.GetFileName(Path.GetFullPath(Win32.GetWindowText(_hOutputPath)));
                    Win32.SetWindowText(_hOutputPath, newVal);
                }
                // The overlay shows the folder's presentation path. _selectedLocation records the
                // full real path, which the OK handler uses as a prefix test.
                Win32.SetTextToMappedControl(_hOutputPath, SelectedProjectFolder.GetPresentationPath(), false, true);
                _selectedLocation = Path.GetFullPath(Win32.GetWindowText(_hOutputPath));
            }
            else
            {
                // With no project folder, the dialog's own path control is restored.
                Win32.SwitchToOriginalControl(_hOutputPath);
            }
            // A null SingleSheet leaves the user's choice. True or false checks one option and
            // disables the other.
            if (null != SingleSheet)
            {
                if (SingleSheet == true)
                {
                    // "Combine everything into one document."
                    Win32.SetCheckBoxState(Win32.GetDlgItem(_thisWindow, Print_CombineAll), true);
                    Win32.EnableWindow(Win32.GetDlgItem(_thisWindow, Print_SeparateFiles), false);
                }
                else
                {
                    // "Create separate documents for each sheet"
                    Win32.SetCheckBoxState(Win32.GetDlgItem(_thisWindow, Print_SeparateFiles), true);
                    Win32.EnableWindow(Win32.GetDlgItem(_thisWindow, Print_CombineAll), false);
                }
            }
            _synchronizingUiState = false;
        }


        /// <summary>
        /// Resizing applies only while the mapped overlay is in use.
        /// </summary>
        void SyncIntegratedControlsSize()
        {
            if (null != SelectedProjectFolder)
                Win32.SyncMappedControlSize(_hOutputPath);
        }


        /// <summary>
        /// Handles the delayed-init and delayed-sync timers. Commands are intercepted only while
        /// PrinterRegistry supports the selected printer. Every other message goes straight to the
        /// dialog's original procedure.
        /// </summary>
        public override nint NewWndProc(nint hWnd, uint uMsg, nint wParam, nint lParam)
        {
            if (uMsg == Win32.WM_TIMER && wParam == new IntPtr(Print_DelayedInitTimer))
            {
                Win32.KillTimer(hWnd, new IntPtr(Print_DelayedInitTimer));
                if (null != PredefinedProjectFolder)
                {
                    // An empty local path, or a failure to create the folder, shows an error and
                    // passes the timer message on unchanged.
                    var localPath = PredefinedProjectFolder.GetLocalPath(true);

                    if (string.IsNullOrEmpty(localPath))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                        return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                    }
                    else
                    {
                        Win32.SetWindowText(_hOutputPath, localPath);
                        try
                        {
                            if (!System.IO.Directory.Exists(localPath))
                                System.IO.Directory.CreateDirectory(localPath);
                        }
                        catch
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        }
                        // ProjectName is appended with no separator, so "C:\Proj\Pub\" plus
                        // "Tower" gives "C:\Proj\Pub\Tower". Without a trailing separator, the
                        // name would merge into the last folder name.
                        localPath += ProjectName;
                        localPath = Path.GetFullPath(localPath);

                        // A synthetic Browse command is sent to the original procedure while
                        // FileNameHook is installed, so the dialog's own browse step receives
                        // localPath. The hook is removed when the using block ends.
                        using (var hook = new WinHooks(new FileNameHook(13006, true) { FileNameToSelect = localPath }))
                        {
                            base.NewWndProc(hWnd, Win32.WM_COMMAND, new IntPtr(Print_Browse), IntPtr.Zero);
                            _selectedLocation = localPath;
                        }
                        SyncUiToExistingState();
                    }
                    // The message is consumed only when a predefined folder exists; otherwise it
                    // falls through to the checks below.
                    return IntPtr.Zero;
                }
            }

            // This timer is armed after commands when a folder is predefined, and it reapplies the
            // forced UI state once the dialog has finished handling the command.
            if (uMsg == Win32.WM_TIMER && wParam == new IntPtr(Print_DelayedSyncTimer))
            {
                Win32.KillTimer(hWnd, new IntPtr(Print_DelayedSyncTimer));
                SyncUiToExistingState();
                return IntPtr.Zero;
            }

            if (uMsg == Win32.WM_COMMAND && PrinterRegistry.IsSupported(Win32.GetWindowText(_hPrinter)))
            {
                // The low word of wParam is the ID of the control that sent the command.
                var ctrlId = wParam.ToInt32() & 0xFFFF;

                if (ctrlId == Print_Browse)
                {
                    // Browse button clicked
                    var browser = new ProjectItemsBrowser
                    {
                        Title = LocalizedStrings.PrintDialogHook_NewWndProc_Select_publish_location,
                        BrowserVm =
                            new BrowserVm
                            {
                                Project = Application.Instance.ProjectDocument.Project,
                                AllowedFolderRoles = new List<FolderRole> { FolderRole.PublishFolder },
                                CanOpenFromDisk = true,
                                SelectedItemIsDestination = true,
                            }
                    };

                    // The project browser replaces the dialog's Browse and offers only publish
                    // folders. A confirmed, non-disk pick is routed through the dialog's own
                    // browse with localPath preset.
                    if (browser.ShowDialog() == true && !browser.IsFromDisk)
                    {
                        SelectedProjectFolder = browser.SelectedItem as ProjectFolder;

                        var localPath = SelectedProjectFolder.GetLocalPath(true);

                        if (null == localPath)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        }
                        else
                        {
                            try
                            {
                                if (!System.IO.Directory.Exists(localPath))
                                    System.IO.Directory.CreateDirectory(localPath);
                            }
                            catch
                            {
                                Ump.Provider.MsgBox(LocalizedStrings.PrintDialogHook_NewWndProc_Project_folder_does_not_exist, LocalizedStrings.ViewPrintedHelper_PublishView_Publish_Error, MessageBoxButtons.OK, MessageBoxIcon.Hand);
                                return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                            }
                            localPath += ProjectName;
                            localPath = Path.GetFullPath(localPath);
                            using (var hook = new WinHooks(new FileNameHook(13006, true) { FileNameToSelect = localPath }))
                            {
                                // The original Browse handler runs while the hook is active, and
                                // _selectedLocation is then updated to the new path before
                                // resyncing.
                                var result = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                                _selectedLocation = localPath;

                                SyncUiToExistingState();

                                return result;
                            }
                        }
                    }

                    // A cancelled browser swallows the command, so the dialog's own browse never
                    // opens.
                    if (!browser.IsFromDisk)
                    {
                        // pressed cancel
                        return IntPtr.Zero;
                    }

                    // From disk
                    _selectedLocation = "";
                    {
                        // Will Browse from disk
                        var result = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        SyncUiToExistingState();
                        return result;
                    }
                }
                else if (ctrlId == 2 && IntPtr.Zero != lParam)
                {
                    if (null != PrintOutputHook)
                    {
                        PrintOutputHook.Dispose();
                        PrintOutputHook = null;
                    }
                }
                else if (ctrlId == 1 && IntPtr.Zero != lParam)
                {
                    var newFolder = Path.GetFullPath(Win32.GetWindowText(_hOutputPath));

                    // For example, a location of "C:\P\Pub\Tower" and an output of
                    // "C:\P\Pub\Tower.pdf" pass the test, giving DestinationFolderPath "C:\P\Pub"
                    // with forward slashes turned into backslashes.
                    if (!string.IsNullOrEmpty(_selectedLocation) &&
                        newFolder.StartsWith(_selectedLocation))
                    {
                        if (null != PrintOutputHook)
                        {
                            string path = null;
                            if ((path = System.IO.Path.GetDirectoryName(newFolder)) != null)
                                path = path.Replace("/", "\\");
                            PrintOutputHook.DestinationFolderPath = path;
                            PrintOutputHook.CreateSeparateFiles = Win32.Button_IsChecked(_createSeparateFilesBtn);
                        }
                    }
                    else
                    {
                        if (null != PrintOutputHook)
                        {
                            PrintOutputHook.Dispose();
                            PrintOutputHook = null;
                        }
                    }
                    // Progress and the in-progress flag start before the dialog handles OK, so
                    // they are already active while printing proceeds.
                    if (null != PrintOutputHook)
                    {
                        PrintOutputHook.ProgressDlg.Start();
                        PrintOutputHook.ProgressDlg.InitStage(LocalizedStrings.PDFPublish_Stage_1, ProgressBarStyle.Marquee);

                        IntegrationServices.Basic.CommandInProgress = true;
                    }
                    var result = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                    SyncUiToExistingState();
                    return result;
                }
                else if (Print_PropertiesBtn == ctrlId)
                {
                    //Properties button is pressed

                    if (null != PrintOutputHook && typeof(NovaPdf9LocationHook) == PrintOutputHook.GetType())
                    {
                        // For this one hook type, its PropertiesHook stays installed while the
                        // dialog opens the printer properties.
                        using (new WinHooks(PrintOutputHook.PropertiesHook))
                        {
                            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
                        }
                    }
                }

                // Commands not returned above, including Cancel, end here after the overlay is
                // resized.
                SyncIntegratedControlsSize();


                // With a predefined folder, the forced state is reapplied 200 ms after the dialog
                // handles the command.
                if (null != PredefinedProjectFolder)
                {
                    var result = base.NewWndProc(hWnd, uMsg, wParam, lParam);
                    Win32.SetTimer(hWnd, new IntPtr(Print_DelayedSyncTimer), 200, null);
                    return result;
                }
            }

            return base.NewWndProc(hWnd, uMsg, wParam, lParam);
        }
    }
}
