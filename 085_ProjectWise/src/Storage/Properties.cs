namespace ProjectWise.Storage
{
	using System;

	/// <summary>
	/// Utility class to query storage information properties.
	/// </summary>
	public class Properties
	{
		private readonly Buffer Buff;
		private readonly UInt32 Idx;

		/// <summary>
		/// Construct Storage.Properties by buffer and index of a storage
		/// description.
		/// </summary>
		internal Properties(Buffer buffer, UInt32 idx)
		{
			this.Buff = buffer;
			this.Idx = idx;
		}

		/// <summary>
		/// Returns the Id of storage.
		/// </summary>
		public int Id
		{
			get
			{
				return this.Buff.GetId(Idx);
			}
		}

		/// <summary>
		/// Returns the name of the storage
		/// </summary>
		public String Name
		{
			get
			{
				return this.Buff.GetName(Idx);
			}
		}

		/// <summary>
		/// Returns the description of the storage.
		/// </summary>
		public String Description
		{
			get
			{
				return this.Buff.GetDescription(Idx);
			}
		}

		/// <summary>
		/// Returns the host name for storage.
		/// </summary>
		public String Node
		{
			get
			{
				return this.Buff.GetNode(Idx);
			}
		}

		/// <summary>
		/// Returns the path to storage.
		/// </summary>
		public String Path
		{
			get
			{
				return this.Buff.GetPath(Idx);
			}
		}

		/// <summary>
		/// Returns the protocol to the storage.
		/// </summary>
		public String Protocol
		{
			get
			{
				return this.Buff.GetProtocol(Idx);
			}
		}
	} // class Properties
}
