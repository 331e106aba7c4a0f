using System.Windows.Controls;

namespace IssuesPresentation
{
    /// <summary>
    /// The issues list of a project, as the host plug-ins place it in their palettes
    /// </summary>
    public partial class IssuesListCtrl : UserControl
    {
        public IssuesListCtrl()
        {
            InitializeComponent();
        }

        public IssuesListViewModel IssuesListViewModel
        {
            get { return DataContext as IssuesListViewModel; }
            set
            {
                DataContext = value;
                if (value != null) value.CircularProgressCtrl = progress;
            }
        }
    }
}
