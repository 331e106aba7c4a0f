// Example host of the CAD plug-in ODMAManagedArx (111/029) and, on the host's Civil flavour, of the Civil plug-in
// CivilDataShortcut (089): does the CAD host's part. It builds its ribbon with the DMS tab of the loaded DMS menu,
// opens the drawings it is given as the host with the DMS integration opens them (a DMS document by its ODMA id,
// checked out through the DMS client's ODMA library, which hands it to the session file manager), loads the
// plug-ins, starts them (IExtensionApplication), runs one command (default sfm, the session file manager palette)
// or clicks one of the ribbon's buttons (by id) and runs the commands it sends, prints the ribbon's panels and the
// palettes, closes the drawings (checked back in) and unloads the plug-ins. Run with LD_LIBRARY_PATH=build/native
// (the DMS client's library stand-ins) and DMS_DATASOURCE set (DMS on).
// Arguments: [--civil] [command or ribbon button id] [drawing or ODMA id ...].
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Ribbon;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using Autodesk.Windows;
using SessionFileMgr;
using AcCoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application;

namespace AutoCADHost
{
    static class Program
    {
        [StructLayout(LayoutKind.Sequential)]
        struct AADOC_ITEM
        {
            public int lProjectId;
            public int lDocumentId;
        }

        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_documentOpenW")]
        static extern int DocumentOpen(string odmaId, StringBuilder path, int size, int silent, ref int openMode, int type);
        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_currentDocumentSetIDW")]
        static extern void CurrentDocumentSetID(IntPtr docId, string path);
        [DllImport("idodmacl", CharSet = CharSet.Unicode, EntryPoint = "odmaClient_GetOdmaIdByLocalPath")]
        static extern bool GetOdmaIdByLocalPath(string path, StringBuilder odmaId);
        [DllImport("idodmacl", EntryPoint = "odmaClient_documentClose")]
        static extern uint DocumentClose(IntPtr docId);
        [DllImport("dmscli", EntryPoint = "aaApi_GetDocumentGUIDsByIds")]
        static extern bool GetDocumentGUIDsByIds(int count, AADOC_ITEM[] ids, [Out] Guid[] guids);

        [STAThread]
        static int Main(string[] args)
        {
            var arguments = args.ToList();
            bool civil = arguments.Remove("--civil");
            string command = arguments.Count > 0 ? arguments[0] : "sfm";
            var drawings = arguments.Skip(1).ToList();
            if (civil)
                AcCoreApp.SetSystemVariable("PRODUCT", "Civil 3D");

            // the host builds its ribbon from its menus, the DMS menu's tab among them
            RibbonServices.CreateRibbonPaletteSet().RibbonControl.Tabs.Add(new RibbonTab { Id = "DMS.DMS_SHORT", Name = "DMS_SHORT", Title = "DMS" });

            var plugins = new List<Assembly> { Assembly.Load("ODMAManagedArx") };
            if (civil)
                plugins.Add(Assembly.Load("CivilDataShortcut"));
            Type[] types = plugins.SelectMany(p => LoadableTypes(p)).ToArray();
            var apps = types.Where(t => IsApplication(t))
                .Select(t => (IExtensionApplication)Activator.CreateInstance(t, true)).ToList();
            foreach (var app in apps) app.Initialize();
            Console.WriteLine("loaded " + string.Join(", ", plugins.Select(p => p.GetName().Name)) + ", started " + apps.Count + " application(s)");
            AcCoreApp.RaiseIdle();

            var opened = drawings.Select(d => OpenDrawing(d)).Where(d => d != null).ToList();
            try
            {
                // a command, or a ribbon button that the user clicks (the commands it sends are run in turn)
                RibbonItem button = RibbonServices.RibbonPaletteSet.RibbonControl.Tabs.SelectMany(t => t.Panels)
                    .SelectMany(p => p.Source.Items).FirstOrDefault(i => i.Id == command);
                if (button != null)
                {
                    Document active = AcCoreApp.DocumentManager.MdiActiveDocument;
                    int sent = active == null ? 0 : active.CommandLine.Count;
                    ComponentManager.Execute(button);
                    Console.WriteLine("clicked " + command);
                    if (active != null)
                        foreach (string line in active.CommandLine.Skip(sent).ToList())
                            RunCommand(types, line.Trim());
                }
                else if (!RunCommand(types, command))
                {
                    Console.Error.WriteLine("unknown command " + command);
                    return 1;
                }
                if (civil && CivilDataShortcut.DataShortcutCommands.CurrentProject != null)
                    Console.WriteLine("data-shortcut project " + CivilDataShortcut.DataShortcutCommands.CurrentProject.Name + " in " +
                                      CivilDataShortcut.DataShortcutCommands.CurrentProject.Folder);

                foreach (RibbonTab tab in RibbonServices.RibbonPaletteSet.RibbonControl.Tabs)
                    foreach (RibbonPanel panel in tab.Panels)
                        Console.WriteLine("ribbon " + tab.Name + " / " + panel.Source.Title + (panel.IsEnabled ? "" : " (disabled)") + ": " +
                                          string.Join(", ", panel.Source.Items.Where(i => !string.IsNullOrEmpty(i.Text)).Select(i => i.Text.Trim())));
                var palettes = types.SelectMany(t => Members(() => t.GetFields(BindingFlags.Public | BindingFlags.Static)))
                    .Where(f => f.FieldType == typeof(PaletteSet)).Select(f => (PaletteSet)f.GetValue(null)).Where(p => p != null);
                foreach (PaletteSet palette in palettes)
                    Console.WriteLine("palette " + palette.Name + (palette.Visible ? " shown" : " hidden") + ": " +
                                      string.Join(", ", palette.Palettes.Select(p => p.Value.GetType().Name)));
                return 0;
            }
            finally
            {
                foreach (var doc in opened)
                    Console.WriteLine("closed " + doc.Name + (DocumentClose(doc.Window.Handle) == 0 ? "" : " (not checked in)"));
                foreach (var app in apps) app.Terminate();
            }
        }

        static bool RunCommand(Type[] types, string command)
        {
            MethodInfo method = types.SelectMany(t => Members(() => t.GetMethods(BindingFlags.Public | BindingFlags.Static)))
                .FirstOrDefault(m => Members(() => m.GetCustomAttributes<CommandMethodAttribute>().ToArray())
                    .Any(a => string.Equals(a.GlobalName, command, StringComparison.OrdinalIgnoreCase)));
            if (method == null)
                return false;
            method.Invoke(null, null);
            Console.WriteLine("ran " + command);
            return true;
        }

        // The host opens a drawing; a DMS document (an ODMA id) the DMS integration first fetches and checks out,
        // registers under the host's document handle and hands to the session file manager.
        static Document OpenDrawing(string drawing)
        {
            string local = drawing;
            if (drawing.StartsWith("::ODMA\\", StringComparison.Ordinal))
            {
                var path = new StringBuilder(1024);
                int mode = 0;
                if (DocumentOpen(drawing, path, path.Capacity, 16, ref mode, 0) != 0)
                {
                    Console.Error.WriteLine("cannot open " + drawing);
                    return null;
                }
                local = path.ToString();
            }
            Document doc = AcCoreApp.DocumentManager.Open(local, false);
            AcCoreApp.DocumentManager.MdiActiveDocument = doc;
            doc.Window.Handle = new IntPtr(0x1000 + AcCoreApp.DocumentManager.Count);
            CurrentDocumentSetID(doc.Window.Handle, local);

            var odmaId = new StringBuilder(255);
            var ids = new AADOC_ITEM[1];
            var guids = new Guid[1];
            int projectId;
            string folder = Path.GetFileName(Path.GetDirectoryName(local));
            if (GetOdmaIdByLocalPath(local, odmaId) && folder.StartsWith("d") && int.TryParse(folder.Substring(1), out projectId))
            {
                ids[0].lProjectId = projectId;
                ids[0].lDocumentId = int.Parse(odmaId.ToString().Substring(odmaId.ToString().LastIndexOf('\\') + 1));
                if (GetDocumentGUIDsByIds(1, ids, guids))
                {
                    var sfm = (ISessionFileMgr)SFMFactory.getSFMnet();
                    sfm.AddManagedDocument(ref guids[0], "ODMA", odmaId.ToString());
                    sfm.AddManagedDocument(ref guids[0], "ACAD", "0");
                    Console.WriteLine("opened " + local + " (" + odmaId + ", in the session file manager as " + sfm.GetDocumentFileName(ref guids[0]) + ")");
                    return doc;
                }
            }
            Console.WriteLine("opened " + local);
            return doc;
        }

        static Type[] LoadableTypes(Assembly plugin)
        {
            try { return plugin.GetTypes(); }
            catch (ReflectionTypeLoadException e) { return e.Types.Where(t => t != null).ToArray(); }
        }

        // Mono has no WPF: what still needs it cannot load here, the host passes over it.
        static bool IsApplication(Type t)
        {
            try { return t.GetInterfaces().Contains(typeof(IExtensionApplication)) && !t.IsAbstract; }
            catch (Exception e) when (e is TypeLoadException || e is FileNotFoundException) { return false; }
        }

        static T[] Members<T>(Func<T[]> get)
        {
            try { return get(); }
            catch (Exception e) when (e is TypeLoadException || e is FileNotFoundException) { return new T[0]; }
        }
    }
}
