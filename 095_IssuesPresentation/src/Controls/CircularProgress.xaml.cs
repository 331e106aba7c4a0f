/*
 * A spinner whose storyboard, taken from the control's resources, starts as soon as the control is
 * built.
 */
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace IssuesPresentation.Controls
{
    /// <summary>
    /// Spinning circle shown while issues load
    /// </summary>
    public partial class CircularProgress : UserControl
    {
        public CircularProgress()
        {
            InitializeComponent();
            Spinner.RepeatBehavior = new RepeatBehavior(0);
            // Passing true as isControllable lets the storyboard be paused or stopped later
            // through this control.
            Spinner.Begin(this, true);
        }

        public Storyboard Spinner { get { return (Storyboard)Resources["Spinner"]; } }
    }
}
