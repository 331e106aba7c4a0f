/*
 * Handles the PDF printer whose machine driver is the version 7 desktop driver. It finds that
 * printer, redirects its save dialog into DestinationFolderPath, and sets up and removes a
 * temporary folder around a publish run. The version 8 and later hooks derive from it but use
 * their own dialog ids and ProcessWindow. The report-writer hook reuses this class's dialog
 * handling.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Text;
using Microsoft.Win32;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class NovaPdfLocationHook : PrintOutputHookBase
    {
        private string _temporaryPublishFolder;

        public NovaPdfLocationHook(string printerName) : base(printerName)
        {
        }

        public NovaPdfLocationHook() : base(PrinterName)
        {
        }

        /// <summary>
        /// Looks through every printer under HKLM Print\Printers and returns the first one whose
        /// DsSpooler driverName matches the version 7 driver name, ignoring case. It returns an
        /// empty string if there is none.
        /// </summary>
        public static string PrinterName
        {
            get
            {
                String name = "";
                RegistryKey printers = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers");
                if (null == printers)
                    return name;
                foreach (string printerKey in printers.GetSubKeyNames())
                {
                    using (RegistryKey subKey = Registry.LocalMachine.OpenSubKey(
                        @"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\" + printerKey + @"\DsSpooler"))
                    {
                        if (null == subKey) continue;
                        object val = subKey.GetValue("driverName");
                        if (null == val) continue;
                        
                        if (@"novaPDF Pro Desktop 7 Printer Driver".ToLower() == val.ToString().ToLower())
                        {
                            name = (string)subKey.GetValue("printerName");
                            break;
                        }
                    }
                }
                printers.Close();
                return name;
            }
        }

        /// <summary>
        /// These ids are private. The version 8 and later hooks override ProcessWindow and never
        /// use them.
        /// </summary>
        private const int PdfReportWriter_Path = 1574; //editcontrol: IDC_PATH_EDIT

        private const int PdfReportWriter_OK = 1437;

        private const int PdfReportWriter_OpenSheet = 1671;//IDC_OPENSHEET

        readonly List<int> _probeIds = new List<int>()
        {
            PdfReportWriter_Path, PdfReportWriter_OK, PdfReportWriter_OpenSheet
        };


        public override string OutputDocExt
        {
            get { return ".pdf"; }
        }

        /// <summary>
        /// Unlike the version 8 handling, the check-box message is sent before the path is read,
        /// and there is no combo fallback.
        /// </summary>
        public override void ProcessWindow(IntPtr hWnd)
        {

            if (_probeIds.All(itm => Win32.GetDlgItem(hWnd, itm) != IntPtr.Zero))
            {
                //point at our own path.

                IntPtr ed = Win32.GetDlgItem(hWnd, PdfReportWriter_Path);

                Win32.SendMessage(
                    Win32.GetDlgItem(hWnd, PdfReportWriter_OpenSheet), 0xF1, new IntPtr(0), IntPtr.Zero);

                StringBuilder sb = new StringBuilder(255);
                Win32.GetWindowText(ed, sb, sb.Capacity);
                if (0 == sb.Length) return;//стандартную печать почему-то

                String name = Path.GetFileName(sb.ToString());
                String newPath = Path.Combine(DestinationFolderPath, name);

                Win32.SetWindowText(ed, newPath);
                CurrentDocumentPath = newPath;

                if (File.Exists(newPath))
                    File.Delete(newPath);

                // Click OK to continue publishing process.
                Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(PdfReportWriter_OK), IntPtr.Zero);
            }
        }

        /// <summary>
        /// Creates a uniquely named folder under the user temp path. The "N" format gives 32 hex
        /// digits without hyphens. The folder becomes PostponedCheckinFolder, and a failure to
        /// create it is ignored.
        /// </summary>
        public override void Preprocess()
        {
            using (new PwdiProjectPresentation.ScopesLogger())
            {
                var tempFolderName = Guid.NewGuid().ToString("N");
                var tempPath = Path.GetTempPath();
                tempPath = Path.Combine(tempPath, tempFolderName);

                _temporaryPublishFolder = tempPath;
                PostponedCheckinFolder = _temporaryPublishFolder;

                try
                {
                    if (!Directory.Exists(PostponedCheckinFolder)) Directory.CreateDirectory(PostponedCheckinFolder);
                }
                catch
                {
                }
                base.Preprocess();
            }
        }

        /// <summary>
        /// Has to run before base.Cleanup, because base.Cleanup empties ViewsToPrint and that would
        /// leave no file list to delete. An exception stops the remaining deletes, but base.Cleanup
        /// still runs. Directory.Delete does not delete recursively, so a folder that still has
        /// files in it is left in place.
        /// </summary>
        protected override void Cleanup()
        {
            using (new PwdiProjectPresentation.ScopesLogger())
            {
                try
                {
                    foreach (string s in ViewsToPrint.Keys)
                    {
                        if (File.Exists(s)) File.Delete(s);
                    }


                    if (Directory.Exists(PostponedCheckinFolder)) Directory.Delete(PostponedCheckinFolder);
                }
                catch
                {
                }
                base.Cleanup();
            }
            
        }

    }
}
