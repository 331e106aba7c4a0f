/*
 * Loads the schedule line view and, when its OK button is clicked, sets the hosting window's
 * DialogResult to true.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View
{
    /// <summary>
    /// Interaction logic for ScheduleLineView.xaml
    /// </summary>
    public partial class ScheduleLineView : UserControl
    {
        public ScheduleLineView()
        {
            InitializeComponent();
        }

        private void OkClick(object sender, RoutedEventArgs e)
        {
            var button = sender as Button;

            // Only a Button sender is expected here; any other sender throws.
            if (button == null)
            {
                throw new InvalidOperationException();
            }
            var window = Window.GetWindow(button);
            // GetWindow returns null when the button is not inside a window, and the click then
            // has no effect.
            if (window != null)
            {
                window.DialogResult = true;
            }
        }
    }
}
