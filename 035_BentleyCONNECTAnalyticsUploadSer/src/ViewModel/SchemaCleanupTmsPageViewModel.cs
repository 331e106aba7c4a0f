/*
 * Backs the page that offers to clean up the transmittal database schema. It works like the
 * ProjectWise cleanup page, but it reads TransmittalSchemaStatus, refreshes the transmittals
 * database on entry and writes the user's choice to CleanupTmsDatabase.
 */
using System.Linq;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    class SchemaCleanupTmsPageViewModel : SchemaCleanupPageViewModelAbc
    {
        public RemoveSourceWizardViewModel WzrdViewModel { get; set; }

        public SchemaCleanupTmsPageViewModel(RemoveSourceWizardViewModel wzrdViewModel, int pageNumber)
            : base(wzrdViewModel, pageNumber)
        {
            WzrdViewModel = wzrdViewModel;
            // The InitOn action copies the user's choice into the wizard's CleanupTmsDatabase
            // flag, and the default is off.
            PropertyWithNotification.InitOn(() => IsEnabled, () => WzrdViewModel.CleanupTmsDatabase = IsEnabled.Value);
            IsEnabled.Value = false;
        }

        public PropertyWithNotification<bool> IsEnabled { get; set; }

        /// <summary>
        /// LongDisplayName is not overridden here, so the inherited value applies.
        /// </summary>
        public override string DisplayName
        {
            get { return Strings.SchemaVerificationPageView_Header_TMS_Cleanup; }
        }

        public override void OnEnterPage()
        {
            WzrdViewModel.OnRefreshTransmittalsDb();
        }

        public override bool IsValid()
        {
            // IsAllowed is set only for Valid or PartlyInstrumented. The page is valid for any
            // status except Unknown and NotRelevant, so a status still Unknown after the refresh
            // makes the page invalid.
            IsAllowed.Value = new[] { DatabaseSchemaStatus.Valid, DatabaseSchemaStatus.PartlyInstrumented }.Any(s => s == WzrdViewModel.TransmittalSchemaStatus.Value);
            return new[] { WzrdViewModel.TransmittalSchemaStatus.Value }.All(s => s != DatabaseSchemaStatus.Unknown && s != DatabaseSchemaStatus.NotRelevant);
        }
    }
}
