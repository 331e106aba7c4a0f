// Example host of the CAD plug-in ODMAManagedArx (111/029): does the CAD host's part. It opens a drawing, loads the
// plug-in, starts it (its IExtensionApplication), runs one of its commands (default sfm: the Session File Manager
// palette) and unloads it. Run with LD_LIBRARY_PATH=build/native (the DMS client's ODMA library stand-in) and
// DMS_DATASOURCE set (DMS integration on). Arguments: [command] [drawing].
using System;
using System.Linq;
using System.Reflection;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AutoCADHost
{
    static class Program
    {
        [STAThread]
        static int Main(string[] args)
        {
            string command = args.Length > 0 ? args[0] : "sfm";
            string drawing = args.Length > 1 ? args[1] : "Drawing1.dwg";
            AcCoreApp.DocumentManager.Add(new Document(drawing));

            Assembly plugin = Assembly.Load("ODMAManagedArx");
            Type[] types;
            try { types = plugin.GetTypes(); }
            catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); } // no WPF here
            var apps = types.Where(t => IsApplication(t))
                .Select(t => (IExtensionApplication)Activator.CreateInstance(t, true)).ToList();
            foreach (var app in apps) app.Initialize();
            Console.WriteLine("loaded " + plugin.GetName().Name + ", started " + apps.Count + " application(s)");

            MethodInfo method = types.SelectMany(t => Members(() => t.GetMethods(BindingFlags.Public | BindingFlags.Static)))
                .FirstOrDefault(m => Members(() => m.GetCustomAttributes<CommandMethodAttribute>().ToArray())
                    .Any(a => string.Equals(a.GlobalName, command, StringComparison.OrdinalIgnoreCase)));
            if (method == null)
            {
                Console.Error.WriteLine("unknown command " + command);
                return 1;
            }
            method.Invoke(null, null);
            Console.WriteLine("ran " + command);

            var palettes = types.SelectMany(t => Members(() => t.GetFields(BindingFlags.Public | BindingFlags.Static)))
                .Where(f => f.FieldType == typeof(PaletteSet)).Select(f => (PaletteSet)f.GetValue(null)).Where(p => p != null);
            foreach (PaletteSet palette in palettes)
                Console.WriteLine("palette " + palette.Name + (palette.Visible ? " shown" : " hidden") + ": " +
                                  string.Join(", ", palette.Palettes.Select(p => p.Value.GetType().Name)));

            foreach (var app in apps) app.Terminate();
            return 0;
        }

        // Mono has no WPF: the plug-in's WPF hooks cannot load here, the host passes over them.
        static bool IsApplication(Type t)
        {
            try { return t.GetInterfaces().Contains(typeof(IExtensionApplication)) && !t.IsAbstract; }
            catch (Exception e) when (e is TypeLoadException || e is System.IO.FileNotFoundException) { return false; }
        }

        static T[] Members<T>(Func<T[]> get)
        {
            try { return get(); }
            catch (Exception e) when (e is TypeLoadException || e is System.IO.FileNotFoundException) { return new T[0]; }
        }
    }
}
