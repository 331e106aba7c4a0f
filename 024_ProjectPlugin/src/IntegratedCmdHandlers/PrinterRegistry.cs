/*
 * Maps installed printer names to the hook type that can drive each one. The static constructor
 * runs every hook type's static PrinterName through reflection. It keeps only non-empty names that
 * are not already taken. GetHook then makes a fresh hook for a chosen printer.
 */
using System;
using System.Collections.Generic;
using System.Drawing.Printing;
using System.Linq;
using System.Reflection;
using DmsApi.Interfaces;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    internal static class PrinterRegistry
    {
        private static readonly Dictionary<String, Type> _printerNameToHookType;


        /// <summary>
        /// The first type to claim a name wins. If two hooks resolve to the same printer, the one
        /// registered earlier in the static constructor keeps it. A public static parameterless
        /// Initialize method, if the type has one, runs once before the type is registered.
        /// </summary>
        private static bool AddPrinterHook<T>() where T : PrintOutputHookBase
        {
            String name = (typeof(T).GetProperty("PrinterName").GetValue(null, null) as String);
            if (String.IsNullOrEmpty(name))
            {
                return false;
            }
            if (_printerNameToHookType.ContainsKey(name))
            {
                return false;
            }
            
            MethodInfo mth = typeof (T).GetMethod("Initialize");
            if (null != mth)
            {
                mth.Invoke(null, new object[0]);
            }

            _printerNameToHookType.Add(name, typeof(T));
            Dms.Provider.WriteWarning("Supported printer found:" + name);
            return true;
        }

        /// <summary>
        /// The order of registration decides which hook wins when printer names collide.
        /// </summary>
        static PrinterRegistry()
        {
            _printerNameToHookType = new Dictionary<string, Type>();

            AddPrinterHook<AdobePdfLocationHook>();
            AddPrinterHook<NovaPdfLocationHook>();
            AddPrinterHook<NovaPdfReportWriterLocationHook>();
            AddPrinterHook<BluebeamPdfLocationHook>();
            AddPrinterHook<NovaPdf8LocationHook>();
            AddPrinterHook<NovaPdf9LocationHook>();
            AddPrinterHook<NovaPdf10LocationHook>();
            AddPrinterHook<NovaPdf11LocationHook>();
            AddPrinterHook<PdfXChangeHook>();
            AddPrinterHook<FoxitPdfLocationHook>();
            AddPrinterHook<RevitNativeExportPdfLocationHook>();
        }

        public static Boolean IsSupported(String printer)
        {
            return _printerNameToHookType.ContainsKey(printer);
        }

        public static Boolean IsInstalled(Type printerType)
        {
            return _printerNameToHookType.ContainsValue(printerType);
        }

        /// <summary>
        /// Creates a new instance on every call through the public parameterless constructor.
        /// Returns null for an unregistered printer or a type with no such constructor.
        /// </summary>
        public static PrintOutputHookBase GetHook(String printer)
        {
            Type hookType;
            if (!_printerNameToHookType.TryGetValue(printer, out hookType))
                return null;

            var hook = hookType.GetConstructor(Type.EmptyTypes);

            return hook == null ? null : (hook.Invoke(new object[] { }) as PrintOutputHookBase);
        }

        /// <summary>
        /// Keeps only the installed printers that have a registered hook, in the order the system
        /// lists them.
        /// </summary>
        public static List<String> GetSupportedPrinters()
        {
            return PrinterSettings.InstalledPrinters.Cast<string>().Where(p => _printerNameToHookType.ContainsKey(p)).ToList();
        }
    }
}
