/*
 * Finds the report-writer printer. Each printer name listed under the vendor's per-user registry
 * key is checked against the machine printer entries. Dialog handling comes from
 * NovaPdfLocationHook.
 */
using System.Drawing.Printing;
using Microsoft.Win32;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class NovaPdfReportWriterLocationHook : NovaPdfLocationHook
    {
        public NovaPdfReportWriterLocationHook () : base(PrinterName)
        {
        }

        /// <summary>
        /// Returns the first listed printer whose driverName matches the version 6 driver text,
        /// with its inner spaces exactly as written and ignoring case. It returns an empty string
        /// if the vendor key or a match is missing.
        /// </summary>
        public new static string PrinterName
        {
            get
            {
                string name = "";
                RegistryKey printers = Registry.CurrentUser.OpenSubKey(@"Software\Softland\novaPDF\Printers");

                if (null == printers)
                    return name;

                foreach (string printerKey in printers.GetSubKeyNames())
                {
                    RegistryKey subKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers\" + printerKey + @"\DsSpooler");
                    if (null != subKey)
                    {
                        object val = subKey.GetValue("driverName");
                        if (null != val)
                        {
                            if (@"novaPDF   6 Printer Driver".ToLower() == val.ToString().ToLower())
                            {
                                name = (string) subKey.GetValue("printerName");
                                // Closed here because the break skips the Close call after this
                                // block.
                                subKey.Close();
                                break;
                            }
                        }
                        subKey.Close();
                    }
                }
                printers.Close();
                return name;
            }
        }
    }
}
