/*
 * Redirects the save step of PDF printer drivers so that each printed document lands in
 * DestinationFolderPath. Each hook finds its printer's name from spooler registry entries and
 * recognises the driver's save dialog by control IDs or window classes. It then rewrites the file
 * name to point into that folder, records CurrentDocumentPath and submits the dialog. Preprocess
 * prepares a temporary folder and switches off driver options, and Cleanup deletes the output and
 * restores those options. Each subclass hides the static PrinterName with `new`, so its
 * parameterless constructor passes its own printer name to the base class.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.Win32;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Identifies the save dialog by three control IDs, unchecks the open-after-save box and
    /// submits the dialog with a path inside DestinationFolderPath.
    /// </summary>
    public class NovaPdfLocationHook : PrintOutputHookBase
    {
        /// <summary>
        /// Dialog control IDs; ProcessWindow acts only when all three exist in a window.
        /// </summary>
        private const int PdfReportWriter_Path = 1574;
        private const int PdfReportWriter_OK = 1437;
        private const int PdfReportWriter_OpenSheet = 1671;

        /// <summary>
        /// Lets a caller target a printer found by some other lookup while keeping this class's
        /// dialog handling.
        /// </summary>
        public NovaPdfLocationHook(string printerName)
            : base(printerName)
        {
        }

        /// <summary>
        /// PrinterName here binds to this class's static property, so the hook targets whatever
        /// printer the registry scan finds, or "" when none matches.
        /// </summary>
        public NovaPdfLocationHook():base(PrinterName)
        {
        }

        /// <summary>
        /// Holds the ID values themselves, copied when the list is built.
        /// </summary>
        readonly List<int> _probeIds = new List<int>
                                       {
                                           PdfReportWriter_Path,
                                           PdfReportWriter_OK,
                                           PdfReportWriter_OpenSheet,
                                       };


        /// <summary>
        /// Scans every installed printer under the spooler key and returns the printerName of the
        /// first whose driverName matches the expected driver string ignoring case; returns "" when
        /// the Printers key is missing or nothing matches.
        /// </summary>
        public static string PrinterName
        {
            get
            {
                var res = "";
                var regKey = Registry.LocalMachine.OpenSubKey(
                            @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers");
                if (null == regKey) return res;

                // Subkey order follows the registry, so when several printers use this driver the
                // first one enumerated wins.
                foreach (var name in regKey.GetSubKeyNames())
                {
                    using (var pRegKey = Registry.LocalMachine.OpenSubKey(
                        @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\" + name + @"\DsSpooler"))
                    {
                        if (null == pRegKey) continue;
                        var driverName = pRegKey.GetValue("driverName");
                        if (null == driverName) continue;
                        // Both sides are lowercased, so only letter case may differ; spacing and
                        // wording must match exactly.
                        if ("novaPDF Pro Desktop 7 Printer Driver".ToLower() == driverName.ToString().ToLower())
                        {
                            res = (string) pRegKey.GetValue("printerName");
                            break;
                        }
                    }
                }

                regKey.Close();
                return res;
            }
        }

        /// <summary>
        /// Called with each candidate window; windows lacking any of the probe controls are
        /// ignored, so unrelated dialogs pass through untouched.
        /// </summary>
        public override void ProcessWindow(IntPtr hWnd)
        {
            if (_probeIds.All(itm => Win32.GetDlgItem(hWnd, itm) != IntPtr.Zero))
            {
                var filenameCtrl = Win32.GetDlgItem(hWnd, PdfReportWriter_Path);
                var openSheet = Win32.GetDlgItem(hWnd, PdfReportWriter_OpenSheet);
                // wParam 0 is BST_UNCHECKED, clearing the check box so the driver does not open
                // the finished file.
                Win32.SendMessage(openSheet, Win32.BM_SETCHECK, new IntPtr(0), IntPtr.Zero);
                // Text longer than the 255-character buffer is cut off, so only up to 255
                // characters of the proposed path are read.
                var sb = new StringBuilder(255);
                Win32.GetWindowText(filenameCtrl, sb, sb.Capacity);

                // An empty name field leaves the dialog open and untouched, and the next call with
                // this window tries again.
                if (sb.Length == 0) return;

                // Keeps only the driver's proposed file name and moves it into the destination
                // folder, e.g. "C:\Docs\Plan.pdf" with DestinationFolderPath "D:\out" becomes
                // "D:\out\Plan.pdf".
                var filename = Path.GetFileName(sb.ToString());
                var fullPath = Path.Combine(DestinationFolderPath, filename);
                Win32.SetWindowText(filenameCtrl, fullPath);
                CurrentDocumentPath = fullPath;

                // Removing an older file first means any file found at fullPath afterwards was
                // written by this print.
                if (File.Exists(fullPath)) File.Delete(fullPath);

                // WM_COMMAND with the OK control ID as wParam (notification code 0) acts like a
                // click on OK, and SendMessage waits until the dialog has handled it.
                Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(PdfReportWriter_OK), IntPtr.Zero);

            }
        }

        /// <summary>
        /// A fresh folder named by a GUID in "N" form (32 hex digits, no hyphens) keeps each run's
        /// output separate.
        /// </summary>
        public override void Preprocess()
        {
            using (new ZalteRenPresentation.ScopesLogger())
            {
                _temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                // PostponedCheckinFolder is set before base.Preprocess runs, so the base class
                // already sees this folder.
                PostponedCheckinFolder = _temporaryPublishFolder;

                try
                {
                    // A failure to create the folder is swallowed and Preprocess continues with
                    // the path set.
                    if (!Directory.Exists(PostponedCheckinFolder)) Directory.CreateDirectory(PostponedCheckinFolder);
                }
                catch
                {
                }

                base.Preprocess();
            }
        }

        /// <summary>
        /// Runs before base.Cleanup; any exception here is swallowed so the base cleanup still
        /// runs.
        /// </summary>
        protected override void Cleanup()
        {
            using (new ZalteRenPresentation.ScopesLogger())
            {
                try
                {
                    // ViewsToPrint keys are treated as file paths, and each one that exists is
                    // deleted.
                    foreach (var key in ViewsToPrint.Keys)
                        if (File.Exists(key))
                            File.Delete(key);

                    // Directory.Delete without the recursive flag throws on a non-empty folder,
                    // and the catch below swallows that, leaving the folder in place.
                    if (Directory.Exists(PostponedCheckinFolder))
                        Directory.Delete(PostponedCheckinFolder);
                }
                catch
                {
                }

                base.Cleanup();
            }

        }

        private string _temporaryPublishFolder;

    }

    /// <summary>
    /// Reuses the parent dialog handling but locates its printer through a per-user list of printer
    /// names.
    /// </summary>
    public class NovaPdfReportWriterLocationHook : NovaPdfLocationHook
    {
        public NovaPdfReportWriterLocationHook() : base(PrinterName)
        {
            
        }

        /// <summary>
        /// Takes printer names from subkeys of a per-user vendor key, checks each under the
        /// machine-wide spooler key, and returns the first whose driverName matches; "" otherwise.
        /// </summary>
        public static new string PrinterName
        {
            get
            {
                var res = "";
                var regKey =Registry.CurrentUser.OpenSubKey(@"Software\Softland\novaPDF\Printers");
                if (null == regKey) return res;
                
                foreach (var name in regKey.GetSubKeyNames())
                {
                    // The per-user subkey name is used directly as the spooler printer key name.
                    var pRegKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\" + name+@"\DsSpooler");
                    if (null == pRegKey)
                    {
                        continue;
                    }

                    // The comparison only lowercases both sides, so the literal's inner spacing
                    // must match the stored driver name character for character.
                    if ("novaPDF   6 Printer Driver".ToLower() == pRegKey.GetValue("driverName").ToString().ToLower())
                    {
                        res = (string)pRegKey.GetValue("printerName");
                        pRegKey.Close();
                        break;
                    }

                    pRegKey.Close();
                }

                regKey.Close();
                return res;
            }
        }
    }

    /// <summary>
    /// Uses different control IDs and can fall back to a combo box when the path edit field is
    /// empty.
    /// </summary>
    public class NovaPdf8LocationHook : NovaPdfLocationHook
    {
        /// <summary>
        /// Protected instance fields hide the base class's private constants, and only this class's
        /// ProcessWindow reads them.
        /// </summary>
        protected int PdfReportWriter_Path = 1109;
        protected int PdfReportWriter_OK = 1069;
        protected int PdfReportWriter_OpenSheet = 1116;
        /// <summary>
        /// Zero means no combo fallback; subclasses set a real ID to enable it.
        /// </summary>
        protected int PdfReportWriter_Path_Combo = 0;
        /// <summary>
        /// Hides the base list; an empty list makes All return true for any window, so each
        /// constructor must fill it before ProcessWindow runs.
        /// </summary>
        protected List<int> _probeIds = new List<int>();

        /// <summary>
        /// Leaves _probeIds empty; a subclass using this constructor must set the control IDs and
        /// rebuild the list itself.
        /// </summary>
        protected NovaPdf8LocationHook(string printerName) : base(printerName)
        {
        }

        /// <summary>
        /// The list is built in the constructor body so it copies the IDs as they stand after field
        /// initialisation.
        /// </summary>
        public NovaPdf8LocationHook() : base(PrinterName)
        {
            _probeIds = new List<int>
                                        {
                                           PdfReportWriter_Path,
                                           PdfReportWriter_OK,
                                           PdfReportWriter_OpenSheet,
                                        };
        }

        /// <summary>
        /// Returns "" unless the per-user settings key exists; then checks a single fixed spooler
        /// entry and returns its printerName when the driver name matches ignoring case.
        /// </summary>
        public static new string PrinterName
        {
            get
            {

                var regKey = Registry.CurrentUser.OpenSubKey(@"Software\Softland\novaPDF 8");
                if (null == regKey) return "";

                var res = "";
                using (var pRegKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\novaPDF 8\DsSpooler"))
                {
                    if (null != pRegKey && "novaPDF 8".ToLower() == pRegKey.GetValue("driverName").ToString().ToLower())
                        res = (string) pRegKey.GetValue("printerName");
                    if (null != pRegKey) pRegKey.Close();
                }

                regKey.Close();
                return res;
            }
        }

        /// <summary>
        /// Same flow as the base ProcessWindow, except the open-after-save box is unchecked only
        /// once a file name has been found.
        /// </summary>
        public override void ProcessWindow(IntPtr hWnd)
        {
            if (_probeIds.All(itm => Win32.GetDlgItem(hWnd, itm) != IntPtr.Zero))
            {
                var filenameCtrl = Win32.GetDlgItem(hWnd, PdfReportWriter_Path);
                var sb = new StringBuilder(255);
                Win32.GetWindowText(filenameCtrl, sb, sb.Capacity);

                if (0 == sb.Length)
                {
                    // With no combo configured, an empty edit field ends the call and the dialog
                    // stays open.
                    if (0 == PdfReportWriter_Path_Combo) return;

                    // filenameCtrl is replaced by the combo, so the rewritten path below is
                    // written into the combo rather than the empty edit field.
                    filenameCtrl = Win32.GetDlgItem(hWnd, PdfReportWriter_Path_Combo);
                    if (IntPtr.Zero != filenameCtrl) Win32.GetWindowText(filenameCtrl, sb, sb.Capacity);
                    if (0 == sb.Length) return;
                }

                var openSheet = Win32.GetDlgItem(hWnd, PdfReportWriter_OpenSheet);
                Win32.SendMessage(openSheet, Win32.BM_SETCHECK, new IntPtr(0), IntPtr.Zero);
                var filename = Path.GetFileName(sb.ToString());
                var fullPath = Path.Combine(DestinationFolderPath, filename);
                Win32.SetWindowText(filenameCtrl, fullPath);
                CurrentDocumentPath = fullPath;

                if (File.Exists(fullPath)) File.Delete(fullPath);

                Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(PdfReportWriter_OK), IntPtr.Zero);

            }
        }

    }

    /// <summary>
    /// Adjusts the inherited control IDs, disables profile choices in the printer properties dialog
    /// and blanks the driver's profile settings while printing.
    /// </summary>
    public class NovaPdf9LocationHook : NovaPdf8LocationHook
    {
        const string driverSettingsPath = @"Software\Softland\novaPDF 9\nPdf9_Softland\novaPDF 9";
        const string activeProfileKey = "ActiveProfileGUID";
        const string showSelectProfileDialogKey = "ShowSelectProfileDialog";
        /// <summary>
        /// Saved profile value, written back by Cleanup; stays "" when the registry value was
        /// absent during Preprocess.
        /// </summary>
        string _oldActiveProfile = "";
        /// <summary>
        /// Saved dialog flag; stays "0" when the registry value was absent during Preprocess.
        /// </summary>
        string _oldShowSelectProfileDlg = "0";

        public NovaPdf9LocationHook() : base(PrinterName)
        {
            // OK and OpenSheet keep the inherited IDs; only the path field changes and the combo
            // fallback is switched on.
            PdfReportWriter_Path = 1225;
            PdfReportWriter_Path_Combo = 1207;
            // Rebuilt here because the inherited list was never filled by the protected
            // constructor and must carry the updated path ID.
            _probeIds = new List<int>
                        {
                            PdfReportWriter_Path,
                            PdfReportWriter_OK,
                            PdfReportWriter_OpenSheet,
                        };
            // Installs the nested hook that disables the profile controls in the properties
            // dialog.
            PropertiesHook = new NovaPdf9PropertiesHook();
        }

        /// <summary>
        /// Same lookup pattern as the parent property but with this driver's settings key, spooler
        /// key and driver name.
        /// </summary>
        public static new string PrinterName
        {
            get
            {
                var regKey = Registry.CurrentUser.OpenSubKey(@"Software\Softland\novaPDF 9");
                if (null == regKey) return "";

                var res = "";
                using (var pRegKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\novaPDF 9\DsSpooler"))
                {
                    if (null != pRegKey && "novaPDF 9".ToLower() == pRegKey.GetValue("driverName").ToString().ToLower())
                        res = (string) pRegKey.GetValue("printerName");
                    if (null != pRegKey) pRegKey.Close();
                }

                regKey.Close();
                return res;
            }
        }

        /// <summary>
        /// Subclasses the printer properties window and, on the hook's timer, greys out all five
        /// profile-related controls in its first child dialog.
        /// </summary>
        class NovaPdf9PropertiesHook : PrintPropertiesHook
        {
            const int UseDefaultSettingsBtn = 1134;
            const int UseProfileBtn = 1135;
            const int ProfilesCmb = 1243;
            const int ShowSelectProfilesCb = 1107;
            const int ManageProfilesBtn = 1099;

            /// <summary>
            /// All other messages go straight to the original window procedure.
            /// </summary>
            public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
            {
                if (Win32.WM_TIMER == msg && TimerId == wParam)
                {
                    // The original procedure handles the tick first, so the window has processed
                    // it before its controls are checked.
                    var res = OrigWndProc(hWnd, msg, wParam, lParam);
                    // FirstOrDefault yields IntPtr.Zero when no child is a dialog, which ends this
                    // tick without changes.
                    var dialogWnd = Win32.GetChildWindows(hWnd).FirstOrDefault(c => Win32.IsDialog(c));
                    if (IntPtr.Zero == dialogWnd) return res;

                    
                    // Any missing control ends this tick; the timer keeps running, so the check
                    // repeats until all five exist.
                    var useDefSetupBtn = Win32.GetDlgItem(dialogWnd, UseDefaultSettingsBtn);
                    if (IntPtr.Zero == useDefSetupBtn) return res;

                    var useProfileBtn = Win32.GetDlgItem(dialogWnd, UseProfileBtn);
                    if (IntPtr.Zero == useProfileBtn) return res;

                    var profilesCmb = Win32.GetDlgItem(dialogWnd, ProfilesCmb);
                    if (IntPtr.Zero == profilesCmb) return res;

                    var showSelProfiles = Win32.GetDlgItem(dialogWnd, ShowSelectProfilesCb);
                    if (IntPtr.Zero == showSelProfiles) return res;

                    var manageProfiles = Win32.GetDlgItem(dialogWnd, ManageProfilesBtn);
                    if (IntPtr.Zero == manageProfiles) return res;

                    Win32.EnableWindow(useDefSetupBtn, false);
                    Win32.EnableWindow(useProfileBtn, false);
                    Win32.EnableWindow(profilesCmb, false);
                    Win32.EnableWindow(showSelProfiles, false);
                    Win32.EnableWindow(manageProfiles, false);

                    // Killing the timer and detaching after the controls are disabled makes this a
                    // one-time change per properties window.
                    Win32.KillTimer(hWnd, TimerId);
                    Detach(hWnd);
                    return res;
                }
                return OrigWndProc(hWnd, msg, wParam, lParam);
            }
        }


        /// <summary>
        /// Saves the driver's active profile and select-profile flag, sets them to "" and "0", then
        /// runs the base preparation.
        /// </summary>
        public override void Preprocess()
        {
            RegistryKey regKey;
            using (new ZalteRenPresentation.ScopesLogger())
            {
                regKey = Registry.CurrentUser.OpenSubKey(driverSettingsPath, true);
                if (null != regKey)
                {
                    // Each value is saved and overwritten only when it already exists, so absent
                    // values are never created here.
                    if (null != regKey.GetValue(activeProfileKey))
                    {
                        _oldActiveProfile = (string) regKey.GetValue(activeProfileKey);
                        regKey.SetValue(activeProfileKey, "");
                    }
                    if (null != regKey.GetValue(showSelectProfileDialogKey))
                    {
                        _oldShowSelectProfileDlg = (string)regKey.GetValue(showSelectProfileDialogKey);
                        regKey.SetValue(showSelectProfileDialogKey, "0");
                    }
                    
                    regKey.Close();
                }

                base.Preprocess();
            }
        }

        /// <summary>
        /// Writes back the values saved by Preprocess, then runs the base cleanup.
        /// </summary>
        protected override void Cleanup()
        {
            RegistryKey regKey;
            using (new ZalteRenPresentation.ScopesLogger())
            {
                regKey = Registry.CurrentUser.OpenSubKey(driverSettingsPath, true);
                if (null != regKey)
                {
                    // Restores only values that still exist; if a value first appears between
                    // Preprocess and Cleanup, it receives the default "" or "0".
                    if (null != regKey.GetValue(activeProfileKey)) regKey.SetValue(activeProfileKey, _oldActiveProfile);
                    if (null != regKey.GetValue(showSelectProfileDialogKey)) regKey.SetValue(showSelectProfileDialogKey, _oldShowSelectProfileDlg);

                    regKey.Close();
                }

                base.Cleanup();
            }

        }

    }

    /// <summary>
    /// Handles a save dialog found by window class, uses timer retries while its path is empty, and
    /// temporarily edits binary per-user printer settings and the driver's output folder list.
    /// </summary>
    public class AdobePdfLocationHook : PrintOutputHookBase
    {
        private const int Idok = 1;
        /// <summary>
        /// WM_CHAR; the space character code is sent with it to the path combo after its text is
        /// replaced.
        /// </summary>
        private const uint WmChar = 0x0102;
        private const int SpaceChar = 0x20;
        /// <summary>
        /// Folder created by Preprocess; Cleanup deletes it by this field even when
        /// PostponedCheckinFolder was replaced.
        /// </summary>
        private string _temporaryPublishFolder = null;

        public AdobePdfLocationHook() : base(PrinterName)
        {
        }
      
        /// <summary>
        /// Returns the printerName of a fixed spooler entry when its driver name matches, and
        /// stores the driver version in the static _adobeVersion as a side effect.
        /// </summary>
        public static string PrinterName
        {
            get
            {
                var res = "";
                using (var regKey = Registry.LocalMachine.OpenSubKey(
                    @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\Adobe PDF\DsSpooler"))
                {
                    if (null == regKey) return res;

                    // If the spooler key exists but the driver name differs, res stays "" while
                    // the version lookup below still runs.
                    if ("Adobe PDF Converter".ToLower() == regKey.GetValue("driverName").ToString().ToLower())
                        res = (string) regKey.GetValue("printerName");
                }

                // Tries the default registry view first and falls back to the 32-bit view when the
                // key is missing or has no subkeys; with neither, returns "".
                var distiller = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Adobe\Acrobat Distiller");
                if ((null == distiller) || (0 == distiller.SubKeyCount))
                {
                    if (null != distiller) distiller.Close();
                    var distiller64 =
                        RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32);
                    if (null == distiller64) return "";
                    distiller = distiller64.OpenSubKey(@"SOFTWARE\Adobe\Acrobat Distiller");
                    if ((null == distiller) || (0 == distiller.SubKeyCount))
                    {
                        if (null != distiller) distiller.Close();
                        distiller64.Close();
                        return "";
                    }
                    distiller64.Close();
                }

                // The first subkey name is taken as the version, and Initialize, Preprocess and
                // Cleanup build their registry paths from it, so PrinterName must be read before
                // them; the constructor does this.
                _adobeVersion = distiller.GetSubKeyNames()[0];
                if (string.IsNullOrEmpty(_adobeVersion)) res = "";
                distiller.Close();

                return res;
            }

        }
        /// <summary>
        /// Registry paths and sizes for the per-user binary printer settings and the driver's
        /// numbered output-folder list.
        /// </summary>
        private const string driverSettingsPath = @"Printers\DevModePerUser";
        private const string defaultProfile = @".DEFAULT\";
        private const string distillerPath = @"Software\Adobe\Acrobat Distiller\";
        private const string outputFolderName = "AdobePDFOutputFolder";
        /// <summary>
        /// Only buffers of exactly these two lengths are edited; each length has its own pair of
        /// byte offsets.
        /// </summary>
        private const int knownDataLengthWin7 = 1680;
        private const int knownDataLength = 1712;
        private const int openInViewerOffsetWin7 = 1136;
        private const int openInViewerOffset = 1168;
        private const int promptForFileNameOffsetWin7 = 1140;
        private const int promptForFileNameOffset = 1172;
        /// <summary>
        /// Defaults written back by Cleanup when Preprocess did not capture the real bytes and the
        /// buffer length matches.
        /// </summary>
        private int _oldOpenInViewer = 1;
        private int _oldOutputFolderIndex = 0;
        /// <summary>
        /// Stays 0 unless Preprocess added a new output-folder entry; Cleanup deletes that entry
        /// only when it is positive.
        /// </summary>
        private int _newOutputFolderIndex = 0;
        private int _oldPromptForFileName = 1;
        private static string _adobeVersion = "";


        /// <summary>
        /// On the hook's timer tick, tries to fill the file name; the hook detaches after a success
        /// and otherwise waits for the next tick.
        /// </summary>
        public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            if (Win32.WM_TIMER == msg && wParam == TimerId)
            {
                var res = base.NewWndProc(hWnd, msg, wParam, lParam);
                if (SetFileName(hWnd)) Detach(hWnd);
                return res;
            }
            return base.NewWndProc(hWnd, msg, wParam, lParam);
        }

        /// <summary>
        /// Returns false when the path combo or its text is not ready, so the timer retries;
        /// returns true once the dialog has been submitted or cancelled.
        /// </summary>
        private bool SetFileName(IntPtr hWnd)
        {
            using (new ZalteRenPresentation.ScopesLogger())
            {
                var filenameCtrl = GetPathCombo(hWnd);
                if (filenameCtrl == IntPtr.Zero) return false;
                // 260 characters matches the Windows MAX_PATH limit.
                var path = Win32.GetWindowText(filenameCtrl, 260);
                var filename = Path.GetFileName(path);
                // Path.GetFileName yields "" when the text ends in a separator, which also counts
                // as not ready.
                if (string.IsNullOrEmpty(path) || string.IsNullOrEmpty(filename)) return false;
                Dms.Provider.WriteDebug("Default filename is:" + filename);

                var fullPath = Path.Combine(DestinationFolderPath, filename);
                // Path.GetFullPath normalises the combined path, e.g. resolving "." and ".."
                // segments.
                fullPath = Path.GetFullPath(fullPath);
                // Forces a .pdf ending: "Plan" becomes "Plan.pdf", "Plan.dwg" becomes
                // "Plan.dwg.pdf", and "Plan.PDF" is kept because the lowercased extension already
                // matches.
                var ext = Path.GetExtension(fullPath).ToLower();
                if ((ext == null) || ext != ".pdf")
                {
                    fullPath += ".pdf";
                }
                Win32.SetWindowText(filenameCtrl, fullPath);
                Win32.SendMessage(filenameCtrl, WmChar, new IntPtr(SpaceChar), IntPtr.Zero);
                Dms.Provider.WriteDebug("Filename to setup is:" + fullPath);
                CurrentDocumentPath = fullPath;

                // Deleting an existing file first means the file at CurrentDocumentPath afterwards
                // comes from this print.
                if (File.Exists(fullPath))
                {
                    Dms.Provider.WriteDebug("Deleting existing file:" + fullPath);
                    try
                    {
                        File.Delete(fullPath);
                    }
                    catch (IOException)
                    {
                        Dms.Provider.WriteDebug("Failed to delete:" + fullPath);

                        // A locked target cancels the dialog and shows an error, then returns true
                        // so the caller detaches instead of retrying.
                        Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(Win32.IDCANCEL), IntPtr.Zero);
                        ZalteRenPresentation.Messages.Ump.Provider.MsgBox(
                            String.Format(LocalizedStrings.AdobePdfLocationHook_SetFileName_Destination_document___0___is_locked,
                            fullPath),
                            LocalizedStrings.PrintOutputHookBase_Postprocess_Publish_error,
                            System.Windows.MessageBoxButton.OK,
                            System.Windows.MessageBoxImage.Error);
                        return true;
                    }
                }

                // PostMessage queues the OK command and returns at once, so the dialog closes
                // after this method has returned.
                Win32.PostMessage(hWnd, Win32.WM_COMMAND, new IntPtr(Win32.IDOK), IntPtr.Zero);

                return true;
            }
        }

        /// <summary>
        /// Returns the first ComboBox inside the first child of window class "DUIViewWndClassName",
        /// or IntPtr.Zero when either is missing.
        /// </summary>
        private IntPtr GetPathCombo(IntPtr hWnd)
        {
            var comoboGroupCtrls = Win32.GetChildWindows(hWnd).Where(wnd => Win32.GetClassName(wnd) == "DUIViewWndClassName").ToList();
            if (!comoboGroupCtrls.Any()) return IntPtr.Zero;

            var pathComboCtrls = Win32.GetChildWindows(comoboGroupCtrls.First()).Where(wnd => Win32.GetClassName(wnd) == "ComboBox").ToList();
            if (!pathComboCtrls.Any()) return IntPtr.Zero;

            return pathComboCtrls.First();
        }

        /// <summary>
        /// Returns at once while attached, so the timer path owns the dialog until it detaches.
        /// </summary>
        public override void ProcessWindow(IntPtr hWnd)
        {
            if (IsAttached) return;
            if (!Win32.IsDialog(hWnd)) return;
            var pathCombo = GetPathCombo(hWnd);
            if (pathCombo == IntPtr.Zero) return;

            var path = Win32.GetWindowText(pathCombo, 260);
            // An empty path means the dialog is not filled yet: the hook subclasses it, makes it
            // transparent and retries every 1000 ms through NewWndProc.
            if (path == "")
            {
                Attach(hWnd);
                Win32.MakeTransparent(hWnd);
                Win32.SetTimer(hWnd, TimerId, 1000);
            }
            else
            {
                // A ready path is handled at once; the result is not checked and the hook stays
                // unattached.
                SetFileName(hWnd);
            }
        }

        /// <summary>
        /// Ensures the per-user output folder list exists; when it is missing, creates it with
        /// entry "1" set to the temp path and the default value "1" selecting it; an existing list
        /// is left unchanged.
        /// </summary>
        public static void Initialize()
        {
            using (var regKeyA = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                distillerPath + _adobeVersion + "\\" + outputFolderName, true))
            {
                try
                {
                    // Does nothing when the version key itself is missing, since the list is
                    // created only beneath it.
                    if (null == regKeyA)
                    {
                        using (var regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                        distillerPath + _adobeVersion, true))
                        {

                            if (null == regKey) return;
                            using (var subKey = regKey.CreateSubKey(outputFolderName))
                            {
                                if (null == subKey)
                                {
                                    Dms.Provider.WriteError("Cannot create AdobePDFOutputFolder for Adobe PDF");
                                    return;
                                }

                                subKey.SetValue("1", Path.GetTempPath());
                                subKey.SetValue(null, "1");
                            }
                        }
                    }
                }
                catch
                {
                    Dms.Provider.WriteError("Cannot create AdobePDFOutputFolder for Adobe PDF");
                }

            }
        }

        /// <summary>
        /// Runs the base preparation first, then the temporary folder, the binary settings edit and
        /// the output-folder selection; registry failures are swallowed and keys are closed in the
        /// finally blocks.
        /// </summary>
        public override void Preprocess()
        {
            using (new ZalteRenPresentation.ScopesLogger())
            {
                base.Preprocess();

                try
                {

                    // The GUID "N" form gives a unique 32-hex-digit folder name under the temp
                    // path.
                    _temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

                    if (!Directory.Exists(_temporaryPublishFolder)) Directory.CreateDirectory(_temporaryPublishFolder);

                    // Assigned only after the folder was created; on failure
                    // PostponedCheckinFolder keeps its previous value and a warning is logged.
                    PostponedCheckinFolder = _temporaryPublishFolder;
                }
                catch
                {
                    Dms.Provider.WriteWarning("Failed to create temporary folder for publishing: " + _temporaryPublishFolder);
                }

                RegistryKey regKey;
                // Without the per-user settings key, Preprocess returns here and the output-folder
                // list is left untouched.
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(driverSettingsPath, true);
                try
                {
                    if (null == regKey) return;
                    using (var regKeyA = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                        distillerPath + _adobeVersion + "\\" + outputFolderName, true))
                    {
                        RegistryKey key = regKeyA;
                        try
                        {
                            // A missing output-folder list is created under the version key, as in
                            // Initialize but with no values yet.
                            if (null == key)
                            {
                                using (var regKeyC = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(
                                distillerPath + _adobeVersion, true))
                                {
                                    if (null == regKeyC) return;
                                    key = regKeyC.CreateSubKey(outputFolderName);
                                }
                                if (null == key) return;
                            }
                            // The binary settings are stored under the printer name; when this
                            // user has none, the default user profile's copy is read.
                            var buffer = (byte[])regKey.GetValue(PrinterName);
                            if (null == buffer)
                            {
                                //Use default settings if no printer found
                                using (var regKeyB = Registry.Users.OpenSubKey(
                                    defaultProfile + driverSettingsPath))
                                {
                                    if (null == regKeyB) return;
                                    buffer = (byte[])regKeyB.GetValue(PrinterName);
                                    regKeyB.Close();
                                }
                            }
                            //AutoDesk Data knownDataLength = 1712, offsets = 1168 and 1172
                            if (null != buffer && (knownDataLength == buffer.Length || knownDataLengthWin7 == buffer.Length))
                            {
                                // A 1712-byte buffer uses offsets 1168 and 1172 and a 1680-byte
                                // buffer uses 1136 and 1140; the two old bytes are saved and both
                                // are set to 0, and the result is written to the current user even
                                // when read from the default profile.
                                var openOffset = knownDataLength == buffer.Length ? openInViewerOffset : openInViewerOffsetWin7;
                                var promptOffset = knownDataLength == buffer.Length ? promptForFileNameOffset : promptForFileNameOffsetWin7;

                                _oldOpenInViewer = buffer[openOffset];
                                _oldPromptForFileName = buffer[promptOffset];

                                buffer[openOffset] = 0x00;
                                buffer[promptOffset] = 0x00;

                                regKey.SetValue(PrinterName, buffer);
                            }


                            // The key's default value is the selected folder index;
                            // Convert.ToInt32 accepts both the string "1" written by Initialize
                            // and the integer written below, and a missing value gives 0.
                            int index = Convert.ToInt32(key.GetValue(null));
                            _oldOutputFolderIndex = index;
                            //by default, val = 1
                            if (0x02 > index)
                            {
                                // Indexes below 2 get a new numbered entry for the temp folder:
                                // with a default value and entry "1" present, ValueCount is 2, so
                                // entry "3" is added and selected.
                                _newOutputFolderIndex = key.ValueCount + 1;
                                index = _newOutputFolderIndex;
                                key.SetValue(_newOutputFolderIndex.ToString(), PostponedCheckinFolder);
                                key.SetValue(null, _newOutputFolderIndex);
                            }
                            // With an index of 2 or more, the folder already registered at that
                            // index replaces the temp folder; either way the folder is then
                            // created if missing.
                            PostponedCheckinFolder = key.GetValue(index.ToString()).ToString();

                            //1) Need to create target output folder, because pdf-writer 
                            //doesn't create it by itself
                            //2) Adobe sometimes choose default "My Documents" folder
                            //instead of chosen one
                            if (!Directory.Exists(PostponedCheckinFolder))
                                Directory.CreateDirectory(PostponedCheckinFolder);
                        }
                        catch
                        {
                        }
                        finally
                        {
                            if (null != key) key.Close();
                        }

                    }
                }
                finally
                {
                    if (null != regKey) regKey.Close();
                }

            }
        }

        /// <summary>
        /// Removes printed files and the temporary folder, runs base.Cleanup, then restores the
        /// binary settings bytes and the selected output folder.
        /// </summary>
        protected override void Cleanup()
        {
            using (new ZalteRenPresentation.ScopesLogger())
            {
                try
                {
                    // Directory.Delete without the recursive flag fails on a non-empty folder; the
                    // catch only logs it.
                    foreach (var key in ViewsToPrint.Keys)
                        if (File.Exists(key))
                            File.Delete(key);
                    if (Directory.Exists(_temporaryPublishFolder))
                        Directory.Delete(_temporaryPublishFolder);
                }
                catch
                {
                    Dms.Provider.WriteDebug("Failed to cleanup temporary folder used for publishing: " + _temporaryPublishFolder);
                }

                base.Cleanup();

                // Restoration is skipped when either registry key is missing.
                var regKey = Registry.CurrentUser.OpenSubKey(driverSettingsPath, true);
                if (null == regKey) return;
                var dclPath = Registry.CurrentUser.OpenSubKey(distillerPath + _adobeVersion + "\\" + outputFolderName, true);
                if (null == dclPath)
                {
                    regKey.Close();
                    return;
                }
                try
                {
                    // Restores the two bytes only for the same two buffer lengths Preprocess
                    // recognises; another length is left unchanged.
                    var buffer = (byte[])regKey.GetValue(PrinterName);
                    //Autodesk data
                    if (null != buffer && (knownDataLength == buffer.Length || knownDataLengthWin7 == buffer.Length))
                    {

                        var openOffset = knownDataLength == buffer.Length ? openInViewerOffset : openInViewerOffsetWin7;
                        var promptOffset = knownDataLength == buffer.Length ? promptForFileNameOffset : promptForFileNameOffsetWin7;

                        buffer[openOffset] = (byte)_oldOpenInViewer;
                        buffer[promptOffset] = (byte)_oldPromptForFileName;
                        regKey.SetValue(PrinterName, buffer);

                    }

                    // Writes back the saved index, which is 0 if Preprocess never read it.
                    dclPath.SetValue(null, _oldOutputFolderIndex);
                    if (0 < _newOutputFolderIndex)
                    {
                        // Only an entry that Preprocess added is deleted, along with its folder's
                        // top-level files and then the folder itself.
                        dclPath.DeleteValue(_newOutputFolderIndex.ToString());
                        if (Directory.Exists(PostponedCheckinFolder))
                        {
                            var dir = new DirectoryInfo(PostponedCheckinFolder);
                            foreach (var file in dir.GetFiles())
                            {
                                if (file.Exists)
                                    file.Delete();
                            }
                            Directory.Delete(PostponedCheckinFolder);
                        }
                    }
                }
                catch
                {
                }
                finally
                {
                    regKey.Close();
                    dclPath.Close();
                }

            }


        }
    }
}
