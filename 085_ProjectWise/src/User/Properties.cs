namespace ProjectWise.User
{
	using System;

	/// <summary>
	/// Utility class to query user properties values.
	/// </summary>
	public class Properties
	{
		private readonly Buffer Buff;
		private readonly UInt32 Idx;

		/// <summary>
		/// Initializes a new instance of the Properties class.
		/// </summary>
		/// <param name="buffer">
		/// Buffer to read properties from.
		/// </param>
		/// <param name="idx">
		/// Index of the buffer record, that contains properties read.
		/// </param>
		internal Properties(Buffer buffer, UInt32 idx)
		{
			this.Buff = buffer;
			this.Idx = idx;
		}

		/// <summary>
		/// Returns the PW user id of the user. Returns -1 if no user id,
		/// e.g.Document Manager web
		/// services, uses this for requesting the document list.
		/// </summary>
		public int Id
		{
			get
			{
				return this.Buff.GetId(Idx);
			}
		}

		/// <summary>
		/// Returns the login name of a user.
		/// Login name must be unique.
		/// </summary>
		public String Name
		{
			get
			{
				return this.Buff.GetName(Idx);
			}
		}

		/// <summary>
		/// Returns the description of a user.
		/// </summary>
		public String Description
		{
			get
			{
				return this.Buff.GetDescription(Idx);
			}
		}

		/// <summary>
		/// Returns a user's password.
		/// </summary>
		public String Password
		{
			get
			{
				return this.Buff.GetPassword(Idx);
			}
		}

		/// <summary>
		/// Returns the email address of a user.
		/// </summary>
		public String Email
		{
			get
			{
				return this.Buff.GetEmail(Idx);
			}
		}

		/// <summary>
		/// Returns the type of user.
		/// </summary>
		public Type Type
		{
			get
			{
				return
					this.Buff.GetType(Idx) == "D"
						? Type.Disabled
							: Type.Enabled;
			}
		}

		/// <summary>
		/// Returns the security provider ID.
		/// </summary>
		public String SecurityProvider
		{
			get
			{
				return this.Buff.GetSecProvider(Idx);
			}
		}

		/// <summary>
		/// Returns a value indicating if user is disabled.
		/// </summary>
		public bool IsDisabled
		{
			get
			{
				return (Buff.GetFlags(Idx) & 1)
						!= 0;
			}
		}

		/// <summary>
		/// Returns the time/date for when the user was created.
		/// </summary>
		public DateTime CreationDate
		{
			get
			{
				return DateTime.Parse(this.Buff.GetCreationDate(Idx));
			}
		}
	} // class Properties
}
