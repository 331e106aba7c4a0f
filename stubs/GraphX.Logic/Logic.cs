// Stand-in for the graph layout and drawing library's logic (GraphX.Logic): the logic core holding the graph and the
// chosen algorithms. Of the layouts it computes the application's own (external) one; the library's own
// algorithms are not rebuilt.
using GraphX.Common.Enums;
using GraphX.Common.Interfaces;
using QuikGraph;

namespace GraphX.Logic.Algorithms.LayoutAlgorithms
{
    public class SimpleTreeLayoutParameters : ILayoutParameters
    {
        public double LayerGap { get; set; } = 10;
        public double VertexGap { get; set; } = 10;
        public double WidthPerHeight { get; set; } = 1;
        public bool OptimizeWidthAndHeight { get; set; }
    }

    public class LayoutParameters : ILayoutParameters
    {
    }
}

namespace GraphX.Logic.Models
{
    using GraphX.Logic.Algorithms.LayoutAlgorithms;

    public class OverlapRemovalParameters : IOverlapRemovalParameters
    {
        public float HorizontalGap { get; set; } = 10;
        public float VerticalGap { get; set; } = 10;
    }

    public class AlgorithmFactory
    {
        /// <summary>
        /// Any type but Tree gets an empty LayoutParameters here; GraphX builds that algorithm's
        /// own parameter class.
        /// </summary>
        public ILayoutParameters CreateLayoutParameters(LayoutAlgorithmTypeEnum algorithmType)
        {
            return algorithmType == LayoutAlgorithmTypeEnum.Tree ? new SimpleTreeLayoutParameters() : (ILayoutParameters)new LayoutParameters();
        }
    }

    /// <summary>
    /// Holds the graph and settings but runs nothing, whereas GraphX's logic core computes the
    /// layout, overlap removal and edge routing.
    /// </summary>
    public class GXLogicCore<TVertex, TEdge, TGraph>
        where TEdge : IEdge<TVertex>
        where TGraph : BidirectionalGraph<TVertex, TEdge>
    {
        public GXLogicCore()
        {
            AlgorithmFactory = new AlgorithmFactory();
            DefaultOverlapRemovalAlgorithmParams = new OverlapRemovalParameters();
        }

        public TGraph Graph { get; set; }
        public LayoutAlgorithmTypeEnum DefaultLayoutAlgorithm { get; set; }
        public ILayoutParameters DefaultLayoutAlgorithmParams { get; set; }
        public OverlapRemovalAlgorithmTypeEnum DefaultOverlapRemovalAlgorithm { get; set; }
        public IOverlapRemovalParameters DefaultOverlapRemovalAlgorithmParams { get; set; }
        public EdgeRoutingAlgorithmTypeEnum DefaultEdgeRoutingAlgorithm { get; set; }
        public bool AsyncAlgorithmCompute { get; set; }
        public IExternalLayout<TVertex, TEdge> ExternalLayoutAlgorithm { get; set; }
        public AlgorithmFactory AlgorithmFactory { get; private set; }
    }
}
