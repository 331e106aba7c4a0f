namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using BRIRIBEX.Model.Enum;
	using System;
	using System.Collections.Generic;

	/// <summary>
	/// Transmittal specific internal person simmilar to UserInfo
	/// </summary>
	public class PWTrInternalPerson : InternalUserPermissions
	{
		/// <summary>
		/// Identifier of the member
		/// </summary>
		public Guid Id;

		/// <summary>
		/// Email of the member
		/// </summary>
		public string Email;

		/// <summary>
		/// Name the member
		/// </summary>
		public string Name;

		/// <summary>
		/// Surname of the member
		/// </summary>
		public string Surname;

		/// <summary>
		/// Role description of the member
		/// </summary>
		public string RoleTitle;

		/// <summary>
		/// Original MP role description when the member was added explicitly in the current state
		/// </summary>
		public string OriginalRole;

		/// <summary>
		/// Gets or sets snapshot state of permissions relavant to the current Active state
		/// </summary>
		public InternalUserPermissions LastSnapshot { get; set; }

		/// <summary>
		/// Gets or sets list of states this project participant is part of
		/// </summary>
		public IEnumerable<string> PartOf { get; set; }

		/// <summary>
		/// Flag if the member is explicitly added
		/// </summary>
		public bool ExplicitlyAdded;

		/// <summary>
		/// Flag if the member is a Project Manager
		/// </summary>
		public bool IsProjectManager;

		/// <summary>
		/// ID Hash of the member
		/// </summary>
		public string ExternalID;

		/// <summary>
		/// Gets or sets member account uri
		/// </summary>
		public string AccountUri;

		/// <summary>
		/// Gets or sets Email used to log in to the portal
		/// </summary>
		public string PortalEmail;

        /// <summary>
        /// Gets or sets organization membersnip
        /// </summary>
        public string OrganizationName;
    }
}
