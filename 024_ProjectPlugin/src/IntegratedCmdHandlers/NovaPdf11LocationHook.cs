/*
 * Works like the version 10 hook, but uses the version "11" printer name and registry path; the
 * path set in this constructor replaces the one the base constructors set.
 */
using Microsoft.Win32;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal class NovaPdf11LocationHook : NovaPdf10LocationHook
    {
        public NovaPdf11LocationHook() : base(PrinterName)
        {
            _driverSettingsPath = @"Software\Softland\novaPDF 11\nPdf_Softland\novaPDF 11";
        }

        public new static string PrinterName
        {
            get
            {
                return GetPrinterName("11");
            }
        }
    }
}
