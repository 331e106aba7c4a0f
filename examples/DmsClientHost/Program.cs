// Does the DMS client's part for its plug-ins. Without a command, for the rendition job monitor (072 rendsvcmon):
// opens two sessions on the rendsvccli2 stand-in ("[<data source> [<data source>]]"), submits a few rendition jobs on
// each, hands both sessions to the monitor, starts it and waits for its window to close; then logs out of both
// (RemoveSession) and shuts down (Stop), as the client does.
// "preview <folder id>": the CONNECT preview tabs of a selected folder (PreviewPaneHost.cs);
// "properties <project id> [<CONNECT project GUID>|none [ok|cancel]]": a project's CONNECT page (ProjectPropertyPage.cs);
// "export <folder id>", "import <folder id>": the landmark data wizards (LandmarkDataMenu.cs);
// "designer <folder id> <map document id> ...": the design-map designer pane (DesignerPaneHost.cs);
// "deliverables <project id> ...": the deliverables connector (DeliverablesConnector.cs).
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using rendsvccli2;
using rendsvcmon;

static class Program
{
    static void Main(string[] args)
    {
        int id;
        if (args.Length > 0 && args[0] == "preview")
        {
            if (args.Length == 2 && int.TryParse(args[1], out id))
            {
                PreviewPaneHost.LoadPlugins();
                foreach (var tab in PreviewPaneHost.SelectFolder(id))
                    Console.WriteLine("{0}: {1}", tab.Key, tab.Value != null ? tab.Value.ToString() : "(no page: nobody is signed in)");
            }
            else
                Console.Error.WriteLine("usage: preview <folder id>");
            return;
        }
        if (args.Length > 0 && (args[0] == "export" || args[0] == "import"))
        {
            if (args.Length != 2 || !int.TryParse(args[1], out id))
                Console.Error.WriteLine("usage: {0} <folder id>", args[0]);
            else if (args[0] == "export")
                LandmarkDataMenu.Export(LandmarkDataMenu.Connect(), id);
            else
                LandmarkDataMenu.Import(LandmarkDataMenu.Connect(), id);
            return;
        }
        if (args.Length > 0 && args[0] == "designer")
        {
            if (args.Length > 2 && args.Skip(1).All(arg => int.TryParse(arg, out id)))
                DesignerPaneHost.Run(args);
            else
                Console.Error.WriteLine("usage: designer <folder id> <map document id> [<map document id> ...]");
            return;
        }
        if (args.Length > 0 && args[0] == "properties")
        {
            Guid project;
            if (args.Length < 2 || args.Length > 4 || !int.TryParse(args[1], out id)
                || (args.Length > 2 && args[2] != "none" && !Guid.TryParse(args[2], out project))
                || (args.Length > 3 && args[3] != "ok" && args[3] != "cancel"))
            {
                Console.Error.WriteLine("usage: properties <project id> [<CONNECT project GUID>|none [ok|cancel]]");
                return;
            }
            var page = new ProjectPropertyPage(id);
            Console.WriteLine("CONNECT project: {0}", page.ConnectProjectId.HasValue ? page.ConnectProjectId.ToString() : "none");
            if (args.Length > 2)
            {
                page.Associate(args[2] == "none" ? (Guid?)null : new Guid(args[2]));
                if (args.Length > 3 && args[3] == "cancel")
                    page.Cancel();
                else if (!page.Ok())
                    Console.WriteLine("The DMS client refused the association.");
                Console.WriteLine("CONNECT project: {0}", page.ConnectProjectId.HasValue ? page.ConnectProjectId.ToString() : "none");
            }
            return;
        }
        if (args.Length > 0 && args[0] == "deliverables")
        {
            if (args.Length > 1 && int.TryParse(args[1], out id))
                DeliverablesConnector.Run(id, args.Skip(2).ToArray());
            else
                Console.Error.WriteLine(DeliverablesConnector.Usage);
            return;
        }

        string datasourceFolder = Environment.GetEnvironmentVariable("DMS_DATASOURCE");
        string datasource = args.Length > 0 ? args[0]
            : !string.IsNullOrEmpty(datasourceFolder) ? Path.GetFileName(datasourceFolder.TrimEnd('/', '\\')) : "datasource";
        string secondDatasource = args.Length > 1 ? args[1] : "archive";

        // the client hands the monitor each session as it logs in (the session is then the current one)
        IntPtr session = aaApi.Login(datasource, aaApi.LoginAuthMode.aaAuthModeLogical);
        aaRendsvc.SubmitJob("Drawings to PDF", 12);
        aaRendsvc.SubmitJob("Specifications to PDF", 5);
        RendsvcJobMonitorForm.AddSession(session);
        IntPtr second = aaApi.Login(secondDatasource, aaApi.LoginAuthMode.aaAuthModeLogical);
        aaRendsvc.SubmitJob("Models to images", 3);
        RendsvcJobMonitorForm.AddSession(second);

        RendsvcJobMonitorForm.Start();

        while (Application.OpenForms.Count == 0)
            Thread.Sleep(100);
        while (Application.OpenForms.Count > 0)
            Thread.Sleep(200);

        // the client logs out of both sessions and shuts down
        RendsvcJobMonitorForm.RemoveSession(session);
        RendsvcJobMonitorForm.RemoveSession(second);
        RendsvcJobMonitorForm.Stop();
        Console.WriteLine("Logged out of {0} and {1}; the monitor stopped.", datasource, secondDatasource);
    }
}
