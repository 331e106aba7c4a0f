namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	/// <summary>
	/// Transmittal specific class of the organizatoin member
	/// </summary>
	public class PWTrOrgMember
	{
		/// <summary>
		/// Gets or sets Name of the organization
		/// </summary>
		public string OrgName;

		/// <summary>
		/// Gets or sets Title of the job function
		/// </summary>
		public string JobTitle;
	}
}
