using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Bentley.Interop.MicroStationDGN;
using Bentley.MicroStation.InteropServices;
using DranoTo;
using Xunit;

namespace DMAddin4Ustn.Tests
{
    /// <summary>
    /// A user of MicroStation (its stand-in) works through the add-in's key-ins on a design file of the data source
    /// (the native DMS client stand-in: LD_LIBRARY_PATH=build/native, MONO_IOMAP=all; under Xvfb).
    /// </summary>
    public class DesignMapKeyinTests : IDisposable
    {
        readonly string m_root = Path.Combine(Path.GetTempPath(), "ustn-dm-" + Guid.NewGuid().ToString("N"));
        readonly System.Windows.Forms.Timer m_user = new System.Windows.Forms.Timer { Interval = 50 };
        string m_dialogs = "";

        public DesignMapKeyinTests()
        {
            string installDir = KNSystem.GetEvsatorPath();
            Directory.CreateDirectory(Path.Combine(installDir, "Linkers"));
            foreach (string linker in new[] { "ApplicationLinker.dll", "UstnApplicationLinker.dll" })
                File.Copy(Path.Combine(installDir, linker), Path.Combine(installDir, "Linkers", linker), true);
            Directory.CreateDirectory(Path.Combine(m_root, "ds", "Plant"));
            File.WriteAllText(Path.Combine(m_root, "ds", "Plant", ".project"), "id=1\nname=Plant\n");
            File.WriteAllText(Path.Combine(m_root, "ds", "Plant", "pumps.dgn"), "dgn");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_root, "ds"));
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_root, "work"));
            Environment.SetEnvironmentVariable("DMS_USER", "anna");
            // the user answers the windows that the key-ins open: picks the first container and accepts; any other
            // window (a message) is noted and closed
            m_user.Tick += (sender, e) =>
            {
                foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToArray())
                {
                    if (form.GetType().Name == "frmSelectContainer")
                    {
                        TreeView tree = (TreeView)form.Controls.Find("TvwContainers", true).Single();
                        if (tree.Nodes.Count == 0 || tree.Nodes[0].Nodes.Count == 0) continue;
                        tree.SelectedNode = tree.Nodes[0].Nodes[0];
                        ((Button)form.Controls.Find("cmdOK", true).Single()).PerformClick();
                    }
                    else if (form.Modal)
                    {
                        m_dialogs += form.Text + ": " + string.Join(" ", form.GetType().GetFields(System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic).Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(form))) + "\n";
                        form.Close();
                    }
                }
            };
            m_user.Start();
        }

        public void Dispose()
        {
            m_user.Dispose();
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            Environment.SetEnvironmentVariable("DMS_USER", null);
            Directory.Delete(m_root, true);
        }

        [Fact]
        public void ABlockCreatedInAContainerIsFoundAgainAfterARestart()
        {
            // the administrator's setup: a block type that the MicroStation linker offers, a container in the project
            var sys = new KNSystem();
            sys.InitializeClient();
            var requirement = new DranoTo.NorteVo.NodeType { name = "Requirement", allowedStatus = "" };
            KNNodeType nodeType = sys.GetClient().AddNodeType(ref requirement);
            var linkerType = new KNLegacyObjectType { Name = "UstnLinker", ClassName = "UstnApplicationLinker.UstnLinker", Type = "Linker" };
            linkerType.SetupData = nodeType.ID;
            Assert.NotNull(sys.GetClient().AddLegacyObjectType(ref linkerType));

            // the user checks out the design file, opens it and selects a pump
            var repository = new PWUtil.PWRepository(sys);
            KNDocument dgn = repository.FindProjectDocumentByName(repository.GetProjectByID("1"), "pumps.dgn");
            Assert.Equal(0, repository.CheckOut(dgn));
            // the add-in keeps the first application object it is given (the other tests' one, when they ran first)
            Utilities.ComApp = Utilities.ComApp ?? new Bentley.Interop.MicroStationDGN.Application();
            var app = ObbeRix.DMAddin4Ustn.ComApp;
            app.ActiveDesignFile = new DesignFile(repository.GetDocumentLocalPath(dgn));
            app.ActiveModelReference = app.ActiveDesignFile.Models.Add("Default");
            app.ActiveModelReference.SelectElement(app.ActiveModelReference.AddElement(new TextNodeElement(42, "PUMP P-101", "50 m3/h")), true);
            var addIn = new ObbeRix.DMAddin4Ustn(IntPtr.Zero);
            addIn.Load(new string[0]);
            repository.GetProjectByID("1").AddContainer("Design");

            Assert.True(addIn.Keyin("dmaddin4ustn container"));
            Assert.True(addIn.Keyin("DMADDIN4USTN CREATEBLOCK"));
            Assert.True("" == m_dialogs, m_dialogs);

            // started anew, the program finds the block in the container and on the project's design map
            AppDomain restart = AppDomain.CreateDomain("restart", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                var session = (Session)restart.CreateInstanceAndUnwrap(typeof(Session).Assembly.FullName, typeof(Session).FullName);
                Assert.Equal(new[] { "MKT.1 PUMP P-101\n50 m3/h\non the project's map" }, session.BlocksOf("1", "Design"));
            }
            finally
            {
                AppDomain.Unload(restart);
            }
        }

        /// <summary>A new run of the program: nothing of the first one in memory.</summary>
        public class Session : MarshalByRefObject
        {
            /// <summary>The blocks of the project's container: name, text and the design maps they stand on.</summary>
            public string[] BlocksOf(string projectId, string container)
            {
                if (!new KNAddinShared.KNAddinDocument().InitializeUser())
                    throw new InvalidOperationException("nobody signs in");
                var sys = new KNSystem();
                KNProject project = sys.Repository.GetProjectByID(projectId);
                return project.GetContainer(container).GetNodes("", null).Cast<KNContainerTreeNode>()
                    .Where(entry => !string.IsNullOrEmpty(entry.DesignNodeID))
                    .Select(entry => sys.GetNodeCache().GetNode(entry.DesignNodeID, false, true))
                    .Select(block =>
                    {
                        string id = block.ID;
                        return block.ShortText + " " + block.DisplayText + "on " + string.Join(", ", sys.GetClient().GetDesignMapsForNode(ref id)
                            .Select(map => map.Name == "SYSMAP." + project.ID ? "the project's map" : map.Name));
                    })
                    .ToArray();
            }
        }
    }
}
