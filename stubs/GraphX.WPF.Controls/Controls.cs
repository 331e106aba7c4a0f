// Stand-in for the graph layout and drawing library's WPF controls (GraphX.WPF.Controls): a graph area that makes a
// vertex control and an edge control for each vertex and edge of its logic core's graph and places the vertices
// where the external layout puts them; the library's own drawing, routing and algorithms are not rebuilt.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GraphX.Common.Enums;
using GraphX.Controls.Models;
using GraphX.Logic.Models;
using QuikGraph;

namespace GraphX.Controls.Models
{
    public class VertexSelectedEventArgs : EventArgs
    {
        public VertexSelectedEventArgs(VertexControl vc, MouseButtonEventArgs e) { VertexControl = vc; MouseArgs = e; }
        public VertexControl VertexControl { get; private set; }
        public MouseButtonEventArgs MouseArgs { get; private set; }
    }

    public class EdgeSelectedEventArgs : EventArgs
    {
        public EdgeSelectedEventArgs(EdgeControl ec, MouseButtonEventArgs e) { EdgeControl = ec; MouseArgs = e; }
        public EdgeControl EdgeControl { get; private set; }
        public MouseButtonEventArgs MouseArgs { get; private set; }
    }

    public delegate void VertexSelectedEventHandler(object sender, VertexSelectedEventArgs args);
    public delegate void EdgeSelectedEventHandler(object sender, EdgeSelectedEventArgs args);
}

namespace GraphX.Controls
{
    public interface IGraphControl
    {
    }

    public class VertexControl : Control, IGraphControl
    {
        public VertexControl(object vertexData) { DataContext = vertexData; Vertex = vertexData; }
        public object Vertex { get; private set; }
    }

    public class EdgeControl : Control, IGraphControl
    {
        public EdgeControl(VertexControl source, VertexControl target, object edge)
        {
            Source = source; Target = target; Edge = edge; DataContext = edge;
        }
        public VertexControl Source { get; private set; }
        public VertexControl Target { get; private set; }
        public object Edge { get; private set; }
        public EdgeDashStyle DashStyle { get; set; }
        public bool ShowArrows { get; set; } = true;
        public bool ShowLabel { get; set; }
    }

    public class ZoomControl : ContentControl
    {
        public static readonly DependencyProperty ViewFinderVisibilityProperty =
            DependencyProperty.RegisterAttached("ViewFinderVisibility", typeof(Visibility), typeof(ZoomControl), new PropertyMetadata(Visibility.Collapsed));

        public static void SetViewFinderVisibility(DependencyObject d, Visibility value) { d.SetValue(ViewFinderVisibilityProperty, value); }
        public static Visibility GetViewFinderVisibility(DependencyObject d) { return (Visibility)d.GetValue(ViewFinderVisibilityProperty); }

        public double Zoom { get; set; } = 1;
        /// <summary>
        /// Only sets Zoom back to 1, whereas GraphX's ZoomToFill zooms and pans so the content
        /// fills the view.
        /// </summary>
        public void ZoomToFill() { Zoom = 1; }
    }

    public class GraphArea<TVertex, TEdge, TGraph> : Canvas, IDisposable
        where TVertex : class
        where TEdge : class, IEdge<TVertex>
        where TGraph : BidirectionalGraph<TVertex, TEdge>
    {
        public GraphArea()
        {
            VertexList = new Dictionary<TVertex, VertexControl>();
            EdgesList = new Dictionary<TEdge, EdgeControl>();
        }

        public GXLogicCore<TVertex, TEdge, TGraph> LogicCore { get; set; }
        public IDictionary<TVertex, VertexControl> VertexList { get; private set; }
        public IDictionary<TEdge, EdgeControl> EdgesList { get; private set; }
        public bool VerticesDragEnabled { get; private set; }

        public event VertexSelectedEventHandler VertexSelected;
        public event EdgeSelectedEventHandler EdgeSelected;

        /// <summary>Makes the controls of the logic core's graph and lays them out.</summary>
        public void GenerateGraph(bool generateAllEdges = true)
        {
            Children.Clear();
            VertexList.Clear();
            EdgesList.Clear();
            if (LogicCore == null || LogicCore.Graph == null) return;
            foreach (TVertex vertex in LogicCore.Graph.Vertices)
            {
                var vc = new VertexControl(vertex);
                vc.MouseDown += (s, e) => { if (VertexSelected != null) VertexSelected(this, new VertexSelectedEventArgs(vc, e)); };
                VertexList[vertex] = vc;
                Children.Add(vc);
            }
            if (generateAllEdges)
                foreach (TEdge edge in LogicCore.Graph.Edges)
                {
                    var ec = new EdgeControl(VertexList[edge.Source], VertexList[edge.Target], edge);
                    ec.MouseDown += (s, e) => { if (EdgeSelected != null) EdgeSelected(this, new EdgeSelectedEventArgs(ec, e)); };
                    EdgesList[edge] = ec;
                    Children.Add(ec);
                }
            RelayoutGraph();
        }

        /// <summary>Places the vertices where the external layout puts them.</summary>
        public void RelayoutGraph(bool generateAllEdges = false)
        {
            var layout = LogicCore == null ? null : LogicCore.ExternalLayoutAlgorithm;
            // Vertices are placed only for a Custom layout with an external algorithm set. Under
            // any other algorithm they stay unplaced, at the canvas origin after GenerateGraph,
            // whereas GraphX computes that algorithm's positions. Overlap removal and edge routing
            // settings are not applied.
            if (layout == null || LogicCore.DefaultLayoutAlgorithm != LayoutAlgorithmTypeEnum.Custom) return;
            // The layout runs on the calling thread and cannot be cancelled, whatever
            // AsyncAlgorithmCompute says; GraphX can run it in the background when that flag is
            // set.
            layout.Compute(CancellationToken.None);
            foreach (var position in layout.VertexPositions)
            {
                VertexControl vc;
                if (VertexList.TryGetValue(position.Key, out vc))
                {
                    SetLeft(vc, position.Value.X);
                    SetTop(vc, position.Value.Y);
                }
            }
        }

        public void SetEdgesDashStyle(EdgeDashStyle style) { foreach (var ec in EdgesList.Values) ec.DashStyle = style; }
        public void ShowAllEdgesArrows(bool isEnabled = true) { foreach (var ec in EdgesList.Values) ec.ShowArrows = isEnabled; }
        public void ShowAllEdgesLabels(bool isEnabled = true) { foreach (var ec in EdgesList.Values) ec.ShowLabel = isEnabled; }
        /// <summary>
        /// Only records the flag, and updateEdgesOnMove is ignored, whereas GraphX also makes each
        /// vertex control draggable.
        /// </summary>
        public void SetVerticesDrag(bool isEnabled, bool updateEdgesOnMove = false) { VerticesDragEnabled = isEnabled; }

        public List<IGraphControl> GetRelatedControls(IGraphControl ctrl, GraphControlType resultType = GraphControlType.VertexAndEdge, EdgesType edgesType = EdgesType.Out)
        {
            var vc = ctrl as VertexControl;
            var result = new List<IGraphControl>();
            if (vc == null) return result;
            var edges = EdgesList.Values.Where(ec =>
                (edgesType != EdgesType.In && ec.Source == vc) || (edgesType != EdgesType.Out && ec.Target == vc)).ToList();
            if (resultType != GraphControlType.Vertex) result.AddRange(edges);
            if (resultType != GraphControlType.Edge) result.AddRange(edges.Select(ec => ec.Source == vc ? ec.Target : ec.Source).Distinct());
            return result;
        }

        public void RemoveEdge(TEdge edgeData, bool removeEdgeFromDataGraph = false)
        {
            EdgeControl ec;
            if (EdgesList.TryGetValue(edgeData, out ec)) { Children.Remove(ec); EdgesList.Remove(edgeData); }
            if (removeEdgeFromDataGraph && LogicCore != null) LogicCore.Graph.RemoveEdge(edgeData);
        }

        public void RemoveVertex(TVertex vertexData, bool removeVertexFromDataGraph = false)
        {
            VertexControl vc;
            if (VertexList.TryGetValue(vertexData, out vc)) { Children.Remove(vc); VertexList.Remove(vertexData); }
            if (removeVertexFromDataGraph && LogicCore != null) LogicCore.Graph.RemoveVertex(vertexData);
        }

        public void Dispose()
        {
            Children.Clear();
            VertexList.Clear();
            EdgesList.Clear();
        }
    }
}
