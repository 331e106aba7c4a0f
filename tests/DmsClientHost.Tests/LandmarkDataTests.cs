using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using DmxImportExport;
using DranoTo;
using Xunit;

namespace DmsClientHost.Tests
{
    // The landmark data wizards (052) as the DMS client example host opens them from its menu, over the DMS client's
    // native stand-ins (LD_LIBRARY_PATH=build/native, MONO_IOMAP=all) and a data source of its own; under Xvfb.
    [Collection("data source")]
    public class LandmarkDataTests : IDisposable
    {
        readonly string m_root = Path.Combine(Path.GetTempPath(), "landmarks-" + Guid.NewGuid().ToString("N"));

        public LandmarkDataTests()
        {
            string installDir = KNSystem.GetEvsatorPath();
            Directory.CreateDirectory(Path.Combine(installDir, "Linkers"));
            File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), true);
            foreach (var folder in new[] { "Plant:1", "Copy:2" })
            {
                string[] f = folder.Split(':');
                Directory.CreateDirectory(Path.Combine(m_root, "ds", f[0]));
                File.WriteAllText(Path.Combine(m_root, "ds", f[0], ".project"), "id=" + f[1] + "\nname=" + f[0] + "\n");
            }
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", Path.Combine(m_root, "ds"));
            Environment.SetEnvironmentVariable("DMS_WORKDIR", Path.Combine(m_root, "work"));
        }

        public void Dispose()
        {
            // the next test is a new run of the program: the process's block cache forgets this data source's blocks
            new KNSystem().GetNodeCache().ClearCache();
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Environment.SetEnvironmentVariable("DMS_WORKDIR", null);
            Directory.Delete(m_root, true);
        }

        // runs the menu command, whose wizard is modal, and clicks through the wizard on the UI thread; a message box
        // that the wizard opens gets the answer, or, with none, fails the test (it is closed, so that the test ends);
        // keeps what the boxes asked
        static string RunWizard(System.Action menuCommand, System.Action<WizardForm> clickThrough, DialogResult answer = DialogResult.None)
        {
            s_asked = "";
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            var watch = new System.Windows.Forms.Timer { Interval = 200 };
            Exception failure = null;
            timer.Tick += delegate
            {
                WizardForm wizard = Application.OpenForms.OfType<WizardForm>().FirstOrDefault();
                if (wizard == null)
                    return;
                timer.Stop();
                try { clickThrough(wizard); }
                catch (Exception e) { failure = failure ?? e; }
                wizard.Close();
            };
            watch.Tick += delegate
            {
                foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => !(f is WizardForm)).ToArray())
                {
                    // Mono's message box keeps its text in a field of its own
                    var text = box.GetType().GetField("msgbox_text", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                    string said = (string)(text != null ? text.GetValue(box) : box.Text);
                    if (DialogResult.None == answer)
                    {
                        failure = failure ?? new Exception("The wizard said: " + said);
                        box.Close();
                    }
                    else
                    {
                        s_asked += said;
                        box.DialogResult = answer;
                    }
                }
            };
            timer.Start();
            watch.Start();
            menuCommand();
            timer.Dispose();
            watch.Dispose();
            if (failure != null)
                throw failure;
            return s_asked;
        }

        static string s_asked;

        static void Click(WizardForm wizard, string button)
        {
            ((Button)wizard.CurrentPage.Controls.Find(button, true)[0]).PerformClick();
        }

        static void WaitFor(Func<bool> done)
        {
            for (int i = 0; i < 300 && !done(); i++)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            Assert.True(done());
        }

        [Fact]
        public void AFoldersLandmarkDataIsExportedAndImportedIntoAnotherFolder()
        {
            KNSystem system = LandmarkDataMenu.Connect();
            Assert.True(system.GetClient().IsConnected);

            KNDesignMap map = AddDesignMap(system, m_root);
            KNDocument mapDoc = map.Document;
            KNProject plant = system.Repository.GetProjectByID("1");
            AddBlock(system, map, null);
            Assert.True(map.Save(Path.Combine(m_root, "ds", "Plant", "Pumps.dmx")));
            Assert.Single(LandmarkDataMenu.DesignMaps(system, plant));

            // the file named on the settings page, which its Browse (the client's file dialog) completes in the data source
            string target = Path.Combine(m_root, "ds", "landmarks.xdmx");
            RunWizard(() => LandmarkDataMenu.Export(system, 1), wizard =>
            {
                ((ExportProcessor)wizard.Processor).m_strTargetFilename = "landmarks";
                wizard.btnNext.PerformClick();
                Click(wizard, "btnBrowse");
                Assert.Equal(target, ((ExportProcessor)wizard.Processor).m_strTargetFilename);
                wizard.btnNext.PerformClick();
                wizard.btnNext.PerformClick();
                WaitFor(() => ((ExportProcessor)wizard.Processor).DataIsCollected && wizard.btnNext.Enabled);
                wizard.btnNext.PerformClick();
                WaitFor(() => !wizard.btnCancel.Enabled);   // done exporting
            });
            Assert.Contains("Pumps", File.ReadAllText(target));

            // into the folder Copy: the map becomes a design map there, with the folder's archived documents
            string shown = "";   // what the import page's status line showed
            RunWizard(() => LandmarkDataMenu.Import(system, 2), wizard =>
            {
                ((ImportProcessor)wizard.Processor).m_filePath = "landmarks";
                wizard.btnNext.PerformClick();
                Click(wizard, "btnBrowseImportFile");
                Assert.Equal(target, ((ImportProcessor)wizard.Processor).m_filePath);
                wizard.btnNext.PerformClick();
                Control status = wizard.CurrentPage.Controls.Find("lblCurrentStatus", true)[0];
                status.TextChanged += delegate { shown += status.Text + "|"; };
                WaitFor(() => !wizard.btnCancel.Enabled);   // done importing
                Assert.Contains("|    Block: P-101|        Mapname: Pumps", shown);   // the status line's texts, indented
                Assert.Equal("Done.", wizard.CurrentPage.Controls.Find("lblCurrentStatus", true)[0].Text);
            });
            KNProject copy = system.Repository.GetProjectByID("2");
            KNDocument imported = LandmarkDataMenu.DesignMaps(system, copy).Single();
            Assert.NotEqual(mapDoc.ID, imported.ID);
            Assert.False(system.Repository.IsDocCheckedOutToMe(imported));
            Assert.Equal(0, system.Repository.GetLatestVersion(imported, true));
            Assert.Equal(KNDesignMapLoadStatus.Valid, new KNDesignMap().LoadAntTestStatus(imported));
        }

        // a design map in the folder Plant, as the dependency tools create one
        static KNDesignMap AddDesignMap(KNSystem system, string root)
        {
            File.WriteAllText(Path.Combine(root, "ds", "Plant", "Pumps.dmx"), "");
            KNProject plant = system.Repository.GetProjectByID("1");
            KNDocument mapDoc = system.Repository.FindProjectDocumentByName(plant, "Pumps.dmx");
            string storeId = plant.ID, name = "Pumps.dmx", docId = mapDoc.ID;
            KNDesignMap map = system.GetClient().AddDesignMap(ref storeId, ref name, ref docId);
            map.Document = mapDoc;
            return map;
        }

        // a block on the map, as a new block comes (no status), linked to an object of the document where one is given
        static void AddBlock(KNSystem system, KNDesignMap map, KNDocument linked)
        {
            var requirement = new DranoTo.NorteVo.NodeType { name = "Requirement", allowedStatus = "" };
            map.Nodes.Add(system.GetClient().AddNodeType(ref requirement), false);
            KNNode block = map.Nodes[0].KNNode;
            block.ShortText = "P-101";
            block.DisplayText = "Pump P-101";
            if (linked != null)
            {
                var linkerType = new KNLegacyObjectType { Name = "ApplicationLinker", ClassName = "ApplicationLinker.ApplicationLinker", Type = "Linker" };
                block.LegacyObject = new KNLegacyObject { Reference = "P-101", Document = linked, LegacyObjectType = system.GetClient().AddLegacyObjectType(ref linkerType) };
            }
            Assert.True(block.CreateNewVersion(false, new System.Collections.ArrayList()));
        }

        [Fact]
        public void AnExportWithAMissingDocumentAsksTheUserAndGoesOnOnlyOnYes()
        {
            KNSystem system = LandmarkDataMenu.Connect();
            // the map's block stands for an object of a drawing that has since been deleted from the data source
            File.WriteAllText(Path.Combine(m_root, "ds", "Plant", "pumps.dgn"), "dgn");
            KNDesignMap map = AddDesignMap(system, m_root);
            AddBlock(system, map, system.Repository.FindProjectDocumentByName(system.Repository.GetProjectByID("1"), "pumps.dgn"));
            Assert.True(map.Save(Path.Combine(m_root, "ds", "Plant", "Pumps.dmx")));
            File.Delete(Path.Combine(m_root, "ds", "Plant", "pumps.dgn"));
            File.Delete(Path.Combine(m_root, "ds", "Plant", ".docs", "pumps.dgn.props"));

            string target = Path.Combine(m_root, "landmarks.xdmx");
            foreach (DialogResult answer in new[] { DialogResult.No, DialogResult.Yes })
            {
                string asked = RunWizard(() => LandmarkDataMenu.Export(system, 1), wizard =>
                {
                    ((ExportProcessor)wizard.Processor).m_strTargetFilename = target;
                    wizard.btnNext.PerformClick();
                    wizard.btnNext.PerformClick();
                    WaitFor(() => s_asked != "");   // the question comes once the data is collected
                    if (DialogResult.No == answer)
                    {
                        WaitFor(() => !wizard.Visible);   // stopped
                        return;
                    }
                    WaitFor(() => wizard.btnNext.Enabled);
                    wizard.btnNext.PerformClick();
                    WaitFor(() => !wizard.btnCancel.Enabled);   // done exporting
                }, answer);
                Assert.Contains("linked documents are missing", asked);
                Assert.Equal(DialogResult.Yes == answer, File.Exists(target));
            }
            Assert.Contains("P-101", File.ReadAllText(target));
        }

        // texts shown as the wizard's resources mark them up: a line break for <BR>, an indent for <IND>; the banner's {0}
        // the wizard's title
        [Fact]
        public void TheImportWizardShowsItsTextsMarkupAndBannerAsText()
        {
            KNSystem system = LandmarkDataMenu.Connect();
            RunWizard(() => LandmarkDataMenu.Import(system, 2), wizard =>
            {
                string welcome = string.Join("|", Texts(wizard));
                Assert.DoesNotContain("<BR>", welcome);
                Assert.DoesNotContain("<IND>", welcome);
                Assert.Contains("details :  " + Environment.NewLine + Environment.NewLine + "            1. .exp.xml" + Environment.NewLine + "            2.", welcome);
                wizard.btnNext.PerformClick();
                Assert.Contains("Define the import settings.", Texts(wizard));
                Assert.Contains("(Import Landmark Data)", Texts(wizard));
            });
        }

        static string[] Texts(Control control)
        {
            return new[] { control.Text }.Concat(control.Controls.Cast<Control>().SelectMany(Texts)).ToArray();
        }

        [Fact]
        public void AnExportOfADocumentOutsideTheFolderAsksWithLineBreaksNotMarks()
        {
            KNSystem system = LandmarkDataMenu.Connect();
            // the map's block stands for an object of a drawing of the folder Copy, another root than the exported Plant
            File.WriteAllText(Path.Combine(m_root, "ds", "Copy", "pumps.dgn"), "dgn");
            KNDesignMap map = AddDesignMap(system, m_root);
            AddBlock(system, map, system.Repository.FindProjectDocumentByName(system.Repository.GetProjectByID("2"), "pumps.dgn"));
            Assert.True(map.Save(Path.Combine(m_root, "ds", "Plant", "Pumps.dmx")));
            string asked = RunWizard(() => LandmarkDataMenu.Export(system, 1), wizard =>
            {
                ((ExportProcessor)wizard.Processor).m_strTargetFilename = Path.Combine(m_root, "landmarks.xdmx");
                wizard.btnNext.PerformClick();
                wizard.btnNext.PerformClick();
                WaitFor(() => ((ExportProcessor)wizard.Processor).DataIsCollected && wizard.btnNext.Enabled);
                wizard.btnNext.PerformClick();
                WaitFor(() => s_asked != "");
            }, DialogResult.No);
            Assert.Contains("The document path 'pumps.dgn (Copy", asked);
            Assert.EndsWith("subsequent import operation. " + Environment.NewLine, asked);
        }

        [Fact]
        public void AFolderWithoutDesignMapsIsNotExported()
        {
            KNSystem system = LandmarkDataMenu.Connect();
            Exception said = Assert.Throws<Exception>(() => RunWizard(() => LandmarkDataMenu.Export(system, 2), wizard =>
            {
                ((ExportProcessor)wizard.Processor).m_strTargetFilename = Path.Combine(m_root, "empty.xdmx");
                wizard.btnNext.PerformClick();
                wizard.btnNext.PerformClick();
                WaitFor(() => !wizard.Visible);
            }));
            Assert.Contains("There is no dependency map to export.", said.Message);
        }
    }
}
