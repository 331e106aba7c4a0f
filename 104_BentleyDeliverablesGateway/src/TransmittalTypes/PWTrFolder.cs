namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	/// <summary>
	/// Transmittal specific folder
	/// </summary>
	public class PWTrFolder
	{
		/// <summary>
		/// Uri of the folder
		/// </summary>
		public string Uri;

		/// <summary>
		/// Gets or sets Id of the folder
		/// </summary>
		public int Id;

		/// <summary>
		/// Gets or sets Id of the parent folder
		/// </summary>
		public int ParentId;

		/// <summary>
		/// Gets or sets Name of the folder
		/// </summary>
		public string Name;
	}
}
