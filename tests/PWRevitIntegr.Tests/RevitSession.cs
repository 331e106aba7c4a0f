using System;
using System.IO;
using Autodesk.Revit.UI;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PWRevitIntegr.Tests
{
    /// <summary>One session of the host with the add-in started (the add-in and ProjectPlugin start once a
    /// process): a data source with one project of two models (7 and 8), the DMS client registered as the real one is.</summary>
    public class RevitSession : IDisposable
    {
        public readonly string Root = Path.Combine(Path.GetTempPath(), "pwri_" + Guid.NewGuid().ToString("N"));
        public string DataSource => Path.Combine(Root, "ds");
        public string WorkDir => Path.Combine(Root, "work");
        public readonly IExternalApplication AddIn;
        public string ModelProps => Props("tower.rvt");
        public string ModelContent => File.ReadAllText(Path.Combine(DataSource, "Models", "tower.rvt"));
        public string Props(string file) => File.ReadAllText(Path.Combine(DataSource, "Models", ".docs", file + ".props"));

        /// <summary>Opens a model of the data source through the host's Open, as the add-in takes it over.</summary>
        public Autodesk.Revit.DB.Document OpenModel(string odmaId = @"::ODMA\PWise\7")
        {
            RevitHost.Host.Picks.Enqueue(odmaId);
            RevitHost.Host.Click("ID_REVIT_FILE_OPEN");
            RevitHost.Host.Picks.Clear();
            return RevitHost.Host.UIApp.ActiveUIDocument?.Document;
        }

        public RevitSession()
        {
            Directory.CreateDirectory(Path.Combine(DataSource, "Models", ".docs"));
            File.WriteAllText(Path.Combine(DataSource, "Models", ".project"), "id=1\nname=Models\n");
            File.WriteAllText(Path.Combine(DataSource, "Models", "tower.rvt"), "model");
            File.WriteAllText(Path.Combine(DataSource, "Models", ".docs", "tower.rvt.props"), "id=7\nversion=1\nstate=in\n");
            File.WriteAllText(Path.Combine(DataSource, "Models", "site.rvt"), "site model");
            File.WriteAllText(Path.Combine(DataSource, "Models", ".docs", "site.rvt.props"), "id=8\nversion=1\nstate=in\n");
            // the drive the add-in maps its working directory to: a folder here (a symbolic link to it)
            File.WriteAllText(Path.Combine(DataSource, ".attributes"), "62A7A9FD-608B-4AE0-B09D-88F75B9DF5DA/1=" + Path.Combine(Root, "map") + "/\n");
            Directory.CreateDirectory(WorkDir);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", DataSource);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", WorkDir);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"));
            Directory.CreateDirectory(Path.Combine(Root, "config", "Bentley", "ProjectWise")); // made by the client's setup
            string client = Path.Combine(Root, "client");
            Directory.CreateDirectory(Path.Combine(client, "bin"));
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "idodma_mgd.dll"), Path.Combine(client, "bin", "idodma_mgd.dll"));
            using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Bentley\ProjectWise\ProjectWise Explorer"))
                key.SetValue("PathName", client);

            AddIn = RevitHost.Host.Start(AppDomain.CurrentDomain.BaseDirectory);
        }

        public void Dispose()
        {
            if (AddIn != null)
                RevitHost.Host.Shutdown(AddIn);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
        }
    }
}
