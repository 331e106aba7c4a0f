/*
 * Wraps a plugin-supplied UserControl as a wizard page. DisplayName and IsValid are read from the
 * control's DataContext on every call, so that DataContext must be a WizardPageViewModelBase, or
 * the cast throws.
 */
using System.Windows.Controls;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
    {
    public class PluginPageViewModel : WizardPageViewModelBase
    {
        public PluginPageViewModel(UserControl userControl, int pageNumber) : base (pageNumber)
            {
            // Sets up the PluginView property object before its Value is assigned.
            PropertyWithNotification.InitOn (()=>PluginView);

            PluginView.Value = userControl;
            }

        public override string DisplayName
            {
            get { return ((WizardPageViewModelBase)PluginView.Value.DataContext).DisplayName; }
            }

        public override bool IsValid ()
            {
            return ((WizardPageViewModelBase)PluginView.Value.DataContext).IsValid();
            }
        public PropertyWithNotification<UserControl> PluginView { get; set; }
        }

    }
