using System.Windows;

namespace Bentley.DSProjectEditor
{
    /// <summary>
    /// Lets the user pick the parent alignment of the selected shortcuts
    /// </summary>
    public partial class SelectParentAlignmentWindow : Window
    {
        public SelectParentAlignmentWindow()
        {
            InitializeComponent();
        }

        public SelectParentAlignmentViewModel SelectParentAlignmentViewModel
        {
            get { return DataContext as SelectParentAlignmentViewModel; }
            set
            {
                DataContext = value;
                value.Parent = this;
            }
        }
    }
}
