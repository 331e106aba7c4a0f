using System;
using System.Linq;
using System.Windows.Controls;
using System.Windows.Input;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfig.View;
using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;
using System.Windows.Media.Imaging;
using System.Reflection;
using System.Windows;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Command;
using Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    /// <summary>
    /// This is the second page of the service configurator wizard.
    /// This page allows to verify/repair the database schema and opens a modal dialog for doing so.
    /// </summary>
    internal class SchemaVerificationPageViewModel: WizardPageViewModelBase, IModalDialogOpener
    {
        /// <summary>
        /// Gets or sets the wizard's view model.
        /// </summary>
        public ConfigurationWizardViewModel WzrdViewModel { get; set; }

        /// <summary>
        /// Initialize a second PagerPresenter of the service configuration wizard.
        /// </summary>
        /// <param name="wzrdViewModel">The wizard's view model to be passed on to the dialogs initialized during page activation.</param>
        /// <param name="pageNumber">The ordinal number of the page.</param>
        public SchemaVerificationPageViewModel(ConfigurationWizardViewModel wzrdViewModel, int pageNumber):base(pageNumber)
        {
            this.WzrdViewModel = wzrdViewModel;

            InstrumentProjectWiseDbCommand = new RelayCommand(ExecuteInstrumentProjectWiseDbCommand);
            InstrumentTransmittalsDbCommand = new RelayCommand(ExecuteInstrumentTransmittalsDbCommand);
            RefreshDbCommand = new RelayCommand(RecheckDatabases);

            PropertyWithNotification.InitOn(() => InstrumentProjectWiseDbLinkVisible, null);
            PropertyWithNotification.InitOn(() => InstrumentTransmittalsDbLinkVisible, null);
            PropertyWithNotification.InitOn(() => InstrumentProjectWiseDbLinkVisibleInverted, null);
            PropertyWithNotification.InitOn(() => InstrumentTransmittalsDbLinkVisibleInverted, null);
            PropertyWithNotification.InitOn(() => IsRefreshDbCommandEnabled, null);
            PropertyWithNotification.InitOn(() => DetectingProjectWiseDbConnectionVisible, null);
            PropertyWithNotification.InitOn(() => DetectedProjectWiseDbConnectionVisible, null);
            PropertyWithNotification.InitOn(() => DetectingTransmittalsDbConnectionVisible, null);
            PropertyWithNotification.InitOn(() => DetectedTransmittalsDbConnectionVisible, null);

            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusImage, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusImage, null);
            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusImage1, null);
            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusImage2, null);
            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusImage3, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusImage1, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusImage2, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusImage3, null);
            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusEnabled1, null);
            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusEnabled2, null);
            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusEnabled3, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusEnabled1, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusEnabled2, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusEnabled3, null);
            PropertyWithNotification.InitOn(() => ProjectWiseDbStatusText, null);
            PropertyWithNotification.InitOn(() => TransmittalsDbStatusText, null);

            wzrdViewModel.ProjectWiseSchemaStatus.PropertyChanged
                += this.OnProjectWiseSchemaStatusChanged;
            wzrdViewModel.TransmittalSchemaStatus.PropertyChanged
                += this.OnTransmittalSchemaStatusChanged;

            InstrumentProjectWiseDbLinkVisible.Value = Visibility.Hidden;
            InstrumentTransmittalsDbLinkVisible.Value = Visibility.Hidden;
            InstrumentProjectWiseDbLinkVisibleInverted.Value = Visibility.Visible;
            InstrumentTransmittalsDbLinkVisibleInverted.Value = Visibility.Visible;
        }

        /// <summary>
        /// Gets the command bound to the 'edit' link next to the project wise database schema state.
        /// </summary>
        public ICommand InstrumentProjectWiseDbCommand { get; private set; }

        /// <summary>
        /// Gets the command bound to the 'edit' link next to the transmittals database schema state.
        /// </summary>
        public ICommand InstrumentTransmittalsDbCommand { get; private set; }

        /// <summary>
        /// Gets the command bound to the refresh button.
        /// </summary>
        public ICommand RefreshDbCommand { get; private set; }

        /// <summary>
        /// Gets the visibility of the panel providing information for the project wise database.
        /// </summary>
        public PropertyWithNotification<Visibility> DetectingProjectWiseDbConnectionVisible { get; set; }

        /// <summary>
        /// Gets the visibility of the panel providing information for the project wise database.
        /// </summary>
        public PropertyWithNotification<Visibility> DetectedProjectWiseDbConnectionVisible { get; set; }

        /// <summary>
        /// Gets the visibility of the panel providing information for the transmittals database.
        /// </summary>
        public PropertyWithNotification<Visibility> DetectingTransmittalsDbConnectionVisible { get; set; }

        /// <summary>
        /// Gets the visibility of the panel providing information for the transmittals database.
        /// </summary>
        public PropertyWithNotification<Visibility> DetectedTransmittalsDbConnectionVisible { get; set; }

        /// <summary>
        /// Gets or sets the visibility of the link stating to make the project wise database complient.
        /// </summary>
        public PropertyWithNotification<Visibility> InstrumentProjectWiseDbLinkVisible { get; set; }

        /// <summary>
        /// Gets or sets the visibility of the link stating to make the transmittals database complient.
        /// </summary>
        public PropertyWithNotification<Visibility> InstrumentTransmittalsDbLinkVisible { get; set; }

        /// <summary>
        /// Gets or sets the inverted visibility of the link stating to make the project wise database complient.
        /// </summary>
        public PropertyWithNotification<Visibility> InstrumentProjectWiseDbLinkVisibleInverted { get; set; }

        /// <summary>
        /// Gets or sets the inverted visibility of the link stating to make the transmittals database complient.
        /// </summary>
        public PropertyWithNotification<Visibility> InstrumentTransmittalsDbLinkVisibleInverted { get; set; }

        /// <summary>
        /// Gets whether the refresh command is currently allowed to execute.
        /// </summary>
        public PropertyWithNotification<bool> IsRefreshDbCommandEnabled { get; set; }

        /// <summary>
        /// Gets or sets the first image to be shown in the project wise database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> ProjectWiseDbStatusImage { get; set; }

        /// <summary>
        /// Gets or sets the second image to be shown in the project wise database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> ProjectWiseDbStatusImage1 { get; set; }

        /// <summary>
        /// Gets or sets the third image to be shown in the project wise database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> ProjectWiseDbStatusImage2 { get; set; }

        /// <summary>
        /// Gets or sets the fourth image to be shown in the project wise database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> ProjectWiseDbStatusImage3 { get; set; }

        /// <summary>
        /// Gets or sets whether the first image in the project wise database state box is enabled.
        /// </summary>
        public PropertyWithNotification<bool> ProjectWiseDbStatusEnabled1 { get; set; }

        /// <summary>
        /// Gets or sets whether the second image in the project wise database state box is enabled.
        /// </summary>
        public PropertyWithNotification<bool> ProjectWiseDbStatusEnabled2 { get; set; }

        /// <summary>
        /// Gets or sets whether the third image in the project wise database state box is enabled.
        /// </summary>
        public PropertyWithNotification<bool> ProjectWiseDbStatusEnabled3 { get; set; }

        /// <summary>
        /// Gets or sets the first image to be shown in the transmittals database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> TransmittalsDbStatusImage { get; set; }

        /// <summary>
        /// Gets or sets the second image to be shown in the transmittals database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> TransmittalsDbStatusImage1 { get; set; }

        /// <summary>
        /// Gets or sets the third image to be shown in the transmittals database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> TransmittalsDbStatusImage2 { get; set; }

        /// <summary>
        /// Gets or sets the fourth image to be shown in the transmittals database state box.
        /// </summary>
        public PropertyWithNotification<BitmapSource> TransmittalsDbStatusImage3 { get; set; }

        /// <summary>
        /// Gets or sets whether the first image in the transmittals database state box is enabled.
        /// </summary>
        public PropertyWithNotification<bool> TransmittalsDbStatusEnabled1 { get; set; }

        /// <summary>
        /// Gets or sets whether the second image in the transmittals database state box is enabled.
        /// </summary>
        public PropertyWithNotification<bool> TransmittalsDbStatusEnabled2 { get; set; }

        /// <summary>
        /// Gets or sets whether the third image in the transmittals database state box is enabled.
        /// </summary>
        public PropertyWithNotification<bool> TransmittalsDbStatusEnabled3 { get; set; }

        /// <summary>
        /// Gets or sets the text to be shown in the project wise database state box.
        /// </summary>
        public PropertyWithNotification<string> ProjectWiseDbStatusText { get; set; }
       
        /// <summary>
        /// Gets or sets the text to be shown in the transmittals database state box.
        /// </summary>
        public PropertyWithNotification<string> TransmittalsDbStatusText { get; set; }       

        /// <summary>
        /// Get display name for verification page
        /// </summary>
        public override string DisplayName
        {
            get
            {
                return Strings.PageDisplayName_SchemaVerification;
            }
        }

        /// <summary>
        /// Checks for the wizards state to be valid when leaving the page.
        /// </summary>
        /// <returns>Whether the wizars stat eis valid upon leaving the page.</returns>
        public override bool IsValid()
        {
            return new [] { WzrdViewModel.ProjectWiseSchemaStatus.Value, WzrdViewModel.TransmittalSchemaStatus.Value }.All(s =>
                s == DatabaseSchemaStatus.Valid || s == DatabaseSchemaStatus.NotRelevant);
        }

        /// <summary>
        /// Rechecks both project wise and transmittals database. Asynchronously returns immediately.
        /// The new state can be observed by registering to OnPropertyChanged with the WzrlViewModel.ProjectWiseSchemaStatus
        /// and WzrlViewModel.TransmittalSchemaStatus by calling  <code>WzrdViewModel.ProjectWiseSchemaStatus.WhenChanged(...)
        /// </code> and <code>WzrdViewModel.TransmittalSchemaStatus.WhenChanged(...)</code> respectively.
        /// </summary>
        void RecheckDatabases()
        {
            WzrdViewModel.OnRefreshProjectWiseDb();
            WzrdViewModel.OnRefreshTransmittalsDb();
        }

        /// <summary>
        /// Checks the database status when entering the schema verification page.
        /// </summary>
        public override void OnEnterPage()
        {                                
            RecheckDatabases();
        }

        /// <summary>
        /// The project wise database state can not always be mapped one-to-one to the view presets.
        /// In certain cases, two or even more database states need to be treated the same.
        /// For instance, 'unknown' and 'not relevant' are both irrelevant for display.
        /// </summary>
        /// <param name="s">The actual database schema state.</param>
        /// <returns>The database schema state to use for view state mapping.</returns>
        private DatabaseSchemaStatus MapStateState1(DatabaseSchemaStatus s)
        {
            switch (s)
            {
                case DatabaseSchemaStatus.Unknown:   // fallthrough
                case DatabaseSchemaStatus.NotRelevant:
                    return DatabaseSchemaStatus.NotRelevant;
                case DatabaseSchemaStatus.Erroneous:
                    return DatabaseSchemaStatus.Erroneous;
                default: 
                    return DatabaseSchemaStatus.Valid;
            }
        }

        /// <summary>
        /// The project wise database state can not always be mapped one-to-one to the view presets.
        /// In certain cases, two or even more database states need to be treated the same.
        /// </summary>
        /// <param name="s">The actual database schema state.</param>
        /// <returns>The database schema state to use for view state mapping.</returns>
        private DatabaseSchemaStatus MapStateState2(DatabaseSchemaStatus s)
        {
            switch (s)
            {
                case DatabaseSchemaStatus.Erroneous:  // fallthrough
                case DatabaseSchemaStatus.Unknown:
                    return DatabaseSchemaStatus.NotRelevant;
                case DatabaseSchemaStatus.Unrecognized: 
                    return DatabaseSchemaStatus.Erroneous;
                case DatabaseSchemaStatus.PartlyInstrumented: // fallthrough
                case DatabaseSchemaStatus.Uninstrumented:
                    return DatabaseSchemaStatus.Valid;
                default:
                    return s;
            }
        }

        /// <summary>
        /// The project wise database state can not always be mapped one-to-one to the view presets.
        /// In certain cases, two or even more database states need to be treated the same.
        /// </summary>
        /// <param name="s">The actual database schema state.</param>
        /// <returns>The database schema state to use for view state mapping.</returns>
        private DatabaseSchemaStatus MapStateState3(DatabaseSchemaStatus s)
        {
            switch (s)
            {
                case DatabaseSchemaStatus.Unrecognized: // fallthrough
                case DatabaseSchemaStatus.Erroneous: // fallthrough
                case DatabaseSchemaStatus.Unknown:
                    return DatabaseSchemaStatus.NotRelevant;
                case DatabaseSchemaStatus.PartlyInstrumented: // fallthrough
                case DatabaseSchemaStatus.Uninstrumented:
                    return DatabaseSchemaStatus.Erroneous;               
                default:
                    return s;
            }
        }

        /// <summary>
        /// Gets whether the project wise database schema state is to be enabled (highlighted).
        /// </summary>
        /// <param name="s">The database schema state to get the enabling status for.</param>
        /// <returns>Whether the project wise database schema state is to be enabled (highlighted).</returns>
        private bool GetStateEnabling1(DatabaseSchemaStatus s)
        {
            var state = MapStateState1(s);
            return state != DatabaseSchemaStatus.NotRelevant;
        }

        /// <summary>
        /// Gets whether the project wise database schema state is to be enabled (highlighted).
        /// </summary>
        /// <param name="s">The database schema state to be mapped to a boolean enabling state.</param>
        /// <returns>Whether the project wise database schema state is to be enabled (highlighted).</returns>
        private bool GetStateEnabling2(DatabaseSchemaStatus s)
        {
            var state = MapStateState2(s);
            return state != DatabaseSchemaStatus.NotRelevant;
        }

        /// <summary>
        /// Gets whether the project wise database schema state is to be enabled (highlighted).
        /// </summary>
        /// <param name="s">The database schema state to be mapped to a boolean enabling state.</param>
        /// <returns>Whether the project wise database schema state is to be enabled (highlighted).</returns>
        private bool GetStateEnabling3(DatabaseSchemaStatus s)
        {
            var state = MapStateState3(s);
            return state != DatabaseSchemaStatus.NotRelevant;
        }

        /// <summary>
        /// Gets the project wise database state image to be shown.
        /// </summary>
        /// <param name="s">The database schema state to get the image source for.</param>
        /// <returns>The image source.</returns>
        private BitmapSource GetStateImage1(DatabaseSchemaStatus s)
        {
            var state = MapStateState1(s);
            return GetStateImage(state);
        }

        /// <summary>
        /// Gets the project wise database schema state image to be shown.
        /// </summary>
        /// <param name="s">The database schema state to get the image source for.</param>
        /// <returns>The image source.</returns>
        private BitmapSource GetStateImage2(DatabaseSchemaStatus s)
        {
            var state = MapStateState2(s);
            return GetStateImage(state);
        }

        /// <summary>
        /// Gets the project wise database schema state image to be shown.
        /// </summary>
        /// <param name="s">The database schema state to get the image source for.</param>
        /// <returns>The image source.</returns>
        private BitmapSource GetStateImage3(DatabaseSchemaStatus s)
        {
            var state = MapStateState3(s);
            return GetStateImage(state);
        }

        /// <summary>
        /// Gets the database schema state image to be shown.
        /// </summary>
        /// <param name="s">The database schema state to get the image source for.</param>
        /// <returns>The image source.</returns>
        private BitmapSource GetStateImage(DatabaseSchemaStatus s)
        {
            var asm = GetType().Assembly;
            System.IO.Stream stream;
            switch (s)
            {
                case DatabaseSchemaStatus.Unrecognized:
                case DatabaseSchemaStatus.Erroneous:
                    stream = asm.GetManifestResourceStream("Bentley.CONNECT.Analytics.UploadServiceConfig.View.Resources.Images.icon-fail.png");
                    break;
                case DatabaseSchemaStatus.Unknown:
                case DatabaseSchemaStatus.NotRelevant:
                    stream = asm.GetManifestResourceStream("Bentley.CONNECT.Analytics.UploadServiceConfig.View.Resources.Images.icon-check-grey.png");
                    break;
                case DatabaseSchemaStatus.PartlyInstrumented: 
                case DatabaseSchemaStatus.Uninstrumented:
                    stream = asm.GetManifestResourceStream("Bentley.CONNECT.Analytics.UploadServiceConfig.View.Resources.Images.icon-question.png");
                    break;
                case DatabaseSchemaStatus.Valid:
                    stream = asm.GetManifestResourceStream("Bentley.CONNECT.Analytics.UploadServiceConfig.View.Resources.Images.icon-check.png");
                    break;
                default:                        
                    throw new System.Collections.Generic.KeyNotFoundException();
            }

            if (stream == null)
            {
                throw new System.Resources.MissingManifestResourceException();
            }

            var img = new PngBitmapDecoder(stream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default);
            return img.Frames[0];
        }

        /// <summary>
        /// Gets the text label to be show in the database state box.
        /// This implementation just returns an empty string.
        /// </summary>
        /// <param name="s">The database schema state to get the label for.</param>
        /// <returns>The state label.</returns>
        protected virtual string GetStateText(DatabaseSchemaStatus s)
        {
            return "";
        }

        /// <summary>
        /// Handler of the transmittals database schema state. Retrieves the new state label and image,
        /// as well as the enabled highlights.
        /// </summary>
        /// <param name="sender">The sender of the event.</param>
        /// <param name="propertyChangedEventArgs">Event arguments containing information about the new schema state.</param>
        private void OnTransmittalSchemaStatusChanged(object sender, System.ComponentModel.PropertyChangedEventArgs propertyChangedEventArgs)
        {
            IsRefreshDbCommandEnabled.Value = WzrdViewModel.TransmittalSchemaStatus.Value != DatabaseSchemaStatus.Unknown
                && WzrdViewModel.ProjectWiseSchemaStatus.Value != DatabaseSchemaStatus.Unknown;

            DatabaseSchemaStatus transmittalSchemaStatus = WzrdViewModel.TransmittalSchemaStatus.Value;

            InstrumentTransmittalsDbLinkVisible.Value = transmittalSchemaStatus == DatabaseSchemaStatus.Uninstrumented
                || transmittalSchemaStatus == DatabaseSchemaStatus.PartlyInstrumented ? Visibility.Visible : Visibility.Hidden;

            InstrumentTransmittalsDbLinkVisibleInverted.Value = transmittalSchemaStatus == DatabaseSchemaStatus.Uninstrumented
                || transmittalSchemaStatus == DatabaseSchemaStatus.PartlyInstrumented ? Visibility.Hidden : Visibility.Visible;

            TransmittalsDbStatusImage.Value = GetStateImage(transmittalSchemaStatus);
            TransmittalsDbStatusText.Value = GetStateText(transmittalSchemaStatus);
            TransmittalsDbStatusImage1.Value = GetStateImage1(transmittalSchemaStatus);
            TransmittalsDbStatusImage2.Value = GetStateImage2(transmittalSchemaStatus);
            TransmittalsDbStatusImage3.Value = GetStateImage3(transmittalSchemaStatus);
            TransmittalsDbStatusEnabled1.Value = GetStateEnabling1(transmittalSchemaStatus);
            TransmittalsDbStatusEnabled2.Value = GetStateEnabling2(transmittalSchemaStatus);
            TransmittalsDbStatusEnabled3.Value = GetStateEnabling3(transmittalSchemaStatus);

            DetectingTransmittalsDbConnectionVisible.Value = transmittalSchemaStatus == DatabaseSchemaStatus.Unknown
                ? Visibility.Visible : Visibility.Hidden;

            DetectedTransmittalsDbConnectionVisible.Value = transmittalSchemaStatus == DatabaseSchemaStatus.Unknown
                ? Visibility.Hidden : Visibility.Visible;

            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Handler of the project wise database schema state. Retrieves the new state label and image,
        /// as well as the enabled highlights.
        /// </summary>
        /// <param name="sender">The sender of the event.</param>
        /// <param name="propertyChangedEventArgs">Event arguments containing information about the new schema state.</param>
        private void OnProjectWiseSchemaStatusChanged(object sender, System.ComponentModel.PropertyChangedEventArgs propertyChangedEventArgs)
        {
            IsRefreshDbCommandEnabled.Value = WzrdViewModel.TransmittalSchemaStatus.Value != DatabaseSchemaStatus.Unknown
                && WzrdViewModel.ProjectWiseSchemaStatus.Value != DatabaseSchemaStatus.Unknown;

            DatabaseSchemaStatus sstatus = WzrdViewModel.ProjectWiseSchemaStatus.Value;

            InstrumentProjectWiseDbLinkVisible.Value = sstatus == DatabaseSchemaStatus.Uninstrumented
                || sstatus == DatabaseSchemaStatus.PartlyInstrumented ? Visibility.Visible : Visibility.Hidden;

            InstrumentProjectWiseDbLinkVisibleInverted.Value = sstatus == DatabaseSchemaStatus.Uninstrumented
                || sstatus == DatabaseSchemaStatus.PartlyInstrumented ? Visibility.Hidden : Visibility.Visible;

            ProjectWiseDbStatusImage.Value = GetStateImage(sstatus);
            ProjectWiseDbStatusText.Value = GetStateText(sstatus);
            ProjectWiseDbStatusImage1.Value = GetStateImage1(sstatus);
            ProjectWiseDbStatusImage2.Value = GetStateImage2(sstatus);
            ProjectWiseDbStatusImage3.Value = GetStateImage3(sstatus);
            ProjectWiseDbStatusEnabled1.Value = GetStateEnabling1(sstatus);
            ProjectWiseDbStatusEnabled2.Value = GetStateEnabling2(sstatus);
            ProjectWiseDbStatusEnabled3.Value = GetStateEnabling3(sstatus);

            DetectingProjectWiseDbConnectionVisible.Value = sstatus == DatabaseSchemaStatus.Unknown
                ? Visibility.Visible : Visibility.Hidden;

            DetectedProjectWiseDbConnectionVisible.Value = sstatus == DatabaseSchemaStatus.Unknown
                ? Visibility.Hidden : Visibility.Visible;

            CommandManager.InvalidateRequerySuggested();
        }

        /// <summary>
        /// Event which requests a dialog to be opened.
        /// </summary>
        public event EventHandler<OpenDialogEventArgs> OpenDialog;

        /// <summary>
        /// Opens the dialog for instrumentating the project wise database.
        /// </summary>
        private void ExecuteInstrumentProjectWiseDbCommand()
        {
            this.DoModal(OpenDialog, new UpgradeConfirmViewModel(), model => WzrdViewModel.OnInstrumentProjectWiseDb());
        }

        /// <summary>
        /// Opens the dialog for instrumentating the transmittals (ETL) database.
        /// </summary>
        private void ExecuteInstrumentTransmittalsDbCommand()
        {
            this.DoModal(OpenDialog, new UpgradeConfirmViewModel(), model => WzrdViewModel.OnInstrumentTransmittalsDb());
        }
    }
}
