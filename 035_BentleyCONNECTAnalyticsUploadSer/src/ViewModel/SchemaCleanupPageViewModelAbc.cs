/*
 * Shared base for the schema cleanup pages. It keeps the verification-page behaviour it inherits
 * but replaces the status texts with cleanup wording. It also adds the IsAllowed flag, which each
 * subclass sets inside its IsValid from the schema status of its own database.
 */
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    abstract class SchemaCleanupPageViewModelAbc : SchemaVerificationPageViewModel
    {
        protected SchemaCleanupPageViewModelAbc(ConfigurationWizardViewModel wzrdViewModel, int pageNumber) : base(wzrdViewModel, pageNumber)
        {
            // IsAllowed is created here, so subclasses can assign IsAllowed.Value without
            // initializing it themselves.
            PropertyWithNotification.InitOn(() => IsAllowed, null);
        }

        public PropertyWithNotification<bool> IsAllowed { get; set; }
        
        /// <summary>
        /// Unknown shows no text. A status not listed throws KeyNotFoundException, so a new
        /// DatabaseSchemaStatus member needs a case here before any page can display it.
        /// </summary>
        protected override string GetStateText(DatabaseSchemaStatus s)
        {
            switch (s)
            {
                case DatabaseSchemaStatus.Unknown: return "";
                case DatabaseSchemaStatus.Unrecognized: return Strings.SchemaCleanupPageView_Status_Text_Unrecognized;
                case DatabaseSchemaStatus.Erroneous: return Strings.SchemaCleanupPageView_Status_Text_Erroneous;
                case DatabaseSchemaStatus.NotRelevant: return Strings.SchemaCleanupPageView_Status_Text_NotRelevant;
                case DatabaseSchemaStatus.Uninstrumented: return Strings.SchemaCleanupPageView_Status_Text_Uninstrumented;
                case DatabaseSchemaStatus.PartlyInstrumented: return Strings.SchemaCleanupPageView_Status_Text_PartlyInstrumented;
                case DatabaseSchemaStatus.Valid: return Strings.SchemaCleanupPageView_Status_Text_Valid;
                default: throw new KeyNotFoundException();
            }
        }
    }
}
