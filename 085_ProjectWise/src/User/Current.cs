namespace ProjectWise.User
{
	using System;
	
	/// <summary>
	/// Datasource user utilities and accessors that relate
	/// to current datasource user.
	/// </summary>
	public class Current
	{
		private readonly Datasource ds;
		
		/// <summary>
		/// Initializes a new instance of the Current class.
		/// </summary>
		/// <param name="datasource">
		/// Datasource to bind to.
		/// </param>
		internal Current(Datasource datasource)
		{
			this.ds = datasource;
		}
		
		/// <summary>
		/// Gets a value indicating whether current datasource user
		/// is administrator.
		/// </summary>
		public bool IsAdmin
		{
			get
			{
				using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(ds.Handle))
				{
					return 0 != Module1.aaApi_IsCurrentUserAdmin();
				}
			}
		}

		/// <summary>
		/// Gets id of the current datasource user.
		/// If the user is "external", returns
		/// VLTST_NO_USER = -1.
		/// </summary>
		public int Id
		{
			get
			{
				using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(ds.Handle))
				{
					return Module1.aaApi_GetCurrentUserId();
				}
			}
		}

		/// <summary>
		/// Issues a token that can be used to login without typing
		/// password.
		/// </summary>
		public String IssueLoginToken()
		{
			return Users.IssueLoginToken(ds, null);
		}
	}
}
