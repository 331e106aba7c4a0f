namespace ProjectWise
{
	/// <summary>
	/// Datasource sets utilities and accessors.
	/// </summary>
	public class Sets
	{
		private readonly Datasource ds;

		internal Sets(Datasource datasource)
		{
			this.ds = datasource;
		}
	}
}
