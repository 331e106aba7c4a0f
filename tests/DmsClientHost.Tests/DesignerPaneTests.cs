using System;
using System.IO;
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
            File.WriteAllText(Path.Combine(m_datasource, "Plant", ".docs", "Pumps.dmx.props"), "id=7\nversion=1\nstate=out\ndescription=Pump station\n");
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

        // the map's graph as the pane opens a map: for editing in DesignMode, read-only in ViewOnlyMode
        // (DesignerPane.OpenExistingDesignMap); the client's document list drags a document, then it and the map
        [Fact]
        public void ADragFromTheClientsDocumentListIsTakenByAMapOpenedForEditingAndRefusedByAReadOnlyOne()
        {
            string installDir = KNSystem.GetEvsatorPath();
            Directory.CreateDirectory(Path.Combine(installDir, "Linkers"));
            File.Copy(Path.Combine(installDir, "ApplicationLinker.dll"), Path.Combine(installDir, "Linkers", "ApplicationLinker.dll"), true);
            File.WriteAllText(Path.Combine(m_datasource, "Plant", "Valves.dgn"), "");
            File.WriteAllText(Path.Combine(m_datasource, "Plant", ".docs", "Valves.dgn.props"), "id=8\nversion=1\nstate=in\n");
            KNSystem system = LandmarkDataMenu.Connect();
            KNProject plant = system.Repository.GetProjectByID("1");
            string storeId = plant.ID, name = "Pumps.dmx", docId = system.Repository.FindProjectDocumentByName(plant, "Pumps.dmx").ID;
            bool kdm = true;
            using (var graph = new ObteNix.ObteNix())
            {
                graph.SetupKNSystem(system);
                graph.DesignMap = system.GetClient().AddDesignMap(ref storeId, ref name, ref docId);
                graph.GraphMode = EnumGraphMode.DesignMode;
                graph.Show(true, false);
                Control canvas = graph.Controls.Find("AddFlow1", true)[0];
                try
                {
                    DesignerPaneHost.Drag(1, 8);
                    Assert.Equal(1, system.Repository.GetDragNDropItemCount(ref kdm));
                    Assert.False(kdm);
                    DesignerPaneHost.Drag(1, 8, 7);
                    Assert.Equal(2, system.Repository.GetDragNDropItemCount(ref kdm));
                    Assert.True(kdm);
                    Assert.Equal(DragDropEffects.Copy, DesignerPaneHost.Enter(canvas));
                    graph.GraphMode = EnumGraphMode.ViewOnlyMode;
                    Assert.Equal(DragDropEffects.None, DesignerPaneHost.Enter(canvas));
                }
                finally
                {
                    DesignerPaneHost.Drag(1);
                }
            }
            Assert.Equal(0, system.Repository.GetDragNDropItemCount(ref kdm));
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
