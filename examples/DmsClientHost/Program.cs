// Does the DMS client's part for the rendition job monitor (072 rendsvcmon): opens a session on the rendsvccli2
// stand-in, submits a few rendition jobs to it, hands the session to the monitor, starts it and waits for its
// window to close (its thread is a background one: the process then ends).
using System;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using rendsvccli2;
using rendsvcmon;

static class Program
{
    static void Main(string[] args)
    {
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
