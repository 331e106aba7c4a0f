/*
 * Shows an UpgradeConfirmDialog only for requests whose view model is an UpgradeConfirmViewModel.
 */
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls
{
    public class UpgradeConfirmDialogEventHandler : ShowDialogEventHandler<UpgradeConfirmDialog, UpgradeConfirmViewModel>
    {
    }
}
