using System.Windows.Controls;
using System.Windows.Resources;

namespace ConnectIntegration.Ui.CommonControls
    {
    /// <summary>
    /// Displays a animation designed to show a operation is in process
    /// </summary>
    public partial class BusyAnimator : UserControl
        {
        public BusyAnimator()
            {
            InitializeComponent();
            }
        }
    }
