namespace ProjectWise
{
	using System;
	
	/// <summary>
	/// Datasource user utilities and accessors.
	/// </summary>
	public partial class Users
	{
		private readonly Datasource ds;
		
		/// <summary>
		/// Current returns Current class.
		/// </summary>
		public readonly User.Current Current;
		
		internal Users(Datasource datasource)
		{
			this.ds = datasource;
			this.Current = new User.Current(datasource);
		}
		
		/// <summary>
		/// Issues a token that can be used to login as the specified
		/// user without typing a password.
		/// </summary>
		/// <param name="userName">
		/// Username to issue the token for. Caller must be PW admin.
		/// If null, defaults to the current user.
		/// </param>
		public String IssueLoginToken(String userName)
		{
			return Users.IssueLoginToken(ds, userName);
		}
		
		#region SELECT

		/// <summary>
		/// Selects user by id.
		/// </summary>
		public unsafe User.Properties Select(int userId)
		{
			using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(ds.Handle))
			{
				User.Buffer buf = new User.Buffer(Module1.aaApi_SelectUserDataBufferById(userId));
				return buf.Length == 1 ? new User.Properties(buf, 0) : null;
			}
		}
	
		/// <summary>
		/// Selects all users in the datasource.
		/// </summary>
		public User.Properties[] Select()
		{
			using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(ds.Handle))
			{
				User.Buffer buf = new User.Buffer();
				User.Properties[] users =
					new User.Properties[buf.Length];

				for (UInt32 i = 0 ; i < buf.Length ; ++i)
					users[i] = new User.Properties(buf, i);
				return users;
			}
		}

		#endregion // Select
	}
}
