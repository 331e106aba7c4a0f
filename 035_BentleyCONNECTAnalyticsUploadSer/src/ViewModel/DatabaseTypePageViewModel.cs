/*
 * Drives the wizard page where the user picks SQL Server or Oracle and enters server, user,
 * password and database name for the main database. The constructor takes its editable values from
 * the wizard view model passed in and builds the two selectable options. It then keeps three
 * display properties (server label, database-name visibility and connection-block visibility) in
 * step with DbType through AdjustControlsByDbType. Selecting an option writes DbType, which runs
 * that adjustment again. IsValid reads the resulting visibility to decide whether a database name
 * is required, and ConfirmMoveNextPage blocks leaving the page for Oracle when the wizard's Oracle
 * client check fails.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    public class DatabaseTypePageViewModel : WizardPageViewModelBase
    {
        #region Properties

        public PropertyWithNotification<DatabaseType> DbType { get; set; }

        public ConfigurationWizardViewModel WzrdViewModel { get; set; }

        public PropertyWithNotification<string> DatabaseServerName { get; set; }

        public PropertyWithNotification<string> DatabaseUserName { get; set; }

        public PropertyWithNotification<string> DatabasePassword { get; set; }

        public PropertyWithNotification<string> DatabaseName { get; set; }

        public PropertyWithNotification<bool> IsAuditTrailEnabled { get; set; }

        public ReadOnlyCollection<IOptionViewModel> AvailableDatabaseTypes { get; private set; }

        public PropertyWithNotification<string> DatabaseServerNameLabel { get; set; }

        public PropertyWithNotification<Visibility> DatabaseNameVisibility { get; set; }

        public PropertyWithNotification<Visibility> DbConfVisibility { get; set; }
        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="DatabaseTypePageViewModel"/> class.
        /// </summary>
        public DatabaseTypePageViewModel(ConfigurationWizardViewModel data, int pageNumber) : base(pageNumber)
        {
            WzrdViewModel = data;
            // DbType must be set up before CreateAvailableDatabaseTypes runs, because that method
            // reads DbType.Value to preselect an option and AdjustControlsByDbType reads it too.
            PropertyWithNotification.ExposeBorrowed(() => DbType, data.DbType);
            PropertyWithNotification.ExposeBorrowed(() => DatabaseServerName, data.DatabaseServerName);
            PropertyWithNotification.ExposeBorrowed(() => DatabaseUserName, data.DatabaseUserName);
            PropertyWithNotification.ExposeBorrowed(() => DatabasePassword, data.DatabasePassword);
            PropertyWithNotification.ExposeBorrowed(() => DatabaseName, data.DatabaseName);
            PropertyWithNotification.ExposeBorrowed(() => IsAuditTrailEnabled, data.IsAuditTrailEnabled);
            AvailableDatabaseTypes = CreateAvailableDatabaseTypes();
            // The three display properties are created before AdjustControlsByDbType runs, because
            // it assigns their Value. The defaults set below stay in effect when DbType is neither
            // Oracle nor SqlServer, for example None, which leaves the connection block hidden.
            PropertyWithNotification.InitOn(() => DatabaseServerNameLabel, null);
            PropertyWithNotification.InitOn(() => DatabaseNameVisibility, null);
            PropertyWithNotification.InitOn(() => DbConfVisibility, null);
            DatabaseServerNameLabel.Value = Strings.DatabaseTypePageView_Label_Server;
            DatabaseNameVisibility.Value = Visibility.Visible;
            DbConfVisibility.Value = Visibility.Hidden;
            AdjustControlsByDbType();

            // Subscribed only after the first adjustment, so every later DbType change, including
            // one made by OnDatabaseTypePropertyChanged, re-runs it.
            DbType.PropertyChanged += (s, e) => AdjustControlsByDbType();
        }

        /// <summary>
        /// Oracle shows the data-source label and hides the database-name field, while SqlServer
        /// shows the server label and the name field. Both make the connection block visible, and
        /// any other type leaves all three values as they were.
        /// </summary>
        private void AdjustControlsByDbType()
        {
            if (DbType.Value == DatabaseType.Oracle)
            {
                DbConfVisibility.Value = Visibility.Visible;
                DatabaseServerNameLabel.Value = Strings.DatabaseTypePageView_Label_Datasource;
                DatabaseNameVisibility.Value = Visibility.Hidden;
            } 
            else if (DbType.Value == DatabaseType.SqlServer)
            {
                DbConfVisibility.Value = Visibility.Visible;
                DatabaseServerNameLabel.Value = Strings.DatabaseTypePageView_Label_Server;
                DatabaseNameVisibility.Value = Visibility.Visible;
            }
        }

        /// <summary>
        /// Gets the display name.
        /// </summary>
        public override string DisplayName
        {
            get { return Strings.PageDisplayName_DatabaseType; }
        }

        /// <summary>
        /// Server, user and password must be non-blank, and the database name is required only
        /// while its field is visible. For example, Oracle with an empty name passes, while
        /// SqlServer with an empty name fails.
        /// </summary>
        public override bool IsValid()
        {
            return !string.IsNullOrWhiteSpace(DatabaseServerName.Value) &&
                   !string.IsNullOrWhiteSpace(DatabaseUserName.Value) &&
                   !string.IsNullOrWhiteSpace(DatabasePassword.Value) &&
                   (DatabaseNameVisibility.Value != Visibility.Visible || !string.IsNullOrWhiteSpace(DatabaseName.Value));
        }

        /// <summary>
        /// Returns the localized name for a type. None maps to an empty string, and any value not
        /// listed throws KeyNotFoundException.
        /// </summary>
        public static string GetDisplayName(DatabaseType dbType)
        {
            switch (dbType)
            {
                case DatabaseType.Oracle:
                    return Strings.DatabaseType_Oracle;
                case DatabaseType.SqlServer:
                    return Strings.DatabaseType_SqlServer;
                case DatabaseType.None:
                    return "";
                default:
                    throw new KeyNotFoundException();
            }
        }

        private ReadOnlyCollection<IOptionViewModel> CreateAvailableDatabaseTypes()
        {
            // Only SqlServer and Oracle are offered, with order values 0 and 1. None is never
            // offered, so when DbType is None no option starts selected.
            var vms =
                new[]
                    {
                        new OptionViewModel<DatabaseType>(GetDisplayName(DatabaseType.SqlServer), DatabaseType.SqlServer, 0, true),
                        new OptionViewModel<DatabaseType>(GetDisplayName(DatabaseType.Oracle), DatabaseType.Oracle, 1, true),
                    }.ToList();

            foreach (var vm in vms)
            {
                // The matching option is marked selected before the handler is attached, so this
                // initial selection does not write back to DbType.
                if (vm.GetValue() == DbType.Value)
                    vm.IsSelected = true;

                vm.PropertyChanged += OnDatabaseTypePropertyChanged;
            }

            // Sorting relies on the options' own comparison, which is not defined here.
            vms.Sort();

            return new ReadOnlyCollection<IOptionViewModel>(vms.Select(x => (IOptionViewModel)x).ToArray());            
        }

        private void OnDatabaseTypePropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var vm = sender as OptionViewModel<DatabaseType>;
            // Changes on an option that is not selected are ignored. This way, the option losing
            // its selection during a switch cannot overwrite the value written by the newly
            // selected one.
            if (vm == null || !vm.IsSelected)
                return;

            DbType.Value = vm.GetValue();
        }

        public override bool ConfirmMoveNextPage()
        {
            // Only Oracle needs the client check. Any other type returns true at once.
            if((DbType.Value == DatabaseType.Oracle) && !WzrdViewModel.CheckOracleClient())
            {
                MessageBox.Show(Strings.DatabaseTypeError_ODPNotPresent, Strings.ApplicationMainWindow_ErrorMsgHeader, MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
                return false;
            }
            else
            {
                return true;
            }
        }
    }    
}
