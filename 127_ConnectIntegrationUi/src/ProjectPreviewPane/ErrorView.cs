using ConnectIntegration.Ui.Resources;
using System.Windows.Controls;

namespace ConnectIntegration.Ui.ProjectPreviewPane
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
