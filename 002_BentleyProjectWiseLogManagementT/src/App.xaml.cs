using System.Windows;


namespace Bentley.ProjectWise.LogManagementTool
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
    }
}
