using Microsoft.Win32;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Output hook of the PDF-XChange printer: found, as the other PDF printers, by its driver name in the spooler's
    /// registry; it writes where its own settings say, so the hook drives no dialog (the base class collects the
    /// printed files).
    /// </summary>
    internal class PdfXChangeHook : PrintOutputHookBase
    {
        public override string OutputDocExt => ".pdf";

        public PdfXChangeHook() : base(PrinterName)
        {
            NeedsUnlockedFile = false;
        }

        public static string PrinterName
        {
            get
            {
                using (RegistryKey printers = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows NT\CurrentVersion\Print\Printers"))
                {
                    if (printers == null)
                        return "";
                    foreach (string printerName in printers.GetSubKeyNames())
                    {
                        using (RegistryKey key = printers.OpenSubKey(printerName + @"\DsSpooler"))
                        {
                            var driver = key?.GetValue("driverName") as string;
                            if (driver != null && driver.StartsWith("PDF-XChange", System.StringComparison.OrdinalIgnoreCase))
                                return (string)key.GetValue("printerName");
                        }
                    }
                }
                return "";
            }
        }
    }
}
