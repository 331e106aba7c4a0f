using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Repository;

namespace Bentley.ECOM.ProjectWiseProvider
{
	/// <summary>
	/// A datasource flag: the DMS keeps it as a number, 1 for set.
	/// </summary>
	class BooleanSetting : SingleSetting<bool>
	{
		public BooleanSetting(string propertyAccessor)
			: base(propertyAccessor)
		{
		}

		protected override bool RetrieveValue(RepositoryConnection connection)
		{
			IECPropertyValue pv = RetrievePropertyValue(connection);
			if (null == pv || pv.IsNull)
			{
				return false;
			}
			return System.Convert.ToInt32(pv.NativeValue) == 1;
		}
	}

	/// <summary>
	/// A datasource text setting.
	/// </summary>
	class StringSetting : SingleSetting<string>
	{
		public StringSetting(string propertyAccessor)
			: base(propertyAccessor)
		{
		}

		protected override string RetrieveValue(RepositoryConnection connection)
		{
			IECPropertyValue pv = RetrievePropertyValue(connection);
			return (null == pv || pv.IsNull) ? null : pv.StringValue;
		}
	}
}
