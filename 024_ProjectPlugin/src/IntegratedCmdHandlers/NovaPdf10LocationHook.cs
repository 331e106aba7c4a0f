/*
 * Makes the version 9 dialog hook work for version 10: it reads the printer name for version "10"
 * and points the profile settings registry path at the version 10 key.
 */
using Microsoft.Win32;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class NovaPdf10LocationHook : NovaPdf9LocationHook
    {
        public NovaPdf10LocationHook() : base(PrinterName)
        {
            _driverSettingsPath = @"Software\Softland\novaPDF 10\nPdf10_Softland\novaPDF 10";
        }
        protected NovaPdf10LocationHook(string printerName) : base(printerName)
        {
        }

        public new static string PrinterName
        {
            get
            {
                return GetPrinterName("10");
            }
        }
    }
}
