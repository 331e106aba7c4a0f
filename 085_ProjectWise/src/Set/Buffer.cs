namespace ProjectWise.Set
{
	using System;

	/// <summary>
	/// Provides access to document engine where member
	/// information is set.
	/// </summary>
	public sealed class Buffer : ProjectWise.Buffer
	{
		/// <summary>
		/// Contstructs the buffer by provided handle obtained by call
		/// of one of estabilshed functions.
		/// </summary>
		internal unsafe Buffer(void* e)
			: base(e)
		{
		}

		/// <summary>
		/// returns the internal database id for the set member.
		/// </summary>
		public int GetId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.ID, ulIdx);
		}

		/// <summary>
		/// Returns the member type for the document in the set */
		/// </summary>
		public int GetType(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.TYPE, ulIdx);
		}

		/// <summary>
		/// Returns the member id property for the document in the set */
		/// </summary>
		public int GetMemberId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.MEMBERID,
				ulIdx);
		}

		/// <summary>
		/// Returns the guid of the document in the set */
		/// </summary>
		public System.Guid GetGuid(UInt32 ulIdx)
		{
			return GetGuidProperty((UInt32)Property.SDOCGUID,
								 ulIdx);
		}

		/// <summary>
		/// Returns the project ID of the document in the set. */
		/// </summary>
		public int GetProjectId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.SET_PROJECTID,
				ulIdx);
		}

		/// <summary>
		/// Returns the document ID of the document in the set. */
		/// </summary>
		public int GetDocumentId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.SET_ITEMID,
				ulIdx);
		}

		/// <summary>
		/// Returns the transfer behavior for the document in the set */
		/// </summary>
		public String GetTransferType(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.TRANSFER,
				ulIdx);
		}

		/// <summary>
		/// Returns the relationship of the document in the set. */
		/// </summary>
		public int GetRelation(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.RELATION,
				ulIdx);
		}

		/// <summary>
		/// Returns the parent guid of the document in the set */
		/// </summary>
		public System.Guid GetParentGuid(UInt32 ulIdx)
		{
			return GetGuidProperty((UInt32)Property.PDOCGUID,
				ulIdx);
		}

		/// <summary>
		/// Returns the parent project id of the document in the set */
		/// </summary>
		public int GetParentProjectId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.PARENT_PROJECTID,
				ulIdx);
		}

		/// <summary>
		/// Returns the parent document id of the document in the set */
		/// </summary>
		public int GetParentDocumentId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.PARENT_ITEMID,
				ulIdx);
		}

		/// <summary>
		/// Returns the child guid of the document in the set */
		/// </summary>
		public System.Guid GetChildGuid(UInt32 ulIdx)
		{
			return GetGuidProperty((UInt32)Property.CDOCGUID,
				ulIdx);
		}

		/// <summary>
		/// Returns the child project id of the document in the set */
		/// </summary>
		public int GetChildProjectId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.CHILD_PROJECTID,
				ulIdx);
		}

		/// <summary>
		/// Returns the child document id of the document in the set */
		/// </summary>
		public int GetChildDocumentId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.CHILD_ITEMID,
				ulIdx);
		}

		/// <summary>
		/// Returns the member id property for the document in the set */
		/// </summary>
		public Int16 GetFlags(UInt32 ulIdx)
		{
			return (Int16)GetNumericProperty((UInt32)Property.FLAGS,
				ulIdx);
		}

		/// <summary>
		/// Helper flags for accesing information in the buffer
		/// by numeric field index.
		/// </summary>
		public enum Property
		{
			ID = 1,
			MEMBERID = 2,
			FLAGS = 15,
			CDOCGUID = 14,
			PDOCGUID = 13,
			SDOCGUID = 12,
			SET_ITEMID = 11,
			SET_PROJECTID = 10,
			TRANSFER = 9,
			RELATION = 8,
			CHILD_ITEMID = 7,
			CHILD_PROJECTID = 6,
			PARENT_ITEMID = 5,
			PARENT_PROJECTID = 4,
			TYPE = 3
		}
	} // class Buffer
}
