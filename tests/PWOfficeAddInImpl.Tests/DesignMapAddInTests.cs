/*
 * Runs the design-map add-in inside the Office add-in, hosted by Word or Excel, against a data
 * source made of temporary folders named by environment variables. The constructor builds Project
 * A (id 1) holding Spec.docx (id 7), registers the add-in's Word and Excel processors under the
 * custom processors registry key, and starts a timer that answers dialogs as a user would. Each
 * test creates a block type and a linker type, connects the add-in in the order Office uses, opens
 * a document through DDE and presses ribbon buttons. Whether blocks persist is checked from a new
 * application domain, where nothing from the first session is in memory.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using DranoTo;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Word;
using Microsoft.Win32;
using PWOfficeAddIn;
using pwintegrator.Interop;
using Xunit;

namespace PWOfficeAddInImpl.Tests
{
    /// <summary>
    /// The design-map add-in (051), registered as the Office add-in's custom events processor, in the stand-in Word:
    /// its group joins the DMS tab and its buttons work on the DMS document that Word opens.
    /// </summary>
    [Collection("one data source at a time")]
    public class DesignMapAddInTests : IDisposable
    {
        /// <summary>
        /// Per-test root folder; Dispose deletes it recursively.
        /// </summary>
        readonly string m_root = Path.Combine(Path.GetTempPath(), "office-dm-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// A Windows Forms timer ticks on the UI thread, so it can answer modal dialogs while their
        /// message loop is running.
        /// </summary>
        readonly System.Windows.Forms.Timer m_user = new System.Windows.Forms.Timer { Interval = 50 };
        /// <summary>
        /// Collects the text of every message window the timer closed. Tests assert it is empty and
        /// pass it as the failure message.
        /// </summary>
        string m_dialogs = "";

        public DesignMapAddInTests()
        {
            // Copies ApplicationLinker.dll from the folder GetEvsatorPath returns into that
            // folder's Linkers subfolder, overwriting any copy left by an earlier test.
            string installDir = KNSystem.GetEvsatorPath();
            Directory.CreateDirectory(Path.Combine(installDir, "Linkers"));
            File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), true);
            // The first line of Spec.docx, 'Pump P-101 delivers 50 m3/h.', is the text the block
            // tests expect. Its props give id 7, checked in.
            string project = Path.Combine(m_root, "ds", "Project A");
            Directory.CreateDirectory(Path.Combine(project, ".docs"));
            File.WriteAllText(Path.Combine(project, ".project"), "id=1\n");
            File.WriteAllText(Path.Combine(project, "Spec.docx"), "Pump P-101 delivers 50 m3/h.\nIt runs on 400 V.\n");
            File.WriteAllText(Path.Combine(project, ".docs", "Spec.docx.props"), "id=7\nstate=in\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_root, "ds"));
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_root, "work"));
            Environment.SetEnvironmentVariable("DMS_USER", "ann");
            // the installed design-map add-in registers its Word and Excel processors
            using (RegistryKey key = Registry.CurrentUser.CreateSubKey(EventsProcessor.CustomProcessorsKey))
            {
                // Registers one processor value for Word and one for Excel; Dispose deletes the
                // whole key again.
                key.SetValue("DMAddin4Office.Word", "DMAddin4Office.WordConnect, DMAddin4Office");
                key.SetValue("DMAddin4Office.Excel", "DMAddin4Office.ExcelConnect, DMAddin4Office");
            }
            // Each tick appends whatever AnswerTheWindows recorded. The timer keeps running until
            // Dispose.
            m_user.Tick += (sender, e) => m_dialogs += AnswerTheWindows();
            m_user.Start();
        }

        // the user picks the first container of the chooser and accepts; any other window (a message) is noted
        // and closed
        static string AnswerTheWindows()
        {
            string dialogs = "";
            // Copies the open forms to an array first, because closing a form changes the
            // collection being enumerated.
            foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToArray())
            {
                if (form.GetType().Name == "frmSelectContainer")
                {
                    // Single throws unless exactly one control matches. The first child of the
                    // first root node is selected, then OK is clicked.
                    TreeView tree = (TreeView)form.Controls.Find("TvwContainers", true).Single();
                    tree.SelectedNode = tree.Nodes[0].Nodes[0];
                    ((Button)form.Controls.Find("cmdOK", true).Single()).PerformClick();
                }
                else if (form.Modal)
                {
                    // Records the title and the values of all the form's non-public instance
                    // string fields, then closes the form. Non-modal forms are left open.
                    dialogs += form.Text + ": " + string.Join(" ", form.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic).Where(f => f.FieldType == typeof(string)).Select(f => f.GetValue(form))) + "\n";
                    form.Close();
                }
            }
            return dialogs;
        }

        public void Dispose()
        {
            m_user.Dispose();
            // Removes the key the constructor created. DeleteSubKeyTree without a second argument
            // throws if the key is already gone.
            Registry.CurrentUser.DeleteSubKeyTree(EventsProcessor.CustomProcessorsKey);
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            Environment.SetEnvironmentVariable("DMS_USER", null);
            Directory.Delete(m_root, true);
        }

        // the administrator's setup (a block type for Word's linker), then Word started with the add-in connected
        static Office15Connector StartWordWithTheAddIn(KNSystem sys, out AddIn addIn)
        {
            sys.InitializeClient();
            // The Requirement node type's ID becomes the setup data of the WordLinker legacy
            // object type, which ties the two together. AddLegacyObjectType must return the
            // created type.
            var requirement = new DranoTo.NorteVo.NodeType { name = "Requirement", allowedStatus = "" };
            KNNodeType nodeType = sys.GetClient().AddNodeType(ref requirement);
            var linkerType = new KNLegacyObjectType { Name = "WordLinker", ClassName = KNLegacyObjectType.CLASS_WORD_LINKER, Type = "Linker" };
            linkerType.SetupData = nodeType.ID;
            Assert.NotNull(sys.GetClient().AddLegacyObjectType(ref linkerType));

            // Cleared before connecting, so this Word gets a new shared design-map document.
            NewOfficeProcess();
            var word = new ApplicationClass { Visible = true };
            addIn = new AddIn();
            var connector = new Office15Connector();
            Array custom = new object[0];
            // OnConnection, OnStartupComplete, then OnLoad with a counting ribbon, which is the
            // order Office uses to start an add-in. No custom data is passed.
            connector.OnConnection(word, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            connector.OnStartupComplete(ref custom);
            connector.OnLoad(new OfficeConnectorTests.Ribbon());
            return connector;
        }

        static void OpenThroughDms(AddIn addIn)
        {
            // Hands document 7 to Word read-write, as the DMS client does through DDE.
            try { ((PWIntegratorClass)addIn.Object).OpenThroughDde(PWIntegratorClass.OdmaPrefix + "7", false); }
            catch (ArgumentException) { } // Marshal.ReleaseComObject of Word's document: no COM object here
        }

        [Fact]
        public void TheDesignMapGroupWorksOnTheDocumentThatWordOpensFromTheDms()
        {
            var sys = new KNSystem();
            Office15Connector connector = StartWordWithTheAddIn(sys, out AddIn addIn);
            string ribbon = connector.GetCustomUI("Microsoft.Word.Document");
            Assert.Contains("<group idQ=\"pw:ObbeRixGrp\" label=\"Dependencies\">", ribbon);
            // The design-map group must appear after the opening tag of the DMS tab.
            Assert.True(ribbon.IndexOf("pw:ObbeRixGrp") > ribbon.IndexOf("<tab idQ=\"pw:ProjectWiseTab\""));

            var createBlock = new OfficeConnectorTests.Control { Id = "ObbeRix_createBlock" };
            // The create button stays disabled until a DMS document is open in Word.
            Assert.False(connector.GetAppCustomButtonEnabled(createBlock));
            OpenThroughDms(addIn);
            Assert.True(connector.GetAppCustomButtonEnabled(createBlock));

            var blockType = new OfficeConnectorTests.Control { Id = "ObbeRix_block_type" };
            // The combo lists only the block type created in StartWordWithTheAddIn, selected at
            // index 0.
            Assert.Equal(1, connector.GetAppCustComboCount(blockType));
            Assert.Equal("Requirement", connector.GetAppCustComboItemText(blockType, 0));
            Assert.Equal(0, connector.GetAppCustDropDownSelItemIdx(blockType));

            // The container is added only now. The timer answers any container chooser with the
            // first child node, and the supertip then names Design.
            new PWUtil.PWRepository(sys).GetProjectByID("1").AddContainer("Design");
            var container = new OfficeConnectorTests.Control { Id = "ObbeRix_container_folder" };
            connector.OnAppCustomButtonClicked(container);
            Assert.Equal("Container folder: Design", connector.GetAppCustCtlSupertip(container));
        }

        [Fact]
        public void ABlockCreatedOnTheSelectionInWordIsFoundAgainAfterARestart()
        {
            var sys = new KNSystem();
            Office15Connector connector = StartWordWithTheAddIn(sys, out AddIn addIn);
            new PWUtil.PWRepository(sys).GetProjectByID("1").AddContainer("Design");
            OpenThroughDms(addIn);

            // Office shows the group (the block type's selected item), the user selects the first sentence and
            // creates a block on it (the chooser offers the container)
            Assert.Equal(0, connector.GetAppCustDropDownSelItemIdx(new OfficeConnectorTests.Control { Id = "ObbeRix_block_type" }));
            // Gets the running Word from the running object table to reach its active document.
            Document doc = ((Microsoft.Office.Interop.Word.Application)RunningObjectTable.GetObject(null, "Word.Application")).ActiveDocument;
            // Selects up to the first paragraph mark: '\r' sits at index 28, so Range(0, 28)
            // covers exactly the first sentence.
            doc.Range(0, doc.Range().Text.IndexOf('\r')).Select();
            connector.OnAppCustomButtonClicked(new OfficeConnectorTests.Control { Id = "ObbeRix_createBlock" });
            // No message window may have appeared; if one did, its collected text becomes the
            // failure message.
            Assert.True("" == m_dialogs, m_dialogs);
            // Creating the block leaves exactly one bookmark, spanning the selected sentence.
            Assert.Equal("Pump P-101 delivers 50 m3/h.", doc.Bookmarks.Cast<Bookmark>().Single().Range.Text);

            // A new domain with the same setup starts with empty static state, so it can only find
            // the block in what was stored.
            AppDomain restart = AppDomain.CreateDomain("restart", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                // Session derives from MarshalByRefObject, so the returned proxy runs BlocksOf
                // inside the new domain.
                var session = (Session)restart.CreateInstanceAndUnwrap(typeof(Session).Assembly.FullName, typeof(Session).FullName);
                // Each entry is the document name, the reference, then the text, in the format
                // BlocksOf builds.
                Assert.Equal(new[] { "Spec.docx MKT.1: Pump P-101 delivers 50 m3/h." }, session.BlocksOf("1", "Design"));
            }
            finally
            {
                // Unloaded even when the assertion fails.
                AppDomain.Unload(restart);
            }
        }

        // a new Office process: the design-map document that the add-in's processors share within one is not made yet
        static void NewOfficeProcess()
        {
            // Sets the static m_AddInDoc of ConnectBase to null by reflection. All tests share one
            // process, so without this reset a document made by an earlier connection would be
            // reused.
            typeof(DMAddin4Office.ConnectBase).GetField("m_AddInDoc", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
        }

        // Excel starts with the add-in connected and opens the DMS workbook; the user selects the range and creates a
        // block on it; Excel quits, the add-in reports the workbook's close (the DMS checks it in) and Office
        // disconnects it. The workbook's defined names.
        string CreateABlockInExcel(string range)
        {
            NewOfficeProcess();
            var excel = new Microsoft.Office.Interop.Excel.ApplicationClass { Visible = true };
            // A new add-in object is added to Excel's COM add-ins, and only then connected in
            // Office's order.
            var addIn = new AddIn();
            ((COMAddInsClass)excel.COMAddIns).Add(addIn);
            var connector = new Office15Connector();
            Array custom = new object[0];
            connector.OnConnection(excel, ext_ConnectMode.ext_cm_Startup, addIn, ref custom);
            connector.OnStartupComplete(ref custom);
            connector.OnLoad(new OfficeConnectorTests.Ribbon());
            ((PWIntegratorClass)addIn.Object).OpenThroughDde(PWIntegratorClass.OdmaPrefix + "9", false);
            // After workbook 9 is opened read-write, the block type combo must show its first item
            // selected.
            Assert.Equal(0, connector.GetAppCustDropDownSelItemIdx(new OfficeConnectorTests.Control { Id = "ObbeRix_block_type" }));
            excel.Range(range).Select();
            connector.OnAppCustomButtonClicked(new OfficeConnectorTests.Control { Id = "ObbeRix_createBlock" });
            Assert.True("" == m_dialogs, m_dialogs);
            // Reads the defined names before Quit, while the workbook is still open, and joins
            // them with spaces.
            string names = string.Join(" ", ((System.Collections.IEnumerable)excel.ActiveWorkbook.Names).Cast<Microsoft.Office.Interop.Excel.Name>().Select(n => n.Name));
            excel.Quit();
            string props = Path.Combine(m_root, "ds", "Project A", ".docs", "Costs.xlsx.props");
            // Waits up to 50 × 100 ms = 5 s for the check-in. On timeout the loop just ends, and
            // the caller's assertions decide the outcome.
            for (int i = 0; i < 50 && !File.ReadAllText(props).Contains("state=in"); i++)
                System.Threading.Thread.Sleep(100);
            // then Office disconnects the add-in, which stops its timers
            connector.OnBeginShutdown(ref custom);
            try { connector.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom); }
            catch (ArgumentException) { } // Marshal.ReleaseComObject of Excel's objects: no COM objects here
            return names;
        }

        [Fact]
        public void ABlockOfTheSelectedRangeInExcelIsStoredAndTheNextIsNumberedAfterIt()
        {
            var sys = new KNSystem();
            // The same administrator setup as StartWordWithTheAddIn, except that the linker type
            // names the Excel linker class.
            sys.InitializeClient();
            var requirement = new DranoTo.NorteVo.NodeType { name = "Requirement", allowedStatus = "" };
            KNNodeType nodeType = sys.GetClient().AddNodeType(ref requirement);
            var linkerType = new KNLegacyObjectType { Name = "ExcelLinker", ClassName = "ApplicationLinker.ExcelLinker", Type = "Linker" };
            linkerType.SetupData = nodeType.ID;
            Assert.NotNull(sys.GetClient().AddLegacyObjectType(ref linkerType));
            new PWUtil.PWRepository(sys).GetProjectByID("1").AddContainer("Design");
            string project = Path.Combine(m_root, "ds", "Project A");
            // Tab-separated rows: a header row, then P-101 and P-102. The props give id 9, checked
            // in.
            File.WriteAllText(Path.Combine(project, "Costs.xlsx"), "Item\tFlow\tUnit\nP-101\t50\tm3/h\nP-102\t35\tm3/h\n");
            File.WriteAllText(Path.Combine(project, ".docs", "Costs.xlsx.props"), "id=9\nstate=in\n");

            // Rows 2 and 3 produce the first block, MKT_0, together with the exact names asserted.
            Assert.Equal("MKT_P_101_2_1 MKT_P_102_3_1 MKT_0", CreateABlockInExcel("A2:C3"));
            // After check-in, the data source's file contains a [names] section, so the names
            // outlast Excel.
            Assert.Contains("[names]", File.ReadAllText(Path.Combine(project, "Costs.xlsx")));
            // The second Excel session starts with the shared document cleared, yet the new block
            // is MKT_1, numbered after the stored MKT_0. So the stored names were read back.
            Assert.EndsWith("MKT_Item_1_1 MKT_1", CreateABlockInExcel("A1:C1"));

            AppDomain restart = AppDomain.CreateDomain("restart", null, AppDomain.CurrentDomain.SetupInformation);
            try
            {
                var session = (Session)restart.CreateInstanceAndUnwrap(typeof(Session).Assembly.FullName, typeof(Session).FullName);
                // Both blocks show empty text.
                Assert.Equal(new[] { "Costs.xlsx MKT_0: ", "Costs.xlsx MKT_1: " }, session.BlocksOf("1", "Design"));
            }
            finally
            {
                AppDomain.Unload(restart);
            }
        }

        /// <summary>A new run of the program: nothing of the first one in memory.</summary>
        public class Session : MarshalByRefObject
        {
            /// <summary>The blocks of the project's container: the document and reference they link, and their text.</summary>
            public string[] BlocksOf(string projectId, string container)
            {
                // The user must be initialized before the repository can be read.
                Assert.True(new KNAddinShared.KNAddinDocument().InitializeUser());
                var sys = new KNSystem();
                // Maps each container tree node, through its DesignNodeID, to a cached node whose
                // legacy object supplies the document and the reference.
                return sys.Repository.GetProjectByID(projectId).GetContainer(container).GetNodes("", null).Cast<KNContainerTreeNode>()
                    .Select(entry => sys.GetNodeCache().GetNode(entry.DesignNodeID, false, true))
                    .Select(block => block.LegacyObject.Document.Name + " " + block.LegacyObject.Reference + ": " + block.DisplayText)
                    .ToArray();
            }
        }
    }
}
