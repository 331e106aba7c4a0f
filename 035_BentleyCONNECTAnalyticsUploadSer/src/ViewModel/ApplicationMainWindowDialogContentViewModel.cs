using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin;
using Bentley.CONNECT.Analytics.ServiceConfigLib;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Command;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Model;
using Bentley.CONNECT.Analytics.UploadServiceConfig.View.Controls;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
{
    internal class ApplicationMainWindowDialogContentViewModel : IDialogContentViewModel, INotifyPropertyChanged, IModalDialogOpener
    {
        #region Properties

        private ServiceConfiguration Model { get; set; }

        private IDatabaseConfiguration DbConfiguration { get; set; }

        /// <summary>Gets the add new source command.</summary>
        /// <value>The add new source command.</value>
        public ICommand AddNewSourceCommand { get; private set; }

        /// <summary>Gets the configure selected datasource command.</summary>
        /// <value>The configure datasource command.</value>
        public ICommand ConfigureDatasourceCommand { get; private set; }

        /// <summary>Gets the remove datasource command.</summary>
        /// <value>The remove datasource command.</value>
        public ICommand RemoveDatasourceCommand { get; private set; }

        /// <summary>Gets the configure destination command.</summary>
        /// <value>The configure destination command.</value>
        public ICommand ConfigureDestinationCommand { get; private set; }

        /// <summary>Gets the configured upload service.</summary>
        /// <value>The configured upload service.</value>
        public ConfiguredUploadService ConfiguredUploadService { get; private set; }

        /// <summary>Gets or sets the selected datasource.</summary>
        /// <value>The selected datasource.</value>
        public PropertyWithNotification<ConfigurationWizardViewModel> SelectedDatasource { get; set; }

        /// <summary>Gets the configured sources.</summary>
        /// <value>The configured sources.</value>
        public System.Collections.ObjectModel.ObservableCollection<ConfigurationWizardViewModel> ConfiguredSources { get; private set; }

        /// <summary>Gets the authentication user name.</summary>
        /// <value>The name of the authentication user.</value>
        public PropertyWithNotification<string> AuthenticationUserName { get; set; }

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="ApplicationMainWindowDialogContentViewModel" /> class.
        /// </summary>
        public ApplicationMainWindowDialogContentViewModel()
        {
            PropertyWithNotification.InitOn(() => SelectedDatasource, null);
            PropertyWithNotification.InitOn(() => AuthenticationUserName, null);
            Model = ServiceConfiguration.CreateInstance();
            DbConfiguration = new DatabaseConfiguration();

            AddNewSourceCommand = new RelayCommand(OnAddNewSource);
            ConfigureDatasourceCommand = new RelayCommand(OnConfigureDatasource);
            ConfigureDestinationCommand = new RelayCommand(OnConfigureDestination);
            RemoveDatasourceCommand = new RelayCommand(OnRemove);

            var services = Model.Read();

            ConfiguredUploadService = services.FirstOrDefault() ?? Model.CreateNew();

            if (services.Count < 1)
            {
                Model.WriteOneService(ConfiguredUploadService);
            }

            AuthenticationUserName.Value = ConfiguredUploadService.Authentication.Account;

            var grouped = ConfiguredUploadService.PluginSources.GroupBy(x => x.SourceId);
            var datasources = grouped.Select(ps => new ConfigurationWizardViewModel(ps.ToArray(), OnSelectionChange, Model.CreateNewRun, DbConfiguration));

            ConfiguredSources = new System.Collections.ObjectModel.ObservableCollection<ConfigurationWizardViewModel>(datasources);
        }

        #region Event Handlers

        #region commands

        /// <summary>Called when a new source is added.</summary>
        private void OnAddNewSource()
        {
            var plugins = new List<IUploadPlugin>
            {
                new UploadPlugin() // Add ProjectWise as default
            };

            plugins.AddRange(Plugins.Get().Select(x => x.CreateUploadPlugin()));

            this.DoModal(OpenDialog, new ConfigurationWizardViewModel(Model.CreateNewSource(ConfiguredUploadService, plugins.ToArray()), OnSelectionChange, Model.CreateNewRun, DbConfiguration), OnNewSource);
        }

        /// <summary>Called when configuring a datasource.</summary>
        private void OnConfigureDatasource()
        {
            if (SelectedDatasource.Value == null)
            {
                return;
            }

            var ds = this.SelectedDatasource.Value;
            this.DoModal(this.OpenDialog, new ConfigurationWizardViewModel(ds), mod => OnModifiedSource(ds, mod));
        }

        /// <summary>Called when configure destination.</summary>
        private void OnConfigureDestination()
        {
            this.DoModal(this.OpenDialog, new AuthenticationBrowserViewModel(ConfiguredUploadService.Uri), OnModifiedDestination);
        }

        /// <summary>Called when modified destination.</summary>
        /// <param name="mod">The mod.</param>
        private void OnModifiedDestination(AuthenticationBrowserViewModel mod)
        {
            var authentication = new ServiceAuthentication(ConfiguredUploadService.Authentication.Uri, mod.AuthenticationUserName, mod.AuthenticationPassword);
            var modifyiedService = new ConfiguredUploadService(ConfiguredUploadService.ServiceId, ConfiguredUploadService.Uri, authentication, ConfiguredUploadService.PluginSources);
            Model.WriteOneService(modifyiedService);
            AuthenticationUserName.Value = mod.AuthenticationUserName;
        }

        /// <summary>Called when removing a datasource.</summary>
        private void OnRemove()
        {
            if (SelectedDatasource.Value == null)
            {
                return;
            }

            var ds = this.SelectedDatasource.Value;
            this.DoModal(this.OpenDialog, new RemoveSourceWizardViewModel(ds, this.DbConfiguration), (mod) => RemoveSource(ds));
        }

        #endregion

        /// <summary>Called when new source configured.</summary>
        /// <param name="cwvm">The CWVM.</param>
        private void OnNewSource(ConfigurationWizardViewModel cwvm)
        {
            this.Model.WriteOneDatasource(ConfiguredUploadService, typeof(UploadPlugin), cwvm.Model);
            foreach (var configData in cwvm.PluginsConfigData)
            {
                this.Model.WriteOneDatasource(this.ConfiguredUploadService, configData.PluginInstance.GetType(), configData);
            }
            this.ConfiguredSources.Add(cwvm);
            this.SelectedDatasource.Value = cwvm;
        }

        /// <summary>Called when modified datasource.</summary>
        /// <param name="src">The source.</param>
        /// <param name="mod">The mod.</param>
        private void OnModifiedSource(ConfigurationWizardViewModel src, ConfigurationWizardViewModel mod)
        {
            this.Model.WriteOneDatasource(this.ConfiguredUploadService, typeof(UploadPlugin), mod.Model);
            foreach (var configData in mod.PluginsConfigData)
            {
                this.Model.WriteOneDatasource(this.ConfiguredUploadService, configData.PluginInstance.GetType(), configData);
            }
            src.Model = mod.Model;
            src.PluginsConfigData = mod.PluginsConfigData;
        }

        private void RemoveSource(ConfigurationWizardViewModel src)
        {
            SelectedDatasource.Value = null;
            Model.RemoveOneDatasource(ConfiguredUploadService.ServiceId, src.Model.SourceId);

            ConfiguredSources.Remove(src);
        }

        /// <summary>Called when selected treeview item changes.</summary>
        /// <param name="treeItem">The tree item.</param>
        /// <param name="isSelected">If set to <c>true</c> [is selected].</param>
        private void OnSelectionChange(IDialogContentViewModel treeItem, bool isSelected)
        {
            SelectedDatasource.Value = isSelected ? treeItem as ConfigurationWizardViewModel : null;
        }

        #endregion

        #region modal dialog opening

        /// <summary>Occurs when [open dialog].</summary>
        public event EventHandler<OpenDialogEventArgs> OpenDialog;

        /// <summary>
        /// Raised when a dialog content is requesting the optional parent dialog content should be closed with given result.
        /// Dialog content itself does not need and shouldn't show itself as closed, because the parent owns the InnerContent property and decides what should be shown after it closes.
        /// </summary>
        public event EventHandler<RequestCloseEventArgs> RequestClose;

        /// <summary>
        /// Called when [request close].
        /// </summary>
        /// <param name="dialogResult">True or false based on the result.</param>
        protected virtual void CloseDialog(bool dialogResult)
        {
            var handler = this.RequestClose;
            if (handler != null)
            {
                handler(this, new RequestCloseEventArgs(dialogResult));
            }
        }

        #endregion

        #region UI updating

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises the <see cref="PropertyChanged"/> event for the given property.
        /// </summary>
        /// <param name="propertyName">The name of the changed property.</param>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        public class WaitCursor : IDisposable
        {
            private readonly Cursor m_previousCursor;

            public WaitCursor()
            {
                m_previousCursor = Mouse.OverrideCursor;

                Mouse.OverrideCursor = Cursors.Wait;
            }

            public void Dispose()
            {
                Mouse.OverrideCursor = m_previousCursor;
            }
        }
    }
}
