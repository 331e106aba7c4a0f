/*
 * Handles the save dialog of the version 8 PDF driver. It finds the printer through registry
 * entries for a given version, and ProcessWindow moves the dialog's output path into
 * DestinationFolderPath before it presses OK. The control ids are protected fields, not constants,
 * so the later version hooks can swap in their own ids. Those hooks then reuse this ProcessWindow.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.Win32;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class NovaPdf8LocationHook : NovaPdfLocationHook
    {
        /// <summary>
        /// Stays zero unless a subclass sets it; zero means ProcessWindow has no second control to
        /// read the file name from.
        /// </summary>
        protected int PdfReportWriter_Path_Combo;
        protected int PdfReportWriter_Path = 1109; 

        protected int PdfReportWriter_OK = 1069;
        protected int PdfReportWriter_OpenSheet = 1116;//IDC_OPENSHEET
        /// <summary>
        /// ProcessWindow acts only when every id in this list is present. The list holds copies of
        /// the id values taken when it was built, so a subclass that changes an id must rebuild it.
        /// </summary>
        protected List<int> _probeIds = new List<int>();

        /// <summary>
        /// Lets a subclass pass its own printer name. It leaves _probeIds as the empty list from
        /// the field initializer, so the subclass fills it.
        /// </summary>
        protected NovaPdf8LocationHook(string printerName) : base(printerName)
        {
        }

        /// <summary>
        /// PrinterName here is this class's static property, so the printer is looked up for
        /// version "8".
        /// </summary>
        public NovaPdf8LocationHook() : base(PrinterName)
        {
            _probeIds = new List<int>()
            {
                PdfReportWriter_Path, PdfReportWriter_OK, PdfReportWriter_OpenSheet
            };
        }

        /// <summary>
        /// Returns an empty string unless two things hold: the current user has the vendor key for
        /// this version, and the machine printer "novaPDF {version}" has a DsSpooler driverName
        /// equal to that same text, ignoring case. For "9", it checks HKCU
        /// Software\Softland\novaPDF 9 and then the HKLM printer key "novaPDF 9".
        /// </summary>
        protected static string GetPrinterName(string currentVersion)
        {
            string devKeyName = string.Format(@"Software\Softland\novaPDF {0}", currentVersion);
            using (RegistryKey basicKey = Registry.CurrentUser.OpenSubKey(devKeyName))
            {
                if (null == basicKey)
                    return "";

                string printerKey = string.Format(@"novaPDF {0}", currentVersion);
                String printerName = "";
                using (RegistryKey devKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\" + printerKey + @"\DsSpooler"))
                {
                    if (null != devKey && printerKey.Equals(devKey.GetValue("driverName").ToString(),
                                                            StringComparison.OrdinalIgnoreCase))
                    {
                        printerName = (string) devKey.GetValue("printerName");

                    }
                }

                return printerName;
            }
        }

        public static string PrinterName
        {
            get
            {
                return GetPrinterName("8");
            }
        }


        /// <summary>
        /// Checks every window it is given, and only a window with all the probe controls counts as
        /// the driver's save dialog.
        /// </summary>
        public override void ProcessWindow(IntPtr hWnd)
        {
            if (_probeIds.All(itm => Win32.GetDlgItem(hWnd, itm) != IntPtr.Zero))
            {
                //point at our own path.

                IntPtr ed = Win32.GetDlgItem(hWnd, PdfReportWriter_Path);
                
                StringBuilder sb = new StringBuilder(255);
                Win32.GetWindowText(ed, sb, sb.Capacity);

                // If the edit control is empty, the name is read from the combo control instead,
                // when one is set. `ed` then points at the combo, so the new path is written back
                // into the same control it came from.
                if (0 == sb.Length)
                {
                    if (0 != PdfReportWriter_Path_Combo)
                    {
                        ed = Win32.GetDlgItem(hWnd, PdfReportWriter_Path_Combo);
                        if (IntPtr.Zero != ed)
                            Win32.GetWindowText(ed, sb, sb.Capacity);
                    }

                    //we get empty instance for preview
                    if (0 == sb.Length) return;
                }

                // Sends message 0xF1 with wParam 0 to the open-sheet control. This happens after a
                // non-empty path has been found and before OK is pressed.
                Win32.SendMessage(
                    Win32.GetDlgItem(hWnd, PdfReportWriter_OpenSheet), 0xF1, new IntPtr(0), IntPtr.Zero);

                // Only the file name is kept. For example, "D:\out\Sheet1.pdf" with a
                // DestinationFolderPath of "T:\pub" becomes "T:\pub\Sheet1.pdf".
                String name = System.IO.Path.GetFileName(sb.ToString());
                String newPath = System.IO.Path.Combine(DestinationFolderPath, name);

                Win32.SetWindowText(ed, newPath);
                CurrentDocumentPath = newPath;

                // Deletes any earlier file at the target path so the driver writes a new one
                // there.
                if (System.IO.File.Exists(newPath))
                    System.IO.File.Delete(newPath);

                // Click OK to continue publishing process.
                Win32.SendMessage(hWnd, Win32.WM_COMMAND, new IntPtr(PdfReportWriter_OK), IntPtr.Zero);
            }
        }
    }
}
