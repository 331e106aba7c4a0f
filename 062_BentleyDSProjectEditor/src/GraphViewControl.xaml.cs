/*
 * Shows data-shortcut relations from the view model's filtered items as an interactive graph and
 * keeps graph selection and view-model selection in step. CreateGraph turns each relation item
 * into deduplicated vertices and edges, GreateGraphView wraps that graph in a fresh logic core,
 * and Refresh draws, lays out and zooms it. The layout last chosen by a click handler is kept in a
 * delegate and replayed whenever the graph is rebuilt, so rebuilding keeps the user's layout
 * choice. View-model events (filter, grouping, selection, hide-usage) and the include toggles all
 * lead back to Regenerate. Ctrl-clicking a vertex label opens its document or moves the main
 * window to the data shortcut.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Bentley.DSProjectEditor.GraphModel;
using GraphX.Common.Enums;
using GraphX.Controls;
using GraphX.Controls.Models;
using QuikGraph;
using Button = System.Windows.Controls.Button;
using ContextMenu = System.Windows.Controls.ContextMenu;
using MenuItem = System.Windows.Controls.MenuItem;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Interaction logic for GraphViewControl.xaml
    /// </summary>
    public partial class GraphViewControl
    {
        /// <summary>
        /// Holds the last layout handler that was applied. GreateGraphView calls it on every
        /// rebuild so the new logic core gets the same layout. Each layout click handler stores
        /// itself here.
        /// </summary>
        private RoutedEventHandler _graphLayoutSetup;
        private bool _includeProject;
        private bool _includeShortcuts;
        /// <summary>
        /// Edges and vertexes currently marked as selected.
        /// DatashortcutRelationsViewModel_SelectionChanged compares against these to decide which
        /// items to clear and which to mark.
        /// </summary>
        private List<DataEdge> _lastSelectedEdges = new List<DataEdge>();
        private List<DataVertex> _lastSelectedVertexes = new List<DataVertex>();
        public GraphViewControl(DatashortcutRelationsViewModel model)
        {
            InitializeComponent();
            // Must be assigned before GreateGraphView below, which calls this delegate. Custom
            // grid layout is the starting layout, which matches Custom.IsChecked.
            _graphLayoutSetup = Custom_Click;
            DatashortcutRelationsViewModel = model;
            DatashortcutRelationsViewModel.RequestUpdateFilter += DatashortcutRelationsViewModel_RequestUpdateFilter;
            DatashortcutRelationsViewModel.SelectionChanged += DatashortcutRelationsViewModel_SelectionChanged;
            DatashortcutRelationsViewModel.GroupingChanged += DatashortcutRelationsViewModel_GroupingChanged;
            // The hide-usage event is wired only when the main window is a MainWindow; otherwise
            // that toggle causes no regeneration here.
            var window = Application.Current.MainWindow as MainWindow;
            if (window != null)
                window.ProjectEditorViewModel.HideUsageByVersionsEventChanged += ProjectEditorViewModel_HideUsageByVersionsChanged;
            relationText.Text = model.RelationsType;
            objectNameText.Text = model.ObjectName;
            _includeProject = true;
            _includeShortcuts = true;
            Custom.IsChecked = true;
            ZoomControl.SetViewFinderVisibility(zoomctrl, Visibility.Visible);
            zoomctrl.ZoomToFill();
            // Builds the graph and applies the layout; the layout handler already calls Refresh,
            // so the graph is drawn before the explicit Refresh on the next line.
            GreateGraphView();
            Refresh();
            DataContext = this;
            (Area as RelationsGraphArea).VertexSelected += Area_VertexSelected;
            (Area as RelationsGraphArea).EdgeSelected += Area_EdgeSelected;
        }
        /// <summary>
        /// Reacts only while the custom grid layout is active. Delegate equality compares target
        /// and method, so the guard passes only when _graphLayoutSetup points at this instance's
        /// Custom_Click. Because of that, the cast on the grouping line always finds the
        /// GridAlghoritm that Custom_Click installed.
        /// </summary>
        private void DatashortcutRelationsViewModel_GroupingChanged(object sender, EventArgs e)
        {
            if (_graphLayoutSetup != new RoutedEventHandler(Custom_Click)) return;
            relationText.Text = DatashortcutRelationsViewModel.RelationsType;
            objectNameText.Text = DatashortcutRelationsViewModel.ObjectName;
            (Area.LogicCore.ExternalLayoutAlgorithm as GridAlghoritm).Grouping = DatashortcutRelationsViewModel.Grouping;
            Regenerate();
        }

        private void ProjectEditorViewModel_HideUsageByVersionsChanged(object sender, EventArgs e)
        {
            Regenerate();
        }

        /// <summary>
        /// Maps the view model's selected relation items to graph items and changes IsSelected only
        /// where the state differs. Example: with A,B previously selected and B,C now selected, B
        /// lands in the intersection and is left as is, A is cleared and C is set, and the stored
        /// selection becomes C,B.
        /// </summary>
        private void DatashortcutRelationsViewModel_SelectionChanged(object sender, EventArgs e)
        {
            var newLast = new List<DataVertex>();
            var newLastEd = new List<DataEdge>();
            foreach (var relInfo in DatashortcutRelationsViewModel.Selection)
            {
                // A relation item can own several vertexes, for example a source drawing, a master
                // drawing, a shortcut and a project. Every vertex whose RelationViewItem matches
                // is collected.
                newLast.AddRange(Area.VertexList.Keys.Where(v => v.RelationViewItem == relInfo));
                newLastEd.AddRange(Area.EdgesList.Keys.Where(ed => ed.RelationViewItem == relInfo));
            }
            // An edge's end vertexes are highlighted with it even when they belong to a different
            // relation item. The checks stop them from being added twice.
            foreach (var ed in newLastEd)
            {
                if (!newLast.Contains(ed.Source))
                    newLast.Add(ed.Source);
                if (!newLast.Contains(ed.Target))
                    newLast.Add(ed.Target);
            }
            // Items in both the old and new selection are taken out of both lists, so the loops
            // below neither clear nor re-set them.
            var dv = newLast.Intersect(_lastSelectedVertexes).ToList();
            var de = newLastEd.Intersect(_lastSelectedEdges).ToList();
            foreach (var v in dv)
            {
                newLast.Remove(v);
                _lastSelectedVertexes.Remove(v);
            }
            foreach (var ed in de)
            {
                newLastEd.Remove(ed);
                _lastSelectedEdges.Remove(ed);
            }
            foreach (var ed in _lastSelectedEdges)
                ed.IsSelected = false;
            foreach (var ed in _lastSelectedVertexes)
                ed.IsSelected = false;
            foreach (var ed in newLastEd)
                ed.IsSelected = true;
            foreach (var v in newLast)
                v.IsSelected = true;
            // The kept intersection is added back, so the stored lists hold the whole current
            // selection for the next comparison.
            _lastSelectedEdges = newLastEd.Concat(de).ToList();
            _lastSelectedVertexes = newLast.Concat(dv).ToList();
        }

        private void DatashortcutRelationsViewModel_RequestUpdateFilter(object sender, EventArgs e)
        {
            Regenerate();
        }

        /// <summary>
        /// A left-button click on an edge selects exactly that edge's relation item. The view model
        /// then raises SelectionChanged, which brings the highlight back here.
        /// </summary>
        private void Area_EdgeSelected(object sender, EdgeSelectedEventArgs args)
        {
            if (args.MouseArgs.LeftButton == MouseButtonState.Pressed)
                if (args.EdgeControl.DataContext is DataEdge ed)
                {
                    DatashortcutRelationsViewModel.Selection = new List<RelationViewItem>() { ed.RelationViewItem };
                }
        }

        /// <summary>
        /// A left click selects every filtered relation item that shares the clicked vertex's
        /// identity: shortcut GUID, master ODMAID, source ODMAID or project ID. A right click
        /// instead builds a one-item context menu for pruning the graph.
        /// </summary>
        private void Area_VertexSelected(object sender, VertexSelectedEventArgs args)
        {
            if (args.MouseArgs.LeftButton == MouseButtonState.Pressed)
            {
                if (args.VertexControl.DataContext is DataVertex v)
                {
                    if (v.IsDataShortcut)
                        DatashortcutRelationsViewModel.Selection =
                            DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.DsInfo.Guid == v.RelationViewItem.DsInfo.Guid).ToList();
                    else
                    if (v.IsMasterDocument)
                        DatashortcutRelationsViewModel.Selection =
                            DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.MasterOdmaid == v.RelationViewItem.MasterOdmaid).ToList();
                    else
                    if (v.IsSourceDocument)
                        DatashortcutRelationsViewModel.Selection =
                            DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.SourceOdmaid == v.RelationViewItem.SourceOdmaid).ToList();
                    // This check stands outside the else chain above it. When it matches, its
                    // selection replaces any selection set earlier in this handler.
                    if (v.IsProject)
                        DatashortcutRelationsViewModel.Selection =
                            DatashortcutRelationsViewModel.FilteredItems.Where(ri => ri.DsProject.ID == v.RelationViewItem.DsProject.ID).ToList();
                }
            }
            else
            if (args.MouseArgs.RightButton == MouseButtonState.Pressed)
            {
                // The menu is rebuilt on every right click. Tag carries the clicked vertex control
                // to MenuItem_RemoveOthers.
                args.VertexControl.ContextMenu = new ContextMenu();
                var menuItem = new MenuItem { Header = Localisation.GraphViewControl_Area_VertexSelected_Clean_not_linked_items, Tag = args.VertexControl };
                menuItem.Click += MenuItem_RemoveOthers;
                args.VertexControl.ContextMenu.Items.Add(menuItem);
                args.VertexControl.ContextMenu.IsOpen = true;
            }
        }
        public DatashortcutRelationsViewModel DatashortcutRelationsViewModel { get; private set; }

        private void Regenerate()
        {
            GreateGraphView();
            Refresh();
        }
        /// <summary>
        /// Every assignment rebuilds the whole graph, even when the value does not change.
        /// </summary>
        public bool IncludeProject
        {
            get { return _includeProject; }
            set
            {
                _includeProject = value;
                Regenerate();
            }
        }
        public bool IncludeShortcuts
        {
            get { return _includeShortcuts; }
            set
            {
                _includeShortcuts = value;
                Regenerate();
            }
        }
        /// <summary>
        /// Builds a fresh graph from FilteredItems. The dictionaries make each source file, master
        /// file, shortcut and project a single vertex, owned by the first relation item that
        /// introduced it. Source and master vertexes share one dictionary, so a master ODMAID that
        /// equals an earlier source path reuses that vertex rather than creating a new one.
        /// </summary>
        private RelationsGraph CreateGraph()
        {
            var model = DatashortcutRelationsViewModel;
            var areaGraph = new RelationsGraph();
            var shortcutsAdded = new Dictionary<string, DataVertex>();
            var fileslAdded = new Dictionary<string, DataVertex>();
            var projectsAdded = new Dictionary<string, DataVertex>();


            foreach (var relInfo in model.FilteredItems)
            {
                DataVertex srcFileVertex = null;
                DataVertex mstFileVertex = null;
                DataVertex dsVertex = null;
                DataVertex prVertex = null;
                // Source file vertexes are keyed by relative path. A vertex is marked broken when
                // its moniker is empty or equals the localised undefined text.
                if (!String.IsNullOrEmpty(relInfo.SourceRelPath))
                    if (!fileslAdded.TryGetValue(relInfo.SourceRelPath, out srcFileVertex))
                    {
                        var v = new DataVertex
                        {
                            Text = relInfo.SourceName,
                            ToolTipHeader = Localisation.Source_Drawing,
                            ToolTipText = relInfo.SourceMoniker,
                            IsSourceDocument = true,
                            IsBroken = String.IsNullOrEmpty(relInfo.SourceMoniker) || relInfo.SourceMoniker == Localisation._undefined_,
                            RelationViewItem = relInfo
                        };
                        fileslAdded.Add(relInfo.SourceRelPath, v);
                        areaGraph.AddVertex(v);
                        srcFileVertex = v;
                    }
                if (!String.IsNullOrEmpty(relInfo.MasterOdmaid))
                    if (!fileslAdded.TryGetValue(relInfo.MasterOdmaid, out mstFileVertex))
                    {
                        var v = new DataVertex
                        {
                            Text = relInfo.MasterName,
                            ToolTipHeader = Localisation.Master_Drawing,
                            ToolTipText = relInfo.MasterMoniker,
                            IsMasterDocument = true,
                            RelationViewItem = relInfo
                        };
                        fileslAdded.Add(relInfo.MasterOdmaid, v);
                        areaGraph.AddVertex(v);
                        mstFileVertex = v;
                    }
                // With shortcuts included, dsVertex is never null after this block. The
                // shortcut-edge code below depends on that.
                if (IncludeShortcuts)
                    if (!shortcutsAdded.TryGetValue(relInfo.GetIdString(), out dsVertex))
                    {
                        var v = new DataVertex
                        {
                            Text = relInfo.DataShortcutName,
                            ToolTipHeader = Localisation.Data_Shortcut,
                            ToolTipText =
                        "'" + relInfo.DataShortcutName + "' - " + DatashortcutTypeToStringConverter.Convert(relInfo.DsInfo.Type) + DatashortcutExtenstions.FolderUISuffix(relInfo),
                            IsDataShortcut = true,
                            IsBroken = relInfo.DsInfo.Type == CivilDataShortcut.DataShortcutType.Undefined,
                            RelationViewItem = relInfo
                        };
                        shortcutsAdded.Add(relInfo.GetIdString(), v);
                        areaGraph.AddVertex(v);
                        dsVertex = v;
                    }
                // With projects included, prVertex is always set. The project edge further down is
                // only added when shortcuts are also included, so it always has both ends.
                if (IncludeProject)
                    if (!projectsAdded.TryGetValue(relInfo.DsProject.ODMAID, out prVertex))
                    {
                        var v = new DataVertex
                        {
                            Text = relInfo.DsProject.Name,
                            ToolTipHeader = Localisation.Project,
                            ToolTipText =
                                "'" + relInfo.DsProject.Name + "'" + DatashortcutExtenstions.GetVersionSuffix(relInfo.DsProject.ODMAID) +
                                (relInfo.DsProject.Description != "" ? "\n" + relInfo.DsProject.Description : ""),
                            IsProject = true,
                            RelationViewItem = relInfo
                        };
                        projectsAdded.Add(relInfo.DsProject.ODMAID, v);
                        areaGraph.AddVertex(v);
                        prVertex = v;
                    }

                // With shortcuts shown, each relation item yields shortcut→source and
                // master→shortcut edges. Without them, master and source are linked directly, and
                // only when both exist.
                if (IncludeShortcuts)
                {
                    if (srcFileVertex != null)
                        areaGraph.AddEdge(new DataEdge(dsVertex, srcFileVertex, 1)
                        {
                            Text = Localisation.Data_Shortcut_Source_for__ + relInfo.DataShortcutName,
                            ToSource = true,
                            RelationViewItem = relInfo
                        });

                    if (mstFileVertex != null)
                        areaGraph.AddEdge(new DataEdge(mstFileVertex, dsVertex, 1)
                        {
                            Text = Localisation.Data_Shortcut_Reference_to__ + relInfo.DataShortcutName,
                            ToMaster = true,
                            RelationViewItem = relInfo
                        });
                }
                else
                if (mstFileVertex != null && srcFileVertex != null)
                {
                    // Duplicate relation items add one more edge each time, because edges are not
                    // deduplicated the way vertexes are.
                    areaGraph.AddEdge(new DataEdge(mstFileVertex, srcFileVertex, 1)
                    {
                        Text = Localisation.Data_Shortcut_Reference_via__ + relInfo.DataShortcutName,
                        ToMaster = true,
                        RelationViewItem = relInfo
                    });
                }

                if (IncludeProject && IncludeShortcuts)
                    areaGraph.AddEdge(new DataEdge(dsVertex, prVertex, 1)
                    {
                        Text = Localisation.Data_Shortcut__ + relInfo.DataShortcutName + Localisation._contained_In_Project,
                        ToProject = true,
                        RelationViewItem = relInfo
                    });

                // Bounded layout needs at least two vertexes. The flag is only updated inside the
                // loop, so an empty FilteredItems leaves it unchanged.
                Bounded.IsEnabled = areaGraph.VertexCount > 1;
            }
            return areaGraph;
        }

        /// <summary>
        /// Draws the current logic core's graph, lays it out again, restyles all edges as solid
        /// with arrows and hidden labels, and zooms to fit. Every path that changes the graph or
        /// layout ends here.
        /// </summary>
        private void Refresh()
        {
            Area.GenerateGraph(true);
            Area.RelayoutGraph(true);
            Area.SetEdgesDashStyle(EdgeDashStyle.Solid);
            Area.ShowAllEdgesArrows();
            Area.ShowAllEdgesLabels(false);
            zoomctrl.ZoomToFill();
        }

        /// <summary>
        /// Replaces the logic core instead of editing it, so layout settings from earlier clicks
        /// are lost until _graphLayoutSetup replays the stored handler. FSA overlap removal keeps
        /// 20-unit gaps between vertexes.
        /// </summary>
        private void GreateGraphView()
        {
            var logicCore = new RelationsLogicCore { Graph = CreateGraph() };
            logicCore.DefaultOverlapRemovalAlgorithm = GraphX.Common.Enums.OverlapRemovalAlgorithmTypeEnum.FSA;
            logicCore.DefaultOverlapRemovalAlgorithmParams.HorizontalGap = 20;
            logicCore.DefaultOverlapRemovalAlgorithmParams.VerticalGap = 20;
            // Layout runs synchronously, so Refresh's following steps and the zoom operate on
            // finished positions.
            logicCore.AsyncAlgorithmCompute = false;
            Area.LogicCore = logicCore;
            // Both arguments are null, which the layout handlers never read.
            _graphLayoutSetup(null, null);
            Area.SetVerticesDrag(true, true);
        }
        public void Dispose()
        {
            Area.Dispose();
        }
        private void gg_but_relayout_Click(object sender, RoutedEventArgs e)
        {
            Refresh();
        }
        /// <summary>
        /// Keeps only the clicked vertex, its directly related vertexes and the edges touching it.
        /// Everything else is removed from the logic graph and from the visual area before Refresh.
        /// </summary>
        private void MenuItem_RemoveOthers(object sender, RoutedEventArgs routedEventArgs)
        {
            {
                if (!(sender is MenuItem menuItem)) return;
                if (!(menuItem.Tag is VertexControl vertex)) return;
                List<EdgeControl> rrelated = Area.GetRelatedControls(vertex, GraphControlType.Edge, EdgesType.All).OfType<EdgeControl>().ToList();
                List<VertexControl> srelated = Area.GetRelatedControls(vertex, GraphControlType.Vertex, EdgesType.All).OfType<VertexControl>().ToList();

                // The lists are copied with ToList because removing from the area changes
                // EdgesList and VertexList during the loop.
                foreach (var desEdge in Area.EdgesList.ToList())
                {
                    if (!rrelated.Contains(desEdge.Value))
                    {
                        Area.LogicCore.Graph.RemoveEdge(desEdge.Key);
                        Area.RemoveEdge(desEdge.Key, false);
                    }
                }

                foreach (var desVertex in Area.VertexList.ToList())
                {
                    // Skips the vertex when it is related or is the clicked vertex itself; every
                    // other vertex is removed.
                    if (!(!srelated.Contains(desVertex.Value) && !Equals(desVertex.Value, vertex))) continue;
                    Area.LogicCore.Graph.RemoveVertex(desVertex.Key);
                    Area.RemoveVertex(desVertex.Key, false);
                }
                Refresh();
            }

        }

        /// <summary>
        /// Switches to the built-in tree layout, which requires clearing the external algorithm.
        /// The cast expects the factory to return simple-tree parameters for the Tree type. The
        /// handler stores itself so rebuilds reuse this layout.
        /// </summary>
        private void Tree_Click(object sender, RoutedEventArgs e)
        {
            var logic = Area.LogicCore;
            logic.DefaultLayoutAlgorithm = GraphX.Common.Enums.LayoutAlgorithmTypeEnum.Tree;
            logic.DefaultEdgeRoutingAlgorithm = GraphX.Common.Enums.EdgeRoutingAlgorithmTypeEnum.None;
            logic.ExternalLayoutAlgorithm = null;
            logic.DefaultLayoutAlgorithmParams = logic.AlgorithmFactory.CreateLayoutParameters(GraphX.Common.Enums.LayoutAlgorithmTypeEnum.Tree);
            var treeParams = (GraphX.Logic.Algorithms.LayoutAlgorithms.SimpleTreeLayoutParameters)logic.DefaultLayoutAlgorithmParams;
            treeParams.LayerGap = 120;
            treeParams.VertexGap = 70;
            treeParams.WidthPerHeight = 2;
            treeParams.OptimizeWidthAndHeight = true;
            _graphLayoutSetup = Tree_Click;
            Refresh();
        }

        /// <summary>
        /// Circular and bounded layouts have no tuned parameters. Only the algorithm type changes
        /// and the handler is stored for replay.
        /// </summary>
        private void Circular_Click(object sender, RoutedEventArgs e)
        {
            var logic = Area.LogicCore;
            logic.DefaultLayoutAlgorithm = GraphX.Common.Enums.LayoutAlgorithmTypeEnum.Circular;
            logic.DefaultEdgeRoutingAlgorithm = GraphX.Common.Enums.EdgeRoutingAlgorithmTypeEnum.None;
            logic.ExternalLayoutAlgorithm = null;
            _graphLayoutSetup = Circular_Click;
            Refresh();
        }

        private void Bounded_Click(object sender, RoutedEventArgs e)
        {
            var logic = Area.LogicCore;
            logic.DefaultLayoutAlgorithm = GraphX.Common.Enums.LayoutAlgorithmTypeEnum.BoundedFR;
            logic.DefaultEdgeRoutingAlgorithm = GraphX.Common.Enums.EdgeRoutingAlgorithmTypeEnum.None;
            logic.ExternalLayoutAlgorithm = null;
            _graphLayoutSetup = Bounded_Click;
            Refresh();
        }

        /// <summary>
        /// Installs a new grid algorithm on the current graph with the view model's grouping.
        /// Because GreateGraphView replaces the graph, this handler must run again after each
        /// rebuild to bind to the new graph.
        /// </summary>
        private void Custom_Click(object sender, RoutedEventArgs e)
        {
            var logic = Area.LogicCore;
            logic.DefaultLayoutAlgorithm = GraphX.Common.Enums.LayoutAlgorithmTypeEnum.Custom;
            logic.ExternalLayoutAlgorithm = new GridAlghoritm(logic.Graph) { Grouping = DatashortcutRelationsViewModel.Grouping };
            logic.DefaultEdgeRoutingAlgorithm = GraphX.Common.Enums.EdgeRoutingAlgorithmTypeEnum.None;
            _graphLayoutSetup = Custom_Click;
            Refresh();
        }

        /// <summary>
        /// Only Ctrl plus left click on a TextBlock tagged with a DataVertex does anything.
        /// Documents and projects are opened through their monikers with Process.Start.
        /// </summary>
        private void vertexLink_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (Keyboard.Modifiers != ModifierKeys.Control)
                return;
            if (!(sender is System.Windows.Controls.TextBlock tb))
                return;
            if (!(tb.Tag is DataVertex vertex))
                return;
            if (vertex.IsMasterDocument)
            {
                System.Diagnostics.Process.Start(vertex.RelationViewItem.MasterMoniker);
                return;
            }
            if (vertex.IsSourceDocument)
            {
                System.Diagnostics.Process.Start(vertex.RelationViewItem.SourceMoniker);
                return;
            }
            if (vertex.IsProject)
            {
                // The project is looked up among the collector's source project view models by
                // reference equality. When no match is found, nothing opens.
                ProjectViewModel prjModel = 
                    DatashortcutRelationsViewModel.Collector.SourceProjectViewModels.FirstOrDefault
                        (vm => vm.Project == vertex.RelationViewItem.DsProject);
                if (prjModel != null)
                    System.Diagnostics.Process.Start(prjModel.Document.Moniker);
                return;
            }

            if (vertex.IsDataShortcut)
            {
                var dsInfo = vertex.RelationViewItem.DsInfo;
                var editorViewModel = ((MainWindow)Application.Current.MainWindow).ProjectEditorViewModel;
                // Selects the opened project that owns the shortcut, then finds the shortcut row
                // by GUID in the main grid, scrolls to it and switches to project view if needed.
                // The selected project's popup is closed at the end.
                editorViewModel.SelectedNode = editorViewModel.OpenedProjects.FirstOrDefault(p => p.ProjectModel.Project == dsInfo.Project);
                var dsvm = editorViewModel.DatashortcutList.FirstOrDefault(dsvm_ => dsvm_.DataShortcut != null && dsvm_.DataShortcut.Guid == dsInfo.Guid);
                if (dsvm != null)
                {
                    ((MainWindow)Application.Current.MainWindow).DataGrid.SelectedItem = dsvm;
                    ((MainWindow)Application.Current.MainWindow).DataGrid.ScrollIntoView(dsvm);
                    if (!editorViewModel.ProjectView)
                        editorViewModel.ProjectView = true;
                }
                if (editorViewModel.SelectedNode != null)
                    editorViewModel.SelectedNode.IsPopupOpened = false;
                return;
            }
        }

        /// <summary>
        /// Draws once more after the control is loaded, so zoom-to-fill uses the control's real
        /// size.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Refresh();
        }
    }
}
