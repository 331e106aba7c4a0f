// Plays the CAD host (Revit) for the add-in PWRevitIntegr: puts up its own application menu (New, Open, Save), reads
// the .addin manifest beside the add-in, creates its application class and calls OnStartup, raises the session's
// start, then runs what it is asked: the host's Open (which the add-in takes over), Save, the add-in's ribbon
// buttons, closes the model and shuts down. The host's own commands that are posted run as the host's work.
//   RevitHost.exe [folder of the add-in] [ODMA id of a model in the data source]
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.Revit.UI;
using Autodesk.Windows;
using UIFrameworkServices;

namespace RevitHost
{
    public static class Host
    {
        /// <summary>The session the host runs.</summary>
        public static UIApplication UIApp { get; private set; }
        public static UIControlledApplication CtrlApp { get; private set; }

        /// <summary>The host's application menu: its own commands, by id.</summary>
        static readonly string[] s_appMenu = { "ID_FILE_NEW_CHOOSE_TEMPLATE", "ID_REVIT_FILE_OPEN", "ID_REVIT_FILE_SAVE" };

        /// <summary>Loads the add-in named by the first manifest in the folder and starts it.</summary>
        public static IExternalApplication Start(string addinFolder)
        {
            // the host's UI is WPF, which registers the pack URI scheme that add-ins name their images with
            if (!UriParser.IsKnownScheme("pack"))
                UriParser.Register(new GenericUriParser(GenericUriParserOptions.GenericAuthority), "pack", -1);
            var app = new Autodesk.Revit.ApplicationServices.Application();
            UIApp = new UIApplication(app);
            CtrlApp = new UIControlledApplication(UIApp);
            ExternalCommandHelper.Run = id => RunExternalCommand(id);
            foreach (string id in s_appMenu)
                UIFramework.RevitApplicationMenu.AppMenuContent.Items.Add(new ApplicationMenuItem { Id = id, Text = id });

            string manifest = Directory.GetFiles(addinFolder, "*.addin").First();
            XElement addin = XDocument.Load(manifest).Root.Elements("AddIn").First(a => (string)a.Attribute("Type") == "Application");
            Assembly assembly = Assembly.LoadFrom(Path.Combine(addinFolder, (string)addin.Element("Assembly")));
            var application = (IExternalApplication)assembly.CreateInstance((string)addin.Element("FullClassName"));
            Result result = application.OnStartup(CtrlApp);
            Console.WriteLine("OnStartup: " + result);
            if (result != Result.Succeeded)
                return null;
            UIApp.LoadedApplications.Add(application);
            app.RaiseApplicationInitialized();
            return application;
        }

        /// <summary>Runs the external command of an add-in's ribbon button (by the button's item id).</summary>
        public static Result RunExternalCommand(string commandId)
        {
            if (!Autodesk.Revit.UI.RibbonPanel.ExternalCommands.TryGetValue(commandId, out var data))
            {
                CommandHandlerService.invokeCommandHandler(commandId);
                return Result.Failed;
            }
            var command = (IExternalCommand)AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(data.ClassName)).First(t => t != null)
                .GetConstructor(Type.EmptyTypes).Invoke(null);
            string message = "";
            Result result = command.Execute(new ExternalCommandData { Application = UIApp }, ref message, new Autodesk.Revit.DB.ElementSet());
            (command as IDisposable)?.Dispose();
            Console.WriteLine("  " + data.Name + ": " + result);
            return result;
        }


        /// <summary>The add-in's ribbon button with the given text: runs its command.</summary>
        public static Result ClickButton(string text) =>
            RunExternalCommand(Autodesk.Revit.UI.RibbonPanel.ExternalCommands.First(c => c.Value.Text == text).Key);

        /// <summary>The user picks a host command (application menu or ribbon) by id: the item's handler (the
        /// add-in's where it took the item over) runs it; then the host does the work of its own posted commands.</summary>
        public static void Click(string commandId)
        {
            Autodesk.Windows.RibbonItem item = FindItem(commandId) ?? new RibbonButton { Id = commandId };
            var handler = (item as RibbonCommandItem)?.CommandHandler ?? new UIFramework.RibbonGenericHandler();
            if (handler.CanExecute(item))
                handler.Execute(item);
            RunPostedCommands();
        }

        /// <summary>The host's own commands that ran, in order.</summary>
        public static readonly System.Collections.Generic.List<string> CommandsRun = new System.Collections.Generic.List<string>();

        /// <summary>The host's own commands: Save saves the active model; the others are recorded only.</summary>
        public static void RunPostedCommands()
        {
            foreach (string id in CommandHandlerService.Invoked.ToList())
            {
                CommandHandlerService.Invoked.Remove(id);
                CommandsRun.Add(id);
                Console.WriteLine("host command " + id);
                if (id == "ID_REVIT_FILE_SAVE")
                    UIApp.ActiveUIDocument?.Document.Save();
            }
        }

        public static Autodesk.Windows.RibbonItem FindItem(string id) =>
            UIFramework.RevitApplicationMenu.AppMenuContent.Items.FirstOrDefault(i => i.Id == id)
            ?? UIFramework.RevitRibbonControl.RibbonControl.Tabs.SelectMany(t => t.Panels).Select(p => p.FindItem(id, true)).FirstOrDefault(i => i != null);

        public static void Shutdown(IExternalApplication application)
        {
            UIApp.RaiseApplicationClosing();
            application.OnShutdown(CtrlApp);
        }
    }

    public static class Program
    {
        public static int Main(string[] args)
        {
            string folder = args.Length > 0 ? args[0] : AppDomain.CurrentDomain.BaseDirectory;
            IExternalApplication application = Host.Start(folder);
            if (application == null)
                return 1;

            foreach (var tab in UIFramework.RevitRibbonControl.RibbonControl.Tabs)
                foreach (var panel in tab.Panels)
                    Console.WriteLine("ribbon " + tab.Title + " / " + panel.Source.Title + ": " + string.Join(", ", panel.Source.Items.Select(i => i.Text)));

            if (args.Length > 1)
            {
                // the client's open dialog picks the named model
                pwintegrator.Interop.PWIntegratorClass.ChooseDocument = (title, filter) => args[1];
                Host.Click("ID_REVIT_FILE_OPEN");
                var doc = Host.UIApp.ActiveUIDocument?.Document;
                Console.WriteLine("opened " + (doc?.PathName ?? "nothing"));
                if (doc != null)
                {
                    doc.IsModified = true;
                    Host.Click("ID_REVIT_FILE_SAVE");
                    doc.Close();
                }
            }

            Host.Shutdown(application);
            return 0;
        }
    }
}
