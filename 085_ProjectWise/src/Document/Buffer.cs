namespace ProjectWise.Document
{
	using System;
	using System.Runtime.InteropServices;
	
	/// <summary>
	/// Provides access to document engine where documents are selected.
	/// Please use documents collection for access Select functions.
	/// </summary>
	public sealed partial class Buffer : ProjectWise.Buffer
	{
		internal unsafe Buffer(ProjectId parent,
							   string docFileName,
							   String docName,
							   String docDesc,
							   String docVersion)
			: base(
				Module1.SelectDocumentDataBufferByStrings(
					   parent,
					   docFileName,
					   docName,
					   docDesc,
					   docVersion))
		{
		}

		/// <summary>
		/// Returns the document's ID.
		/// </summary>
		public int GetId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.ID, ulIdx);
		}

		/// <summary>
		/// Returns the document's Guid.
		/// </summary>
		public System.Guid GetGuid(UInt32 ulIdx)
		{
			return GetGuidProperty((UInt32)Property.DocGuid,
								 ulIdx);
		}

		/// <summary>
		/// Returns the Project ID of the document.
		/// </summary>
		public int GetProjectId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.ProjectID, ulIdx);
		}

		/// <summary>
		/// Returns the Project Guid of the document.
		/// </summary>
		public System.Guid GetProjectGuid(UInt32 ulIdx)
		{
			return GetGuidProperty((UInt32)Property.ProjGuid,
								 ulIdx);
		}

		/// <summary>
		/// Returns the name of the document.
		/// </summary>
		public String GetName(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Name,
								ulIdx);
		}

		/// <summary>
		/// Returns the Filename of the document.
		/// </summary>
		public String GetFileName(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.FileName,
								ulIdx);
		}

		/// <summary>
		/// Returns the description of the document.
		/// </summary>
		public String GetDescription(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Desc,
								ulIdx);
		}

		/// <summary>
		/// Returns the file's update time.
		/// </summary>
		public String GetFileUpdateTime(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.FileUpdateTime,
				ulIdx);
		}

		/// <summary>
		/// Returns the last time the document was last updated.
		/// </summary>
		public String GetUpdateTime(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.UpdateTime,
								ulIdx);
		}

		/// <summary>
		/// Returns the document's file's size. (Kilobytes)
		/// </summary>
		public UInt64 GetSize(UInt32 ulIdx)
		{
			return GetUint64Property((UInt32)Property.Size,
								   ulIdx);
		}

		/// <summary>
		/// Returns the Date/Time that the file was Created.
		/// </summary>
		public String GetCreateTime(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.CreateTime,
				ulIdx);
		}

		/// <summary>
		/// Return the original document guid.
		/// </summary>
		public System.Guid GetOrigGuid(UInt32 ulIdx)
		{
			return GetGuidProperty((UInt32)Property.OrigGuid,
								 ulIdx);
		}

		/// <summary>
		/// Returns the Item Type of the document.
		/// </summary>
		public ItemType GetItemType(UInt32 ulIdx)
		{
			return (ItemType)GetNumericProperty((UInt32)Property.ItemType,
								ulIdx);
		}

		/// <summary>
		/// Returns the File Type of the document.
		/// </summary>
		public FileType GetFileType(UInt32 ulIdx)
		{
			return (FileType)GetNumericProperty((UInt32)Property.FileType,
								ulIdx);
		}

		/// <summary>
		/// Returns the application id controlling an item.
		/// </summary>
		public int GetApplicationId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.ApplicationID,
								ulIdx);
		}

		/// <summary>
		/// Helper enumeration to get info from buffer by numeric index
		/// of a field.
		/// </summary>
		public enum Property
		{
			ID = 1,
			VersionNumber = 2,
			ProposalNumber = 3,
			CreatorID = 4,
			UpdaterID = 5,
			UserID = 6,
			Size = 7,
			FileType = 8,
			ItemType = 9,
			StorageID = 10,
			SetID = 11,
			SetType = 12,
			WorkFlowID = 13,
			StateID = 14,
			ApplicationID = 15,
			DepartmentID = 16,
			OriginalNumber = 18,
			IsOutToMe = 19,
			Name = 20,
			FileName = 21,
			Desc = 22,
			Version = 23,
			CreateTime = 24,
			UpdateTime = 25,
			DMSStatus = 26,
			DMSDate = 27,
			Node = 28,
			ProjectID = 29,
			Access = 30,
			IsLogicalSetMaster = 31,
			IsRedlineMaster = 32,
			IsRefMaster = 33,
			IsSatelliteMaster = 34,
			HasFinalStatus = 35,
			Manager = 36,
			FileUpdater = 37,
			LastRtLocker = 38,
			ItemFlags = 39,
			FileUpdateTime = 40,
			LastRtLockTime = 41,
			IsUrl = 45,
			MgrType = 44,
			UrlName = 46,
			DocGuid = 47,
			ProjGuid = 48,
			OrigGuid = 49,
			WSpaceProfID = 50,
			Is3DFile = 51,
			Is2DFile = 52,
			FileRevision = 53,
			Overlaps = 54,
			LocationID = 55,
			MimeType = 56,
			LocationSource = 58,
		}
	} // class Buffer
}
