// Does the DMS client's part for its plug-ins. Without a command, for the rendition job monitor (072 rendsvcmon):
// opens a session on the rendsvccli2 stand-in, submits a few rendition jobs to it, hands the session to the monitor,
// starts it and waits for its window to close (its thread is a background one: the process then ends).
// "preview <folder id>": the CONNECT preview tabs of a selected folder (PreviewPaneHost.cs);
// "properties <project id> [<CONNECT project GUID>|none [ok|cancel]]": a project's CONNECT page (ProjectPropertyPage.cs);
// "export <folder id>", "import <folder id>": the landmark data wizards (LandmarkDataMenu.cs);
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
        if (args.Length > 1 && args[0] == "preview")
        {
            PreviewPaneHost.LoadPlugins();
            foreach (var tab in PreviewPaneHost.SelectFolder(int.Parse(args[1])))
                Console.WriteLine("{0}: {1}", tab.Key, tab.Value != null ? tab.Value.ToString() : "(no page: nobody is signed in)");
            return;
        }
        if (args.Length > 1 && (args[0] == "export" || args[0] == "import"))
        {
            if (args[0] == "export")
                LandmarkDataMenu.Export(LandmarkDataMenu.Connect(), int.Parse(args[1]));
            else
                LandmarkDataMenu.Import(LandmarkDataMenu.Connect(), int.Parse(args[1]));
            return;
        }
        if (args.Length > 1 && args[0] == "properties")
        {
            var page = new ProjectPropertyPage(int.Parse(args[1]));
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
        if (args.Length > 1 && args[0] == "deliverables")
        {
            DeliverablesConnector.Run(int.Parse(args[1]), args.Skip(2).ToArray());
            return;
        }

        string datasourceFolder = Environment.GetEnvironmentVariable("DMS_DATASOURCE");
        string datasource = args.Length > 0 ? args[0]
            : !string.IsNullOrEmpty(datasourceFolder) ? Path.GetFileName(datasourceFolder.TrimEnd('/', '\\')) : "datasource";

        IntPtr session = aaApi.Login(datasource, aaApi.LoginAuthMode.aaAuthModeLogical);
        aaRendsvc.SubmitJob("Drawings to PDF", 12);
        aaRendsvc.SubmitJob("Specifications to PDF", 5);
        aaRendsvc.SubmitJob("Models to images", 3);

        RendsvcJobMonitorForm.AddSession(session);
        RendsvcJobMonitorForm.Start();

        while (Application.OpenForms.Count == 0)
            Thread.Sleep(100);
        while (Application.OpenForms.Count > 0)
            Thread.Sleep(200);
    }
}
