// Stand-in for the graph layout and drawing library (GraphX.Common): the vertex and edge bases of a graph model,
// the algorithm and control enums, and the external layout contract.
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using QuikGraph;

namespace GraphX.Common.Enums
{
    public enum LayoutAlgorithmTypeEnum { Tree, SimpleRandom, Circular, FR, BoundedFR, KK, ISOM, LinLog, EfficientSugiyama, Sugiyama, CompoundFDP, Custom }
    public enum OverlapRemovalAlgorithmTypeEnum { FSA, OneWayFSA, None }
    public enum EdgeRoutingAlgorithmTypeEnum { None, SimpleER, Bundling, PathFinder }
    public enum GraphControlType { Vertex, Edge, VertexAndEdge }
    public enum EdgesType { Out, In, All }
    public enum EdgeDashStyle { Solid, Dash, Dot, DashDot, DashDotDot }
}

namespace GraphX.Common.Models
{
    public abstract class VertexBase
    {
        public long ID { get; set; } = -1;
        public int GroupId { get; set; }
        public bool SkipProcessing { get; set; }
    }

    public abstract class EdgeBase<TVertex> : IEdge<TVertex>
    {
        protected EdgeBase(TVertex source, TVertex target, double weight = 1)
        {
            Source = source;
            Target = target;
            Weight = weight;
        }

        public long ID { get; set; } = -1;
        public TVertex Source { get; set; }
        public TVertex Target { get; set; }
        public double Weight { get; set; }
    }
}

namespace GraphX.Common.Interfaces
{
    public interface ILayoutParameters
    {
    }

    public interface IOverlapRemovalParameters
    {
        float HorizontalGap { get; set; }
        float VerticalGap { get; set; }
    }

    /// <summary>A layout computed by the application: positions of the vertices.</summary>
    public interface IExternalLayout<TVertex, TEdge> where TEdge : IEdge<TVertex>
    {
        void Compute(CancellationToken cancellationToken);
        IDictionary<TVertex, Point> VertexPositions { get; }
        IDictionary<TVertex, Size> VertexSizes { get; set; }
        bool NeedVertexSizes { get; }
        bool SupportsObjectFreeze { get; }
    }
}
