namespace Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin
{
    using Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin.Properties;
    using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;

    /// <summary>
    /// View model for upload page.
    /// </summary>
    public class TransmittalsPageViewModel : WizardPageViewModelBase
    {
        public TransmittalsPageViewModel(TransmittalsPageViewModelData data, int pageNumber)
		    : base(pageNumber)
        {
			PropertyWithNotification.ExposeBorrowed(() => this.ImsUser, data.ImsUser);
			PropertyWithNotification.ExposeBorrowed(() => this.ImsPassword, data.ImsPassword);
			PropertyWithNotification.ExposeBorrowed(() => this.SyncService, data.SyncService);
			PropertyWithNotification.ExposeBorrowed(() => this.ProjectWiseServer, data.ProjectWiseServer);
			PropertyWithNotification.ExposeBorrowed(() => this.ProjectWiseDatasource, data.ProjectWiseDatasource);
			PropertyWithNotification.ExposeBorrowed(() => this.ProjectWiseUser, data.ProjectWiseUser);
			PropertyWithNotification.ExposeBorrowed(() => this.ProjectWisePassword, data.ProjectWisePassword);
        }

		/// <summary>
		/// Gets or sets authentication user value.
		/// </summary>
		public PropertyWithNotification<string> ImsUser { get; set; }

		/// <summary>
		/// Gets or sets authentication password value.
		/// </summary>
		public PropertyWithNotification<string> ImsPassword { get; set; }

		/// <summary>
		/// Gets or sets the sync service value.
		/// </summary>
		public PropertyWithNotification<string> SyncService { get; set; }

		/// <summary>
		/// Gets or sets the pw server value.
		/// </summary>
		public PropertyWithNotification<string> ProjectWiseServer { get; set; }

		/// <summary>
		/// Gets or sets the pw datasource value.
		/// </summary>
		public PropertyWithNotification<string> ProjectWiseDatasource { get; set; }

		/// <summary>
		/// Gets or sets the pw user value.
		/// </summary>
		public PropertyWithNotification<string> ProjectWiseUser { get; set; }

		/// <summary>
		/// Gets or sets the pw password value.
		/// </summary>
		public PropertyWithNotification<string> ProjectWisePassword { get; set; }

		/// <summary>
		/// Gets page display name.
		/// </summary>
		public override string DisplayName
		{
			get
			{
				return Resources.TransmittalsPageViewModel_DisplayName__Transmittals;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this instance is valid.
		/// </summary>
		public override bool IsValid()
		{
			return 
				!string.IsNullOrWhiteSpace(this.ImsUser.Value) &&
				!string.IsNullOrWhiteSpace(this.ImsPassword.Value) &&
				!string.IsNullOrWhiteSpace(this.SyncService.Value) &&
                !string.IsNullOrWhiteSpace(this.ProjectWiseServer.Value) &&
				!string.IsNullOrWhiteSpace(this.ProjectWiseDatasource.Value) &&
				!string.IsNullOrWhiteSpace(this.ProjectWiseUser.Value) &&
				!string.IsNullOrWhiteSpace(this.ProjectWisePassword.Value);
		}
	}
}
