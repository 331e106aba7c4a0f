using System.Windows;

namespace ProjectPlugin.RevitServer
{
    /// <summary>
    /// Shows a Revit Server model's properties (name, path, preview and the server's model information).
    /// </summary>
    public partial class RevitServerDocProperties : Window
    {
        public RevitServerDocProperties()
        {
            InitializeComponent();
        }

        public DocPropertiesVm DocPropertiesVm
        {
            get { return DataContext as DocPropertiesVm; }
            set { DataContext = value; }
        }
    }
}
