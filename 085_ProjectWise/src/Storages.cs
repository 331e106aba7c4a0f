namespace ProjectWise
{
	using System;

	/// <summary>
	/// Datasource storage utilities and accessors.
	/// </summary>
	public class Storages
	{
		private readonly Datasource ds;

		internal Storages(Datasource datasource)
		{
			this.ds = datasource;
		}

		#region SELECT

		/// <summary>
		/// Selects all storages, available in the datasource.
		/// </summary>
		public Storage.Properties[] Select()
		{
			using(ActiveDatasourceSwitch s = new ActiveDatasourceSwitch(ds.Handle))
			{
				Storage.Buffer buf = new Storage.Buffer();
				Storage.Properties[] storages =
					new Storage.Properties[buf.Length];

				for (UInt32 i = 0 ; i < buf.Length ; ++i)
					storages[i] = new Storage.Properties(buf, i);
				return storages;
			}
		}

		#endregion // Select
	} // class Storages
}
