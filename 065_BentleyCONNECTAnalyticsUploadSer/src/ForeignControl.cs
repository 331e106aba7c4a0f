/*
 * Hosts whichever UserControl is assigned to the PluginView dependency property as this
 * decorator's single child.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace Bentley.CONNECT.Analytics.UploadServiceConfigCommon
{
    public sealed class ForeignControl : Decorator
    {
        public static readonly DependencyProperty PluginProperty =
            DependencyProperty.Register("PluginView", typeof(UserControl), typeof(ForeignControl),
                new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnPropChanged));

        public UserControl PluginView
        {
            get { return (UserControl) GetValue(PluginProperty); }
            set
            {
                // Bindings and styles call SetValue directly and skip this setter, so
                // OnPropChanged must also update Child; setting it here first leaves the
                // callback's reference check nothing to do.
                SetValue(PluginProperty, value);
                Child = value;
            }
        }

        private static void OnPropChanged(DependencyObject d, DependencyPropertyChangedEventArgs eventArgs)
        {
            var self = (ForeignControl)d;

            var plugin = eventArgs.NewValue as UserControl;
            // A null value, or one that is not a UserControl, clears the child.
            if (!ReferenceEquals(plugin, self.Child))
            {
                self.Child = plugin;
            }
        }
    }
}
