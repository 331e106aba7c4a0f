namespace ProjectWise.Document
{
	using System;

	/// <summary>
	/// Utility class to query document properties values., that is
	/// returned by Select function call.
	/// </summary>
	public partial class Properties
	{
		private readonly Buffer Buff;
		private readonly UInt32 Idx;

		/// <summary>
		/// Construct Document.Properties by buffer and index of a document
		/// description.
		/// </summary>
		internal Properties(Buffer buffer, UInt32 idx)
		{
			this.Buff = buffer;
			this.Idx = idx;
		}

		/// <summary>
		/// Returns an id of the document.
		/// </summary>
		public DocumentId Id
		{
			get
			{
				return
					new DocumentId(this.Buff.GetGuid(this.Idx));
			}
		}

		/// <summary>
		/// Returns an id of a project that owns this document.
		/// </summary>
		public ProjectId Project
		{
			get
			{
				return
					new ProjectId(this.Buff.GetProjectGuid(Idx));
			}
		}

		/// <summary>
		/// Returns the name of the document.
		/// </summary>
		public String Name
		{
			get
			{
				return this.Buff.GetName(Idx);
			}
		}

		/// <summary>
		/// Returns the Filename of the document.
		/// </summary>
		public String FileName
		{
			get
			{
				return this.Buff.GetFileName(Idx);
			}
		}

		/// <summary>
		/// Returns the description of the document.
		/// </summary>
		public String Description
		{
			get
			{
				return this.Buff.GetDescription(Idx);
			}
		}

		/// <summary>
		/// Returns the last time the document's file was updated.
		/// </summary>
		public DateTime FileUpdateTime
		{
			get
			{
				return DateTime.Parse(this.Buff.GetFileUpdateTime(Idx));
			}
		}

		/// <summary>
		/// Returns the document's file's size. (Kilobytes)
		/// </summary>
		public UInt64 Size
		{
			get
			{
				return this.Buff.GetSize(Idx);
			}
		}

		/// <summary>
		/// Returns the Date/Time that the file was Created.
		/// </summary>
		public DateTime CreateTime
		{
			get
			{
				return DateTime.Parse(this.Buff.GetCreateTime(Idx));
			}
		}

		/// <summary>
		/// Returns the last update time of the document.
		/// </summary>
		public DateTime UpdateTime
		{
			get
			{
				return DateTime.Parse(this.Buff.GetUpdateTime(Idx));
			}
		}

		/// <summary>
		/// Return the original document guid.
		/// </summary>
		public System.Guid OrigGuid
		{
			get
			{
				return this.Buff.GetOrigGuid(Idx);
			}
		}

		/// <summary>
		/// Returns the Item Type of the document.
		/// </summary>
		public ItemType IType
		{
			get
			{
				return this.Buff.GetItemType(Idx);
			}
		}

		/// <summary>
		/// Returns the File Type of the document.
		/// </summary>
		public FileType FType
		{
			get
			{
				return this.Buff.GetFileType(Idx);
			}
		}

		/// <summary>
		/// Returns the application id controlling an item.
		/// </summary>
		public int ApplicationId
		{
			get
			{
				return this.Buff.GetApplicationId(Idx);
			}
		}
	} // class Properties
}
