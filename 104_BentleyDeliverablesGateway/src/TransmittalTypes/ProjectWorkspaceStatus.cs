namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using System;

	/// <summary>
	/// Simmilar to ProjectWorkspaceStatus defined in ProjectWorkspaceStatus API
	/// </summary>
	public class PWTrProjectStatus
	{
		/// <summary>
		/// Gets or sets a value indicating whether workspace exists
		/// </summary>
		public bool Exists;

        /// <summary>
        /// Gets or sets a value indicating whether the current project is active for this user in Deliverables
        /// </summary>
        public bool IsEnabled;

        /// <summary>
        /// Gets or sets a value indicating whether the current user has any permissions to work with this workspace
        /// </summary>
        public bool HaveAccess;

		/// <summary>
		/// Gets or sets a value indicating whether workspace can be created or modified (including issuing)
		/// </summary>
		public bool CanIssue;

		/// <summary>
		/// Gets an object describing an announcement accessing the Project
		/// </summary>
		public PWProjectAnnouncement AnnouncementOnAccess { get; } = new PWProjectAnnouncement();

		/// <summary>
		/// Gets an object describing an announcement creating or modifying the Project (including issuing)
		/// </summary>
		public PWProjectAnnouncement AnnouncementInSettings { get; } = new PWProjectAnnouncement();

        /// <summary>
        /// Links to transmittals app in ProjectWise Deliverables Management
        /// </summary>
        public string PWDMProjectHomepageUrl;

        /// <summary>
        /// Links to transmittals app in ProjectWise
        /// </summary>
        public string PPDProjectHomepageUrl;
    }

	/// <summary>
	/// Announcement shown for a project
	/// </summary>
	public class PWProjectAnnouncement
	{
		/// <summary>
		/// Gets or sets the duration of the announmcement
		/// </summary>
		public TimeSpan? ExpirationPeriod { get; set; }

		/// <summary>
		/// Gets or sets the URL where the announcement must redirect the user
		/// </summary>
		public string AnnouncementUrl { get; set; }
	}
}
