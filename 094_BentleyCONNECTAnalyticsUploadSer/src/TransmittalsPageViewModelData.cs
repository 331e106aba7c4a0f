namespace Bentley.CONNECT.Analytics.UploadServiceConfig.TransmittalsPlugin
{
    using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
    using System.Collections.Generic;

    public class TransmittalsPageViewModelData
    {
        public TransmittalsPageViewModelData()
        {
			PropertyWithNotification.InitOn(() => this.ImsUser, null);
			PropertyWithNotification.InitOn(() => this.ImsPassword, null);
			PropertyWithNotification.InitOn(() => this.SyncService, null);
			PropertyWithNotification.InitOn(() => this.ProjectWiseServer, null);
			PropertyWithNotification.InitOn(() => this.ProjectWiseDatasource, null);
			PropertyWithNotification.InitOn(() => this.ProjectWiseUser, null);
			PropertyWithNotification.InitOn(() => this.ProjectWisePassword, null);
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
		/// Gets or sets TaskSchedules property value.
		/// </summary>
		public IDictionary<string, IList<Bentley.CONNECT.Analytics.UploadPluginCommon.ScheduledRuns>> TaskSchedules { get; set; }
    }
}
