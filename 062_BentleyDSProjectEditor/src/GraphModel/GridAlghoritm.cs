/*
 * Lays out the graph as columns of vertices. Compute groups vertices into columns by kind, orders
 * the columns by number and sorts each column by vertex text. It stacks each column's vertices
 * downward with RowGap between them, and each column's width is its widest vertex plus ColumnGap.
 * Sizes come from VertexSizes, which the layout asks for, with a fixed default when a size is
 * missing.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using Bentley.DSProjectEditor.GraphModel;
using GraphX.Common.Interfaces;
using QuikGraph;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// The graph view's own layout: one column for each kind of vertex, the grouping's kind first (master drawings,
    /// source drawings, projects or data shortcuts), the vertices of a column one under the other.
    /// </summary>
    public class GridAlghoritm : IExternalLayout<DataVertex, DataEdge>
    {
        private const double ColumnGap = 80;
        private const double RowGap = 20;
        /// <summary>
        /// Used for any vertex without a measured size, including when VertexSizes is null.
        /// </summary>
        private static readonly Size DefaultSize = new Size(150, 30);
        private readonly BidirectionalGraph<DataVertex, DataEdge> _graph;

        public GridAlghoritm(BidirectionalGraph<DataVertex, DataEdge> graph)
        {
            _graph = graph;
            VertexPositions = new Dictionary<DataVertex, Point>();
        }

        public Grouping Grouping { get; set; }
        public IDictionary<DataVertex, Point> VertexPositions { get; private set; }
        public IDictionary<DataVertex, Size> VertexSizes { get; set; }
        /// <summary>
        /// Asks the caller to fill VertexSizes before Compute, so that columns and rows are spaced
        /// by real sizes.
        /// </summary>
        public bool NeedVertexSizes { get { return true; } }
        public bool SupportsObjectFreeze { get { return false; } }

        public void Compute(CancellationToken cancellationToken)
        {
            // Cleared first, so vertices removed from the graph keep no old positions.
            VertexPositions.Clear();
            double x = 0;
            foreach (var column in _graph.Vertices.GroupBy(ColumnOf).OrderBy(g => g.Key))
            {
                double y = 0, width = 0;
                foreach (DataVertex vertex in column.OrderBy(v => v.Text))
                {
                    cancellationToken.ThrowIfCancellationRequested();
                    Size size = SizeOf(vertex);
                    VertexPositions[vertex] = new Point(x, y);
                    // Example: heights 30 and 40 place the vertices at y 0 and 50; with widths 150
                    // and 120, the next column starts at x 230.
                    y += size.Height + RowGap;
                    if (size.Width > width) width = size.Width;
                }
                x += width + ColumnGap;
            }
        }

        private Size SizeOf(DataVertex vertex)
        {
            Size size;
            return VertexSizes != null && VertexSizes.TryGetValue(vertex, out size) ? size : DefaultSize;
        }

        // Column of a vertex: 0 for the grouping's own kind, then masters, shortcuts, sources, projects.
        private int ColumnOf(DataVertex vertex)
        {
            // Flags are tested in this order, so a vertex that is both master and data shortcut
            // goes in the master column, and one with no flag goes in column 5.
            int kind = vertex.IsMasterDocument ? 1 : vertex.IsDataShortcut ? 2 : vertex.IsSourceDocument ? 3 : vertex.IsProject ? 4 : 5;
            // Any grouping other than the three named ones counts as by project, and the matching
            // kind moves to column 0.
            int grouped = Grouping == Grouping.ByMaster ? 1 : Grouping == Grouping.ByDataShortcut ? 2 : Grouping == Grouping.BySource ? 3 : 4;
            return kind == grouped ? 0 : kind;
        }
    }
}
