/*
 * Wizard page with no inputs: it supplies the localized welcome title as its display name and
 * always passes validation.
 */
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class WelcomePageViewModel : WizardPageViewModelBase
    {
        public WelcomePageViewModel(int pageNumber)
            : base(pageNumber)
        {
        }

        public override string DisplayName
        {
            get { return Strings.PageDisplayName_Welcome; }
        }


        public override bool IsValid()
        {
            return true;
        }
    }
}
