using ConnectProjectsIntegration.Ui.Resources;
using System.Windows.Controls;

namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
    {
    /// <summary>
    /// Interaction logic for ErrorView.xaml
    /// </summary>
    public partial class ErrorView : UserControl
        {
        /// <summary>
        /// Initializes a new instance of the <see cref="ErrorView"/> class.
        /// </summary>
        public ErrorView()
            {
            InitializeComponent();
            }
        }
    }
