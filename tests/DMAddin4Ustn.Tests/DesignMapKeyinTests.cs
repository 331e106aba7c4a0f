using System;
using System.Diagnostics;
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

        /// <summary>
        /// The administrator's setup: a block type that the MicroStation linker offers, a container in the project; then
        /// the user checks out the design file, which holds a pump and a valve.
        /// </summary>
        static string SetUpProject()
        {
            var sys = new KNSystem();
            sys.InitializeClient();
            var requirement = new DranoTo.NorteVo.NodeType { name = "Requirement", allowedStatus = "" };
            KNNodeType nodeType = sys.GetClient().AddNodeType(ref requirement);
            var linkerType = new KNLegacyObjectType { Name = "UstnLinker", ClassName = "UstnApplicationLinker.UstnLinker", Type = "Linker" };
            linkerType.SetupData = nodeType.ID;
            Assert.NotNull(sys.GetClient().AddLegacyObjectType(ref linkerType));
            var repository = new PWUtil.PWRepository(sys);
            repository.GetProjectByID("1").AddContainer("Design");
            KNDocument dgn = repository.FindProjectDocumentByName(repository.GetProjectByID("1"), "pumps.dgn");
            Assert.Equal(0, repository.CheckOut(dgn));
            File.WriteAllText(repository.GetDocumentLocalPath(dgn), "42 PUMP P-101|50 m3/h\n43 PUMP P-102\n44 VALVE V-7\n");
            return repository.GetDocumentLocalPath(dgn);
        }

        /// <summary>The user opens the design file in MicroStation, where the add-in is loaded, and selects the pump P-101.</summary>
        static ObbeRix.DMAddin4Ustn OpenAndSelectThePump(string designFile)
        {
            // the add-in keeps the first application object it is given (the other tests' one, when they ran first)
            Utilities.ComApp = Utilities.ComApp ?? new Bentley.Interop.MicroStationDGN.Application();
            var app = ObbeRix.DMAddin4Ustn.ComApp;
            app.ActiveDesignFile = new DesignFile(designFile);
            app.ActiveModelReference = app.ActiveDesignFile.Models.Add("Default");
            app.ActiveModelReference.SelectElement(app.ActiveModelReference.AddElement(new TextNodeElement(42, "PUMP P-101", "50 m3/h")), true);
            var addIn = new ObbeRix.DMAddin4Ustn(IntPtr.Zero);
            addIn.Load(new string[0]);
            return addIn;
        }

        /// <summary>The blocks of the project's container, read by a new run of the program.</summary>
        static T[] ReadAfterARestart<T>(Func<Session, T[]> read)
        {
            AppDomain restart = AppDomain.CreateDomain("restart", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                return read((Session)restart.CreateInstanceAndUnwrap(typeof(Session).Assembly.FullName, typeof(Session).FullName));
            }
            finally
            {
                AppDomain.Unload(restart);
            }
        }

        [Fact]
        public void ABlockCreatedInAContainerIsFoundAgainAfterARestart()
        {
            var addIn = OpenAndSelectThePump(SetUpProject());

            Assert.True(addIn.Keyin("dmaddin4ustn container"));
            Assert.True(addIn.Keyin("DMADDIN4USTN CREATEBLOCK"));
            Assert.True("" == m_dialogs, m_dialogs);

            // started anew, the program finds the block in the container and on the project's design map
            Assert.Equal(new[] { "MKT.1 PUMP P-101\n50 m3/h\non the project's map" }, ReadAfterARestart(session => session.BlocksOf("1", "Design")));
        }

        [Fact]
        public void ANewBlockHasRevisionOneAsItsCurrentAndLatestAndNoEmptyRevision()
        {
            var addIn = OpenAndSelectThePump(SetUpProject());
            Assert.True(addIn.Keyin("DMADDIN4USTN CREATEBLOCK"));

            Assert.Equal(new[] { "current 1, latest 1, revisions 1" }, ReadAfterARestart(session => session.RevisionsOf("1", "Design")));
        }

        [Fact]
        public void ABlockEditedAfterItsCommitReportsTheCommittedRevisionAsCurrentAndTheNewOneAsLatest()
        {
            string designFile = SetUpProject();
            var addIn = OpenAndSelectThePump(designFile);
            Assert.True(addIn.Keyin("DMADDIN4USTN CREATEBLOCK"));
            Assert.True(addIn.Keyin("DMADDIN4USTN COMMIT"));
            // the user changes the pump's flow in the design file and commits it: revision 2, committed
            var app = ObbeRix.DMAddin4Ustn.ComApp;
            app.ActiveDesignFile = new DesignFile(designFile);
            app.ActiveModelReference = app.ActiveDesignFile.Models.Add("Default");
            app.ActiveModelReference.AddElement(new TextNodeElement(42, "PUMP P-101", "60 m3/h"));
            Assert.True(addIn.Keyin("DMADDIN4USTN COMMIT"));
            Assert.Equal(new[] { "current 2, latest 2, revisions 1 2" }, ReadAfterARestart(session => session.RevisionsOf("1", "Design")));

            // another program saves the block again and does not commit it
            ReadAfterARestart(session => session.SaveAgain("1", "Design"));
            Assert.Equal(new[] { "current 2, latest 3, revisions 1 2 3" }, ReadAfterARestart(session => session.RevisionsOf("1", "Design")));
        }

        [Fact]
        public void TwoMicroStationsAddBlocksInTurnAndAThirdProgramListsThemAllWithTheirOwnIds()
        {
            SetUpProject();
            // MicroStation (its example host) at one user's desk: the key-ins typed in turn
            Process first = StartMicroStation();
            Keyins(first, "CHOOSE ELEMENT 42", "DMADDIN4USTN CREATEBLOCK");
            // the second one adds its block meanwhile and ends
            Process second = StartMicroStation("CHOOSE ELEMENT 43", "DMADDIN4USTN CREATEBLOCK");
            second.StandardOutput.ReadToEnd();
            second.WaitForExit();
            Keyins(first, "CHOOSE ELEMENT 44", "DMADDIN4USTN CREATEBLOCK");
            first.StandardInput.Close();
            first.WaitForExit();

            Assert.Equal(new[] { "MKT.1 PUMP P-101\n50 m3/h\non the project's map", "MKT.2 PUMP P-102\non the project's map", "MKT.3 VALVE V-7\non the project's map" },
                ReadAfterARestart(session => session.BlocksOf("1", "Design")).OrderBy(b => b));
            Assert.Equal(3, ReadAfterARestart(session => session.IdsOf("1", "Design")).Distinct().Count());
        }

        static Process StartMicroStation(params string[] keyins)
        {
            string host = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MicroStationHost.exe");
            var start = new ProcessStartInfo("mono", string.Join(" ", new[] { host, "Plant/pumps.dgn" }.Concat(keyins.Select(k => "\"" + k + "\""))))
            {
                UseShellExecute = false,
                RedirectStandardInput = 0 == keyins.Length,
                RedirectStandardOutput = true,
            };
            return Process.Start(start);
        }

        /// <summary>Types the key-ins and waits until MicroStation has run them.</summary>
        static void Keyins(Process microStation, params string[] keyins)
        {
            foreach (string keyin in keyins)
            {
                microStation.StandardInput.WriteLine(keyin);
                string line;
                while ((line = microStation.StandardOutput.ReadLine()) != "ready")
                    Assert.NotNull(line);
            }
        }

        /// <summary>A new run of the program: nothing of the first one in memory.</summary>
        public class Session : MarshalByRefObject
        {
            readonly KNSystem m_sys;

            public Session()
            {
                if (!new KNAddinShared.KNAddinDocument().InitializeUser())
                    throw new InvalidOperationException("nobody signs in");
                m_sys = new KNSystem();
            }

            KNNode[] Blocks(string projectId, string container)
            {
                return m_sys.Repository.GetProjectByID(projectId).GetContainer(container).GetNodes("", null).Cast<KNContainerTreeNode>()
                    .Where(entry => !string.IsNullOrEmpty(entry.DesignNodeID))
                    .Select(entry => m_sys.GetNodeCache().GetNode(entry.DesignNodeID, false, true))
                    .ToArray();
            }

            /// <summary>The blocks of the project's container: name, text and the design maps they stand on.</summary>
            public string[] BlocksOf(string projectId, string container)
            {
                string systemMap = "SYSMAP." + m_sys.Repository.GetProjectByID(projectId).ID;
                return Blocks(projectId, container).Select(block =>
                {
                    string id = block.ID;
                    return block.ShortText + " " + block.DisplayText + "on " + string.Join(", ", m_sys.GetClient().GetDesignMapsForNode(ref id)
                        .Select(map => map.Name == systemMap ? "the project's map" : map.Name));
                }).ToArray();
            }

            /// <summary>The ids of the container's blocks.</summary>
            public string[] IdsOf(string projectId, string container)
            {
                return Blocks(projectId, container).Select(block => block.ID).ToArray();
            }

            /// <summary>Each block saved as a new version, not committed.</summary>
            public bool[] SaveAgain(string projectId, string container)
            {
                return Blocks(projectId, container).Select(block => block.CreateNewVersion(false, new System.Collections.ArrayList())).ToArray();
            }

            /// <summary>Each block's current and latest revision and the revisions of its history.</summary>
            public string[] RevisionsOf(string projectId, string container)
            {
                return Blocks(projectId, container).Select(block =>
                {
                    string id = block.ID;
                    return "current " + block.CurrentRevision + ", latest " + block.LatestRevision + ", revisions " +
                        string.Join(" ", m_sys.GetClient().GetNodeInfo(ref id).Select(revision => revision.latestRevision));
                }).ToArray();
            }
        }
    }
}
