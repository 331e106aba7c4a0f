/*
 * Keeps a fixed map from printer name to output-hook type, built once by the static constructor
 * from eight hook classes. Callers check support by name, list the installed printers that are
 * supported, and get a new hook instance from each GetHook call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using DmsApi.Interfaces;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public static class PrinterRegistry
    {
        private static readonly Dictionary<string, System.Type> _printerNameToHookType;

        /// <summary>
        /// Reads the type's static PrinterName through reflection. Empty names and names already in
        /// the map are skipped before Initialize runs, so the first type registered for a name
        /// wins. A static parameterless Initialize, if the type has one, runs before the type is
        /// added.
        /// </summary>
        private static bool AddPrinterHook<T>() where T : PrintOutputHookBase
        {
            var name = typeof(T).GetProperty("PrinterName").GetValue(null) as string;
            if (string.IsNullOrEmpty(name)) return false;
            if (_printerNameToHookType.ContainsKey(name)) return false;

            var m = typeof(T).GetMethod("Initialize");
            if (null != m) m.Invoke(null, new object[] { });

            _printerNameToHookType.Add(name, typeof(T));
            ((ILogger)Dms.Provider).WriteWarning("Supported printer found:" + name);
            return true;
        }

        static PrinterRegistry()
        {
            _printerNameToHookType = new Dictionary<string, Type>();
            AddPrinterHook<AdobePdfLocationHook>();
            AddPrinterHook<NovaPdfLocationHook>();
            AddPrinterHook<NovaPdfReportWriterLocationHook>();
            AddPrinterHook<BluebeamPdfLocationHook>();
            AddPrinterHook<NovaPdf8LocationHook>();
            AddPrinterHook<NovaPdf9LocationHook>();
            AddPrinterHook<PdfXChangeHook>();
            AddPrinterHook<FoxitPdfLocationHook>();
        }

        public static bool IsSupported(string printer)
        {
            return _printerNameToHookType.ContainsKey(printer);
        }

        /// <summary>
        /// Checks only that the type is in the map, not the system's printer list.
        /// </summary>
        public static bool IsInstalled(Type printerType)
        {
            return _printerNameToHookType.ContainsValue(printerType);
        }

        public static PrintOutputHookBase GetHook(string printer)
        {
            // Returns null for an unknown name or for a hook type without a public parameterless
            // constructor.
            if (!_printerNameToHookType.TryGetValue(printer, out var type)) return null;
            var ctor = type.GetConstructor(System.Type.EmptyTypes);
            if (null == ctor) return null;
            return ctor.Invoke(new object[] { }) as PrintOutputHookBase;
        }

        public static List<string> GetSupportedPrinters()
        {
            // Keeps the order of the installed printers, filtered to registered names, matched
            // case-sensitively by the default dictionary comparer.
            return System.Drawing.Printing.PrinterSettings
                .InstalledPrinters.Cast<string>().Where(p => _printerNameToHookType.ContainsKey(p))
                .ToList();
        }
    }
}
