/*
 * Read-only summary wizard page that shows the database settings chosen earlier. It takes the
 * wizard's property objects for type, server, user, password and name. From the type it works out,
 * once at construction, the server label and whether the name field is shown. It always reports
 * itself valid, so it never blocks the wizard's Next or finish.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
using System.Windows;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class ConfigurationSummaryPageViewModel : WizardPageViewModelBase
    {
        public ConfigurationSummaryPageViewModel (ConfigurationWizardViewModel data, int pageNumber) : base (pageNumber)
            {
            DbType = data.DbType;

            DatabaseServerName = data.DatabaseServerName;
            DatabaseUserName = data.DatabaseUserName;
            DatabasePassword = data.DatabasePassword;
            DatabaseName = data.DatabaseName;

            // For Oracle the server field is labelled as a datasource; for every other type it is
            // labelled as a server.
            DatabaseServerNameLabel = DbType.Value != DatabaseType.Oracle ? Strings.DatabaseTypePageView_Label_Server : Strings.DatabaseTypePageView_Label_Datasource;

            // Hidden rather than Collapsed, so the name row keeps its space in the layout for
            // Oracle.
            DatabaseNameVisibility = DbType.Value != DatabaseType.Oracle ? Visibility.Visible : Visibility.Hidden;
            }

        public string DbTypeName
            {
            // Unlike the label and the visibility, this is looked up on every read from the
            // current DbType value.
            get { return DatabaseTypePageViewModel.GetDisplayName(DbType.Value); }
            }

        public override string DisplayName
            {
            get { return Resources.Strings.PageDisplayName_Summary; }
            }

        public override bool IsValid ()
            {
            return true;
            }

        public PropertyWithNotification<DatabaseType> DbType { get; set; }

        public PropertyWithNotification<string> DatabaseServerName { get; set; }

        public PropertyWithNotification<string> DatabaseUserName { get; set; }

        public PropertyWithNotification<string> DatabasePassword { get; set; }

        public PropertyWithNotification<string> DatabaseName { get; set; }

        public string DatabaseServerNameLabel { get; set; }

        public Visibility DatabaseNameVisibility { get; set; }
        }
}
