/*
 * Closes the generic QuikGraph and GraphX types over DataVertex and DataEdge, giving named classes
 * for the graph data, the area control and the logic core.
 */
using QuikGraph;
using GraphX.Controls;
using GraphX.Logic.Models;
using System.Windows;

namespace Bentley.DSProjectEditor.GraphModel
{
    public class RelationsGraph : BidirectionalGraph<DataVertex, DataEdge> { }


#region Graph and Logic

    public class RelationsGraphArea : GraphArea<DataVertex, DataEdge, QuikGraph.BidirectionalGraph<DataVertex, DataEdge>> { }

    public class RelationsLogicCore : GXLogicCore<DataVertex, DataEdge, QuikGraph.BidirectionalGraph<DataVertex, DataEdge>> { }
    #endregion
}
