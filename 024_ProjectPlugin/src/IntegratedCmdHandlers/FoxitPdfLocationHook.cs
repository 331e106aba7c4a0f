/*
 * Finds the Foxit PDF printer and, when its Save As dialog opens, swaps the proposed path so the
 * PDF is written into the destination folder with no user input. ProcessWindow handles each new
 * window: if the dialog's path box is already filled, it sets the name at once. Otherwise it
 * subclasses and hides the dialog and starts a timer whose ticks reach NewWndProc, which retries
 * SetFileName until it succeeds and then detaches. Preprocess and Cleanup create and remove a
 * temporary folder for each publish, around the base class's own steps.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows;
using DmsApi.Interfaces;
using Microsoft.Win32;
using ProjectPlugin.Utils;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class FoxitPdfLocationHook : PrintOutputHookBase
    {
        private const uint WmChar = 0x0102;
        string _temporaryPublishFolder;

        public override string OutputDocExt => ".pdf";

        public FoxitPdfLocationHook() : base(FoxitPdfLocationHook.PrinterName)
        {
            NeedsUnlockedFile = false;
        }

        /// <summary>
        /// Scans each printer under the local machine's spooler key and returns the name of the
        /// first one whose driver is the Foxit editor driver, compared case-insensitively. Returns
        /// an empty string when the Printers key or a match is missing; printers lacking a
        /// DsSpooler key or a driverName value are skipped.
        /// </summary>
        public static string PrinterName
        {
            get
            {
                string foxitDefaultPrinter = "";

                RegistryKey key1 = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers");
                if (key1 == null)
                    return foxitDefaultPrinter;

                string[] printersNames = key1.GetSubKeyNames();
                foreach (string printerName in printersNames)
                {
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\" + printerName + @"\DsSpooler"))
                    {
                        if (key == null)
                            continue;

                        object driverValue = key.GetValue("driverName");
                        if (driverValue == null)
                            continue;

                        if ("Foxit PDF Editor Printer Driver".ToLower() == driverValue.ToString().ToLower())
                        {
                            foxitDefaultPrinter = (string)key.GetValue("printerName");
                            break;
                        }
                    }
                }
                key1.Close();
                return foxitDefaultPrinter;
            }
        }

        public override IntPtr NewWndProc(IntPtr hWnd, uint msg, IntPtr wParam, IntPtr lParam)
        {
            if ((msg == Win32.WM_TIMER) && (wParam == TimerId))
            {
                // The base handler runs first and its result is returned unchanged; the hook
                // detaches only after SetFileName succeeds, so a false result leaves the timer
                // running for the next tick.
                IntPtr retVal = base.NewWndProc(hWnd, msg, wParam, lParam);

                if (SetFileName(hWnd))
                {
                    base.Detach(hWnd);
                }

                return retVal;
            }
            else
                return base.NewWndProc(hWnd, msg, wParam, lParam);
        }

        /// <summary>
        /// Returns false while the path box is missing or holds no file name yet, which keeps the
        /// caller retrying. Returns true once the dialog has been dismissed, by OK or, after a
        /// failed delete, by cancel.
        /// </summary>
        private bool SetFileName(IntPtr hWnd)
        {
            using (new ScopesLogger())
            {
                IntPtr pathCombo = GetPathCombo(hWnd);
                if (pathCombo == IntPtr.Zero)
                    return false;
                var destFile = Win32.GetWindowText(pathCombo, Win32.MaxPath);
                var fileName = Path.GetFileName(destFile);
                if (string.IsNullOrEmpty(destFile) || string.IsNullOrEmpty(fileName))
                    return false;

                Dms.Provider.WriteDebug("Default filename is:" + fileName);

                // Combine integrator folder with user's original chosen filename
                var myFile = Path.Combine(DestinationFolderPath, fileName);
                // Example: with destination C:\Out and proposed name "Sheet A1", the path becomes
                // C:\Out\Sheet A1.pdf; "Plan.PDF" keeps its extension because the check ignores
                // case, while "Plan.v2" becomes "Plan.v2.pdf".
                myFile = Path.GetFullPath(myFile);
                var extension = Path.GetExtension(myFile);
                if (extension == null || extension.ToLower() != ".pdf")
                    myFile += ".pdf";

                // This textbox always has ".pdf" extension specified - otherwise publish will stall
                Win32.SetWindowText(pathCombo, myFile);
                // The WM_CHAR message with character code 32 follows SetWindowText, so the combo
                // box gets keyboard input as well as the replaced text.
                Win32.SendMessage(pathCombo, WmChar, new IntPtr(32), IntPtr.Zero);
                Dms.Provider.WriteDebug("Filename to setup is:" + myFile);

                CurrentDocumentPath = myFile;
                
                // If the file already exists, we need to move it to avoid a prompt
                if (File.Exists(myFile))
                {
                    Dms.Provider.WriteDebug("Deleting existing file:" + myFile);
                    try
                    {
                        File.Delete(myFile);
                    }
                    catch (IOException)
                    {
                        Dms.Provider.WriteDebug("Failed to delete:" + myFile);
                        // wParam 2 is the standard Win32 IDCANCEL command, which closes the dialog
                        // without saving; returning true still lets the caller detach.
                        Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(2), IntPtr.Zero);
                        Ump.Provider.MsgBox(String.Format(LocalizedStrings.AdobePdfLocationHook_SetFileName_Destination_document___0___is_locked, myFile), LocalizedStrings.PrintOutputHookBase_Postprocess_Publish_error, MessageBoxButton.OK, MessageBoxImage.Error);
                        return true;
                    }
                }

                // Posted rather than sent, so the IDOK command is handled only after this method
                // and the current message have returned.
                Win32.PostMessage(hWnd, Win32.WM_COMMAND, new IntPtr(1), IntPtr.Zero);
                return true;
            }
        }

        public override void ProcessWindow(IntPtr hWnd)
        {
            if (base.IsAttached)
                return;
            if (!Win32.IsDialog(hWnd))
                return;
            IntPtr pathCombo = GetPathCombo(hWnd);
            if (pathCombo == IntPtr.Zero)
                return;
            // An empty path box means the dialog has not filled in its default name yet, so a
            // one-second timer polls it while it is subclassed and transparent.
            if (Win32.GetWindowText(pathCombo, Win32.MaxPath) == "")
            {
                base.Attach(hWnd);
                Win32.MakeTransparent(hWnd);

                // Foxit always displays filename in combo box after a timeout. We need to change it.
                Win32.SetTimer(hWnd, TimerId, 1000u, null);
            }
            else
            {
                SetFileName(hWnd);
            }
        }

        /// <summary>
        /// Takes the first DUIViewWndClassName child of the dialog and the first ComboBox inside
        /// it; returns IntPtr.Zero when either is missing, and each caller treats that as not
        /// ready.
        /// </summary>
        private IntPtr GetPathCombo(IntPtr hWnd)
        {
            var dui = Win32.GetChildWindows(hWnd).Where(wnd => Win32.GetClassName(wnd) == "DUIViewWndClassName").ToList();
            if (!dui.Any())
                return IntPtr.Zero;
            var combo = Win32.GetChildWindows(dui.First()).Where(wnd => Win32.GetClassName(wnd) == "ComboBox").ToList();
            if (!combo.Any())
                return IntPtr.Zero;
            return combo.First();
        }

        public override void Preprocess()
        {
            using (new ScopesLogger())
            {
                _temporaryPublishFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                // The temporary folder is set up before base.Preprocess runs; a failure to create
                // it is ignored and the path is kept.
                PostponedCheckinFolder = _temporaryPublishFolder;

                try
                {

                    if (!Directory.Exists(PostponedCheckinFolder))
                    {
                        Directory.CreateDirectory(PostponedCheckinFolder);
                    }
                }
                catch
                {
                    //mimic desktop publish and try to publish in same folder as a last resort
                }

                base.Preprocess();
            }
        }


        /// <summary>
        /// Files listed in ViewsToPrint are deleted before the folder, because Directory.Delete is
        /// not recursive here and throws on a non-empty folder; any failure is swallowed and
        /// base.Cleanup still runs.
        /// </summary>
        protected override void Cleanup()
        {
            using (new ScopesLogger())
            {
                try
                {
                    foreach (var file in ViewsToPrint.Keys)
                    {
                        if (File.Exists(file))
                        {
                            File.Delete(file);
                        }
                    }

                    if (Directory.Exists(PostponedCheckinFolder))
                    {
                        Directory.Delete(PostponedCheckinFolder);
                    }
                }
                catch
                {
                    //mimic desktop publish by leaving temporary files for further cleanup
                }

                base.Cleanup();
            }
        }
    }
}
