/*
 * Redirects the Bluebeam PDF printer's output into a fresh temporary folder for one print job. The
 * static PrinterName getter, run by the constructor, checks the printer's driver and records which
 * versioned Bluebeam settings path exists. Preprocess then saves the current user's values under
 * that path and overwrites them so output goes to the temporary folder. Cleanup restores the saved
 * values and deletes the printed files and the folder, so it must follow Preprocess on the same
 * instance.
 */
using System;
using System.IO;
using Microsoft.Win32;
using PwdiProjectPresentation;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class BluebeamPdfLocationHook : PrintOutputHookBase
    {
        /// <summary>
        /// Evaluating PrinterName here is what sets driverSetingsPath, which Preprocess and Cleanup
        /// use as the HKCU key path.
        /// </summary>
        public BluebeamPdfLocationHook()
            : base(PrinterName)
        {
        }
        
        /// <summary>
        /// Version names are tried in this order, and each existing key overwrites the path, so the
        /// last one wins: with 2016 and 2018 installed, the 2018 path is kept.
        /// </summary>
        private static readonly string[] supportedPrinters = new string[] { "2016", "2017", "2018" };
        const string driverSetingsPathTemplate = @"Software\Bluebeam Software\{0}\Brewery\v45\Printer Driver";
        /// <summary>
        /// Saved by Preprocess for Cleanup; null means the value was absent or not a string, and
        /// Cleanup then leaves the written setting in place.
        /// </summary>
        private string _oldPromptForFileName;
        private string _oldSaveAsFolder;
        private string _oldOpenInViewer;
        private string _oldProjectsFolder;
        private string _oldUseLastFolder;
        static private string driverSetingsPath;
        public static string PrinterName
        {
            get
            {
                string printerName = "";

                using (var dsSpooler = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\Bluebeam PDF\DsSpooler"))
                {
                if (null == dsSpooler)
                    return printerName;
                // The printer name is taken only when the spooler's driver name matches ignoring
                // case; otherwise the empty string is kept.
                if ("BluebeamPSDriver".ToLower() == dsSpooler.GetValue("driverName").ToString().ToLower())
                    printerName = (string)dsSpooler.GetValue("printerName");
                }
                foreach (string curerntDriver in supportedPrinters)
                {
                    string driverSetingsPath = String.Format(driverSetingsPathTemplate, curerntDriver);
                   using (var subKey = Registry.LocalMachine.OpenSubKey(driverSetingsPath))
                    {
                        if (null != subKey)
                        BluebeamPdfLocationHook.driverSetingsPath = driverSetingsPath;
                    }
                }
                // This is the static field, not the loop local; when no versioned settings key has
                // been found, the printer counts as unavailable.
                if (string.IsNullOrEmpty(driverSetingsPath))
                    printerName = "";
                return printerName;
            }
        }

        public override void Preprocess()
        {
            using (new ScopesLogger())
            {
                // cleare this list to avoid stale data and check
                ViewsToPrint.Clear();
                DriverProcessName = "Stapler";

                // The HKLM relative path is reused under HKCU, opened writable so this handle can
                // also take the new values.
                var subkey = Registry.CurrentUser.OpenSubKey(driverSetingsPath, true);
                if (null != subkey)
                {
                    _oldPromptForFileName = subkey.GetValue("PromptForFileName") as string;
                    _oldSaveAsFolder = subkey.GetValue("SaveAsFolder") as string;
                    _oldOpenInViewer = subkey.GetValue("OpenInViewer") as string;
                    _oldProjectsFolder = subkey.GetValue("ProjectsFolder") as string;
                    _oldUseLastFolder = subkey.GetValue("UseLastFolder") as string;
                }
                else
                {
                    subkey = Registry.CurrentUser.CreateSubKey(driverSetingsPath);
                }
                
                // A new GUID in "N" form gives a 32-hex-digit folder name that does not clash with
                // earlier jobs.
                PostponedCheckinFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                try
                {
                    if (!Directory.Exists(PostponedCheckinFolder))
                        Directory.CreateDirectory(PostponedCheckinFolder);
                }
                catch { }

                if (null!=subkey)
                {
                    // These fixed values point both save folders at the temporary folder; Cleanup
                    // puts the earlier values back.
                    subkey.SetValue("PromptForFileName", "0");
                    subkey.SetValue("SaveAsFolder", PostponedCheckinFolder);
                    subkey.SetValue("OpenInViewer", "0");
                    subkey.SetValue("ProjectsFolder", PostponedCheckinFolder);
                    subkey.SetValue("UseLastFolder", "2");

                    subkey.Close();
                }
            }
        }

        protected override void Cleanup()
        {
            using (new ScopesLogger())
            {
                using (var subkey = Registry.CurrentUser.OpenSubKey(driverSetingsPath, true))
                {
                    if (null!=subkey)
                    {
                        if (null != _oldPromptForFileName)
                            subkey.SetValue("PromptForFileName", _oldPromptForFileName);
                        if (null != _oldSaveAsFolder)
                            subkey.SetValue("SaveAsFolder", _oldSaveAsFolder);
                        if (null != _oldOpenInViewer)
                            subkey.SetValue("OpenInViewer", _oldOpenInViewer);
                        if (null != _oldProjectsFolder)
                            subkey.SetValue("ProjectsFolder", _oldProjectsFolder);
                        if (null != _oldUseLastFolder)
                            subkey.SetValue("UseLastFolder", _oldUseLastFolder);

                        subkey.Close();
                    }
                }

                try
                {
                    foreach (var viewfile in ViewsToPrint.Keys)
                        if (File.Exists(viewfile))
                            File.Delete(viewfile);

                    // Directory.Delete without recursion throws if anything remains in the folder;
                    // the empty catch swallows that and any file deletion failure, so base.Cleanup
                    // still runs.
                    if (Directory.Exists(PostponedCheckinFolder))
                        Directory.Delete(PostponedCheckinFolder);
                }
                catch { }

                base.Cleanup();
            }
        }
    }
}
