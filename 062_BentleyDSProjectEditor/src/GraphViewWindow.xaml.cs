using System.Windows;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Window showing the relations of a project, drawing or shortcut as a graph
    /// </summary>
    public partial class GraphViewWindow : Window
    {
        public GraphViewWindow(DatashortcutRelationsViewModel model)
        {
            InitializeComponent();
            Title = model.RelationsType + " " + model.ObjectName;
            graphHost.Content = new GraphViewControl(model);
        }
    }
}
