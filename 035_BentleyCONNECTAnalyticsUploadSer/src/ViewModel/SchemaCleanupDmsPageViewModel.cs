/*
 * Backs the wizard page that offers to clean up the ProjectWise database schema while removing a
 * source. Entering the page asks the wizard to refresh the ProjectWise schema status. IsValid
 * reads that status both to decide whether the page may continue and to set IsAllowed, and the
 * user's IsEnabled choice reaches the wizard's CleanupDmsDatabase flag.
 */
using System.Linq;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    class SchemaCleanupDmsPageViewModel : SchemaCleanupPageViewModelAbc
    {
        public RemoveSourceWizardViewModel WzrdViewModel { get; set; }

        public SchemaCleanupDmsPageViewModel(RemoveSourceWizardViewModel wzrdViewModel, int pageNumber)
            : base(wzrdViewModel, pageNumber)
        {
            WzrdViewModel = wzrdViewModel;
            // The action given to InitOn copies IsEnabled into the wizard's CleanupDmsDatabase
            // flag, and cleanup starts switched off.
            PropertyWithNotification.InitOn(() => IsEnabled, () => WzrdViewModel.CleanupDmsDatabase = IsEnabled.Value);
            IsEnabled.Value = false;            
        }

        public PropertyWithNotification<bool> IsEnabled { get; set; }

        public override string DisplayName
        {
            get { return Strings.SchemaVerificationPageView_Header_PW_Cleanup; }
        }

        public override string LongDisplayName
        {
            get { return Strings.SchemaVerificationPageView_LongHeader_PW_Cleanup; }
        }

        public override void OnEnterPage()
        {
            WzrdViewModel.OnRefreshProjectWiseDb();
        }

        public override bool IsValid()
        {            
            // IsValid has a side effect: IsAllowed becomes true only for Valid or
            // PartlyInstrumented. For example, Uninstrumented makes the page valid but cleanup not
            // allowed, while Unknown or NotRelevant make the page invalid.
            IsAllowed.Value = new[] {DatabaseSchemaStatus.Valid, DatabaseSchemaStatus.PartlyInstrumented}.Any(s => s == WzrdViewModel.ProjectWiseSchemaStatus.Value);
            return new[] {WzrdViewModel.ProjectWiseSchemaStatus.Value}.All(s => s != DatabaseSchemaStatus.Unknown && s != DatabaseSchemaStatus.NotRelevant);
        }
    }
}
