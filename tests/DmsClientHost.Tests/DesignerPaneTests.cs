using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using DranoTo;
using ObbeRix;
using ObteNix;
using Xunit;

namespace DmsClientHost.Tests
{
    // The ObbeRix plug-in's designer pane (082) as the DMS client example host starts it, over the DMS client's native
    // stand-in (LD_LIBRARY_PATH=build/native) and a data source with the folder Plant (1) and its map Pumps.dmx (7).
    [Collection("data source")]
    public class DesignerPaneTests : IDisposable
    {
        readonly string m_datasource = Path.Combine(Path.GetTempPath(), "designer-" + Guid.NewGuid().ToString("N"));

        public DesignerPaneTests()
        {
            Directory.CreateDirectory(Path.Combine(m_datasource, "Plant", ".docs"));
            File.WriteAllText(Path.Combine(m_datasource, "Plant", ".project"), "id=1\nname=Plant\n");
            File.WriteAllText(Path.Combine(m_datasource, "Plant", "Pumps.dmx"), "");
            File.WriteAllText(Path.Combine(m_datasource, "Plant", ".docs", "Pumps.dmx.props"), "id=7\nversion=1\nstate=out\noutuser=user\ndescription=Pump station\n");
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", m_datasource);
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("DMS_DATASOURCE", null);
            Directory.Delete(m_datasource, true);
        }

        // Mono has no WPF: the start gets as far as the pane, whose property and block-filter panels are 038's WPF controls
        [Fact]
        public void ThePluginsStartMakesThePaneInItsPlace()
        {
            TextWriter console = Console.Out;
            var said = new StringWriter();
            Console.SetOut(said);
            try
            {
                using (var window = new Form())
                    Assert.Null(DesignerPaneHost.Start(window));
            }
            finally
            {
                Console.SetOut(console);
            }
            Assert.Contains("'DmWpfControls.", said.ToString());
        }

        // the pane where the plug-in's start stops under Mono, with its Windows Forms controls and the fields its load
        // sets (OnFormLoad), opens the map as the client's Open does, for editing, then, its tab closed, read-only
        // (OpenExistingDesignMap; WPF stops it once the map's tab shows, where the pane's panels would follow the tab):
        // the map's tab takes the drop (AddNewKDMTab) and the pane stores the map (CommitKDM); the DM tables hold a block
        // type and the plug-in's document linker's type, whose blocks are of that type
        [Fact]
        public void DocumentsDroppedOnAMapOpenedForEditingBecomeBlocksLinkedToThemAndAReadOnlyMapRefusesTheDrag()
        {
            string installDir = KNSystem.GetEvsatorPath();
            Directory.CreateDirectory(Path.Combine(installDir, "Linkers"));
            File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), true);
            foreach (string doc in new[] { "Valves.dgn:8", "Pipes.dgn:9" })
            {
                File.WriteAllText(Path.Combine(m_datasource, "Plant", doc.Split(':')[0]), "");
                File.WriteAllText(Path.Combine(m_datasource, "Plant", ".docs", doc.Split(':')[0] + ".props"), "id=" + doc.Split(':')[1] + "\nversion=1\nstate=in\n");
            }
            KNSystem system = LandmarkDataMenu.Connect();
            var block = new DranoTo.NorteVo.NodeType { name = "Drawing", allowedStatus = "" };
            var linker = new KNLegacyObjectType { Name = "PWDocLinker", ClassName = KNLegacyObjectType.CLASS_PWDOC_LINKER, Type = "Linker" };
            linker.SetupData = system.GetClient().AddNodeType(ref block).ID;
            system.GetClient().AddLegacyObjectType(ref linker);
            using (var window = new Form())
                DesignerPaneHost.Start(window);

            // the map document, checked out to the user, holds a map without blocks
            KNProject plant = system.Repository.GetProjectByID("1");
            KNDocument mapDoc = system.Repository.FindProjectDocumentByName(plant, "Pumps.dmx");
            string storeId = plant.ID, name = "Pumps.dmx", docId = mapDoc.ID;
            system.Repository.GetLatestVersion(mapDoc, false);
            KNDesignMap empty = system.GetClient().AddDesignMap(ref storeId, ref name, ref docId);
            empty.Document = mapDoc;
            Assert.True(empty.Save() && empty.Commit() && 0 == mapDoc.CommitChange(""));

            var pane = (DesignerPane)FormatterServices.GetUninitializedObject(typeof(DesignerPane));
            GC.SuppressFinalize(pane);
            foreach (FieldInfo field in typeof(DesignerPane).GetFields(BindingFlags.Instance | BindingFlags.NonPublic))
                if (field.FieldType.Assembly == typeof(Control).Assembly && null != field.FieldType.GetConstructor(Type.EmptyTypes))
                    field.SetValue(pane, Activator.CreateInstance(field.FieldType));
            Set(pane, "m_knSystem", system);
            Set(pane, "m_legacyType", KNSystem.DefaultLegacyObjectType);
            var tabs = (TabControl)typeof(DesignerPane).GetField("tabControlLeftSide", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(pane);
            string datasource = Path.GetFileName(m_datasource);
            bool kdm = true;
            pane.OpenExistingDesignMap(datasource, 1, 7, false);
            var graph = (ObteNix.ObteNix)tabs.SelectedTab.Controls[0];
            // taken off: the handler that has the pane's property panel, a WPF control, follow the map's changes
            graph.DesignMapUpdate -= (ObteNix.ObteNix.DesignMapUpdateEventHandler)Delegate.CreateDelegate(typeof(ObteNix.ObteNix.DesignMapUpdateEventHandler), pane, "OnGraphUpdate");
            Control canvas = graph.Controls.Find("AddFlow1", true)[0];
            try
            {
                DesignerPaneHost.Drag(1, 8, 9);
                Assert.Equal(2, system.Repository.GetDragNDropItemCount(ref kdm));
                Assert.False(kdm);
                Assert.Equal(DragDropEffects.Copy, DesignerPaneHost.Enter(canvas));
                Drop(canvas);
                typeof(DesignerPane).GetMethod("CommitKDM", BindingFlags.Instance | BindingFlags.NonPublic, null, Type.EmptyTypes, null).Invoke(pane, null);
                system.Repository.GetLatestVersion(mapDoc, true);
                Assert.Equal(new[] { "Pipes.dgn: Pipes.dgn", "Valves.dgn: Valves.dgn" }, Blocks(new KNDesignMap(), mapDoc));

                // a document already on the map: the first commit's message, no block
                DesignerPaneHost.Drag(1, 8);
                Assert.Equal("The document Valves.dgn is already linked in this map by the block Valves.dgn.", Answered(() => Drop(canvas)));
                Assert.Equal(2, graph.DesignMap.Nodes.Count);

                DesignerPaneHost.Drag(1, 8, 7);
                Assert.Equal(2, system.Repository.GetDragNDropItemCount(ref kdm));
                Assert.True(kdm);
                tabs.TabPages.Clear();
                Assert.Null(Answered(() => pane.OpenExistingDesignMap(datasource, 1, 7, true)));
                Assert.Equal(DragDropEffects.None, DesignerPaneHost.Enter(tabs.SelectedTab.Controls[0].Controls.Find("AddFlow1", true)[0]));
            }
            finally
            {
                DesignerPaneHost.Drag(1);
                tabs.Dispose();
            }
            Assert.Equal(0, system.Repository.GetDragNDropItemCount(ref kdm));
        }

        static void Set(DesignerPane pane, string field, object value)
        {
            typeof(DesignerPane).GetField(field, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(pane, value);
        }

        // the drop as the window system hands it on where the drag entered and took it
        static void Drop(Control window)
        {
            var drop = new DragEventArgs(new DataObject(), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy);
            typeof(Control).GetMethod("OnDragDrop", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(window, new object[] { drop });
        }

        // the map's blocks as the map, opened again, holds them: their text and linked document's id
        static string[] Blocks(KNDesignMap map, KNDocument mapDoc)
        {
            Assert.True(map.Load(mapDoc));
            return map.Nodes.Cast<KNDesignMapNode>().Select(n => n.KNNode.ShortText + ": " + n.KNNode.LegacyObject.Document.Name).OrderBy(t => t).ToArray();
        }

        // what the message box that the call shows says; the box is closed
        static string Answered(System.Action call)
        {
            string said = null;
            using (var timer = new Timer { Interval = 100 })
            {
                timer.Tick += delegate
                {
                    foreach (Form box in Application.OpenForms.Cast<Form>().ToArray())
                    {
                        said = (string)box.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(box);
                        box.Close();
                    }
                };
                timer.Start();
                call();
            }
            return said;
        }

        [Fact]
        public void TheCheckInDialogOfAMapDocumentListsItAndAnswersTheButtonPressed()
        {
            using (var window = new Form())
            using (CheckInDlg dialog = DesignerPaneHost.CheckIn(window, 1, 7))
            {
                dialog.Show(window);
                Assert.Equal("Check In Dependency Map", dialog.Text);
                ListViewItem map = ((ListView)dialog.Controls.Find("listViewDMaps", true)[0]).Items[0];
                Assert.Equal("Pumps.dmx", map.Text);
                Assert.Equal("Pump station", map.SubItems[1].Text);
                ((Button)dialog.Controls.Find("buttonFree", true)[0]).PerformClick();
                Assert.Equal(DialogResult.OK, dialog.DialogResult);
                Assert.Equal(CheckInType.UNDO_CHECK_OUT, dialog.Type);
            }
        }
    }
}
