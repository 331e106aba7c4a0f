/*
 * Specializes the generic dialog handler to show a ConfigurationWizardDialog, only for requests
 * carrying a ConfigurationWizardViewModel.
 */
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls
{
    using System.Windows;
    using System.Windows.Controls;

    public class ShowConfigurationWizardDialogEventHandler : ShowDialogEventHandler<ConfigurationWizardDialog, ConfigurationWizardViewModel>
    {
    }
}
