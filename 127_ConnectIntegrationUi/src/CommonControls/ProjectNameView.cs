using ConnectIntegration.Ui.Resources;
using System.Windows.Controls;

namespace ConnectIntegration.Ui.CommonControls
    {
    /// <summary>
    /// Interaction logic for ProjectNameView.xaml
    /// </summary>
    public partial class ProjectNameView : UserControl
        {
        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectNameView"/> class.
        /// </summary>
        public ProjectNameView ()
            {
            InitializeComponent ();
            }
        }
    }
