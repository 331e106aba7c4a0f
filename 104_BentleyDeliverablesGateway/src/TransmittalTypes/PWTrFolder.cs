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

		public PWTrFolder()
		{
		}

		/// <summary>
		/// A folder of an earlier version of the package; getFolderId(folderId, packageId) gives the integer ids
		/// of the folders gathered (a folder under the package's root has no parent among them: -1)
		/// </summary>
		public PWTrFolder(BTSTypes.OutgoingPackageFolder folder, System.Func<System.Guid, System.Guid, int> getFolderId)
		{
			Uri = folder.Id.ToString();
			Name = folder.Name;
			Id = getFolderId(folder.Id, folder.Package.Id);
			ParentId = folder.ParentFolder?.ParentFolder != null ? getFolderId(folder.ParentFolder.Id, folder.Package.Id) : -1;
		}
	}
}
