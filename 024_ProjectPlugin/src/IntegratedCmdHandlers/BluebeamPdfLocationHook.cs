/*
 * Sends Bluebeam PDF output to a new temporary folder by rewriting the driver's per-user registry
 * settings for one publish and then restoring them. The static PrinterName getter checks that the
 * printer is installed and also fills the shared static driverSetingsPath. It therefore has to run
 * before Preprocess or Cleanup open that path, and the constructor makes sure of this. Preprocess
 * saves the old values and writes new ones; Cleanup writes back the saved values, removes the
 * printed files and the folder, and then calls the base cleanup.
 */
using System;
using System.IO;
using DmsApi.Interfaces;
using Microsoft.Win32;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class BluebeamPdfLocationHook : PrintOutputHookBase
    {
        /// <summary>
        /// Version folder names tried under the registry template; when several exist, the last one
        /// in this array wins, because the probe loop never breaks.
        /// </summary>
        static readonly string[] supportedPrinters = {"2016", "2017", "2018", "2019", "20", "21"};
        /// <summary>
        /// Captured from the user's driver key in Preprocess; each stays null when the key or value
        /// is missing or not a string, and Cleanup restores only the non-null ones.
        /// </summary>
        private string _oldPromptForFileName;
        private string _oldSaveAsFolder;
        private string _oldOpenInViewer;
        private string _oldProjectsFolder;
        private string _oldUseLastFolder;
        /// <summary>
        /// Static and shared by every instance; only the PrinterName getter sets it, and Preprocess
        /// and Cleanup read it.
        /// </summary>
        private static string driverSetingsPath;
        private const string driverSetingsPathTemplate = @"Software\Bluebeam Software\{0}\Brewery\v45\Printer Driver";

        public override string OutputDocExt => ".pdf";

        public BluebeamPdfLocationHook() : base(PrinterName)
        {
        }

        public static string PrinterName
        {
            get
            {
                string bleubeamDefaultPrinter = string.Empty;

                using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\Bluebeam PDF\DsSpooler"))
                {
                    if (key == null)
                        return bleubeamDefaultPrinter;

                    if ("BluebeamPSDriver".ToLower() == key.GetValue("driverName").ToString().ToLower())
                    {
                        bleubeamDefaultPrinter = (string) key.GetValue("printerName");
                    }
                }

                // Example: if both the "2019" and "21" keys exist under HKEY_LOCAL_MACHINE,
                // driverSetingsPath ends up as the "21" path.
                foreach(var s in supportedPrinters)
                {
                    string tmp = String.Format(driverSetingsPathTemplate, s);
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(tmp))
                    {
                        if (key != null)
                            driverSetingsPath = tmp;
                    }
                }

                // With no matching version key, the printer counts as absent even when the spooler
                // entry gave its name.
                if (String.IsNullOrEmpty(driverSetingsPath))
                    bleubeamDefaultPrinter = string.Empty;
                
                return bleubeamDefaultPrinter;
            }
        }

        public override void Preprocess()
        {
            using (new ScopesLogger())
            {
                ViewsToPrint.Clear();

                //this is process for which we are waiting in the base implementation
                DriverProcessName = "Stapler";

                // Opened writable under HKEY_CURRENT_USER, though the version probe looked under
                // HKEY_LOCAL_MACHINE; a missing user key is created so the settings below can
                // still be written.
                RegistryKey key = Registry.CurrentUser.OpenSubKey(driverSetingsPath, true);
                if (key != null)
                {
                    _oldPromptForFileName = key.GetValue("PromptForFileName") as string;
                    _oldSaveAsFolder = key.GetValue("SaveAsFolder") as string;
                    _oldOpenInViewer = key.GetValue("OpenInViewer") as string;
                    _oldProjectsFolder = key.GetValue("ProjectsFolder") as string;
                    _oldUseLastFolder = key.GetValue("UseLastFolder") as string;
                }
                else
                {
                    key = Registry.CurrentUser.CreateSubKey(driverSetingsPath);
                }

                
                // A GUID in "N" format is 32 hex digits with no hyphens, so each publish gets its
                // own folder name.
                PostponedCheckinFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

                try
                {
                    if (!Directory.Exists(PostponedCheckinFolder))
                    {
                        Directory.CreateDirectory(PostponedCheckinFolder);
                    }
                }
                catch
                {
                    //mimic desctop publish and try to publish in same folder as a last resort
                }

                // Turns off the file-name prompt and the viewer, and points both folder settings
                // at the temporary folder so the output lands there with no user input.
                if (key != null)
                {
                        key.SetValue("PromptForFileName", "0");
                        key.SetValue("SaveAsFolder", PostponedCheckinFolder);
                        key.SetValue("OpenInViewer", "0");
                        key.SetValue("ProjectsFolder", PostponedCheckinFolder);
                        key.SetValue("UseLastFolder", "2");
                    key.Close();
                }
            }
        }

        /// <summary>
        /// Registry values are restored first, so the user's settings come back whatever happens to
        /// the file deletion below.
        /// </summary>
        protected override void Cleanup()
        {
            using (new ScopesLogger())
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey(driverSetingsPath, true))
                {
                    if (key != null)
                    {
                        if (_oldPromptForFileName != null)
                            key.SetValue("PromptForFileName", _oldPromptForFileName);
                        if (_oldSaveAsFolder != null)
                            key.SetValue("SaveAsFolder", _oldSaveAsFolder);
                        if (_oldOpenInViewer != null)
                            key.SetValue("OpenInViewer", _oldOpenInViewer);
                        if (_oldProjectsFolder != null)
                            key.SetValue("ProjectsFolder", _oldProjectsFolder);
                        if (_oldUseLastFolder != null)
                            key.SetValue("UseLastFolder", _oldUseLastFolder);
                    }
                }

                try
                {
                    foreach (var file in ViewsToPrint.Keys)
                    {
                        if (File.Exists(file))
                        {
                            File.Delete(file);
                        }
                    }

                    // Directory.Delete without the recursive flag throws while files remain; the
                    // catch then leaves the folder in place.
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
