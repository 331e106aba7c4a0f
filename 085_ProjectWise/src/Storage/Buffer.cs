namespace ProjectWise.Storage
{
	using System;

	/// <summary>
	/// Provides access to storage engine where storage information is
	/// selected. Please use storages collection for access Select
	/// functions.
	/// </summary>
	public sealed class Buffer : ProjectWise.Buffer
	{
		/// <summary>
		/// Constructs the buffer by provided handle obtained
		/// by call of one of estabilshed functions.
		/// </summary>
		internal unsafe Buffer()
			: base(ProjectWise.Buffer.Select(ProjectWise.Buffer.SelectType.Storage))
		{
		}

		/// <summary>
		/// Returns the internal id of the storage.
		/// </summary>
		public int GetId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.Id, ulIdx);
		}

		/// <summary>
		/// Returns the name of storage.
		/// </summary>
		public String GetName(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Name, ulIdx);
		}

		/// <summary>
		/// Returns the description of storage.
		/// </summary>
		public String GetDescription(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Desc, ulIdx);
		}

		/// <summary>
		/// Returns the host name for storage
		/// </summary>
		public String GetNode(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Path, ulIdx);
		}

		/// <summary>
		/// Returns the path of storage.
		/// </summary>
		public String GetPath(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Node, ulIdx);
		}

		/// <summary>
		/// Returns the protocol of storage.
		/// </summary>
		public String GetProtocol(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Protocol, ulIdx);
		}

		/// <summary>
		/// Helper enumeration for accesing information in the buffer
		/// by numeric property index.
		/// </summary>
		public enum Property
		{
			Id = 1,
			Name = 2,
			Desc = 3,
			Path = 4,
			Node = 4,
			Protocol = 6,
			DisplayName = 7
		}
	} // class Buffer
}
