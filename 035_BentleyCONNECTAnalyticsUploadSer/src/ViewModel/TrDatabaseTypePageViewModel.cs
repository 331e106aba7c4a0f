/*
 * Holds the optional transmittal database settings page: an on/off switch plus server, user,
 * password and database name fields, all taken from the wizard's Tr-prefixed properties.
 * Validation depends only on the switch and the field contents. Unlike the main database page, it
 * has no database type choice and no Oracle client check.
 */
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    /// <summary>
    /// Configuration data for Transmittal database database.
    /// </summary>
    public class TrDatabaseTypePageViewModel : WizardPageViewModelBase
    {
        public TrDatabaseTypePageViewModel(ConfigurationWizardViewModel data, int pageNumber) : base(pageNumber)
        {
            // Each property comes from the wizard property for the same field with the Tr prefix,
            // and IsEnabled maps to IsTrDatabaseEnabled.
            PropertyWithNotification.ExposeBorrowed(() => IsEnabled, data.IsTrDatabaseEnabled);
            PropertyWithNotification.ExposeBorrowed(() => DatabaseServerName, data.TrDatabaseServerName);
            PropertyWithNotification.ExposeBorrowed(() => DatabaseUserName, data.TrDatabaseUserName);
            PropertyWithNotification.ExposeBorrowed(() => DatabasePassword, data.TrDatabasePassword);
            PropertyWithNotification.ExposeBorrowed(() => DatabaseName, data.TrDatabaseName);
        }
        
        public PropertyWithNotification<bool> IsEnabled { get; set; }

        public PropertyWithNotification<string> DatabaseServerName { get; set; }

        public PropertyWithNotification<string> DatabaseUserName { get; set; }

        public PropertyWithNotification<string> DatabasePassword { get; set; }

        public PropertyWithNotification<string> DatabaseName { get; set; }              

        public override string DisplayName
        {
            get { return Strings.PageDisplayName_TrDatabaseType; }
        }

        public override bool IsValid()
        {
            // When the transmittal database is switched off, the page passes whatever the fields
            // hold, even if all are blank.
            if (!IsEnabled.Value)
                return true;

            // When the switch is on, all four fields must be non-blank, including the database
            // name. The main database page, by contrast, requires the name only while its field is
            // visible.
            return !string.IsNullOrWhiteSpace(DatabaseServerName.Value) &&
                   !string.IsNullOrWhiteSpace(DatabaseUserName.Value) &&
                   !string.IsNullOrWhiteSpace(DatabasePassword.Value) &&
                   !string.IsNullOrWhiteSpace(DatabaseName.Value);
        }        
    }
}
