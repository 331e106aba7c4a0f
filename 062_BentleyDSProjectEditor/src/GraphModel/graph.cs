using QuickGraph;
using GraphX.Controls;
using GraphX.Logic.Models;
using System.Windows;
using DataProjectEditor;
using Bentley.DataShortcutObjects.Facade;
using Bentley.DSProjectEditor.ViewModels.ProjectEditor;
using Bentley.DSProjectEditor.ViewModels;

namespace Bentley.DSProjectEditor.GraphModel
{
    public class RelationsGraph : BidirectionalGraph<DataVertex, DataEdge> { }


#region Graph and Logic

    public class RelationsGraphArea : GraphArea<DataVertex, DataEdge, QuickGraph.BidirectionalGraph<DataVertex, DataEdge>> { }

    public class RelationsLogicCore : GXLogicCore<DataVertex, DataEdge, QuickGraph.BidirectionalGraph<DataVertex, DataEdge>> { }
    #endregion
}
