namespace ProjectWise.User
{
	using System;
	using System.Runtime.InteropServices; // for API typedefs.

	/// <summary>
	/// Provides access to information from user engine, that is
	/// selected buffer object.
	/// Please use users collection for access Select functions.
	/// </summary>
	public sealed class Buffer : ProjectWise.Buffer
	{
		/// <summary>
		/// Constructs the buffer by provided handle obtained by call
		/// of one of estabilshed functions.
		/// </summary> 
		internal unsafe Buffer()
			: base(ProjectWise.Buffer.Select(ProjectWise.Buffer.SelectType.User))
		{
		}

		/// <summary>
		/// Contstructs the buffer by provided handle obtained by call
		/// of one of estabilshed functions.
		/// </summary>
		internal unsafe Buffer(void* e)
			: base(e)
		{
		}

		/// <summary>
		/// Returns the PW user id of the user. Returns -1 if no user id,
		/// e.g Document Manager web
		/// services, uses this for requesting the document list.
		/// </summary>
		public int GetId(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.Id, ulIdx);
		}

		/// <summary>
		/// Returns the login name of a user.
		/// Login name must be unique.
		/// </summary>
		public String GetName(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Name, ulIdx);
		}

		/// <summary>
		/// Returns the description of a user.
		/// </summary>
		public String GetDescription(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Desc, ulIdx);
		}

		/// <summary>
		/// Returns a user's password.
		/// </summary>
		public String GetPassword(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Password, ulIdx);
		}

		/// <summary>
		/// Returns the email address of a user.
		/// </summary>
		public String GetEmail(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Email, ulIdx);
		}

		/// <summary>
		/// Returns the lookup name of the security type.
		/// </summary>
		public String GetType(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.Type, ulIdx);
		}

		/// <summary>
		/// Returns the lookup name of the owning security provider.
		/// </summary>
		public String GetSecProvider(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.SecProvider, ulIdx);
		}

		/// <summary>
		/// Returns the flags fot the user.
		/// </summary>
		public int GetFlags(UInt32 ulIdx)
		{
			return GetNumericProperty((UInt32)Property.Flags, ulIdx);
		}

		/// <summary>
		/// Returns the time/date for when the user was created.
		/// </summary>
		public String GetCreationDate(UInt32 ulIdx)
		{
			return GetStringProperty((UInt32)Property.CreationDate, ulIdx);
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
			Password=4,
			Email = 5,
			Type = 6,
			SecProvider = 7,
			Flags = 8,
			CreationDate = 9
		}
	} // class Buffer
}
