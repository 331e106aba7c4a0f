/*
 * Extension methods that test whether a string is an ODMA identifier and pull out its datasource
 * part.
 */
namespace PwdiProjectPresentation
{
	public static class OdmaidExctenstions
	{
		public static string GetDatasource(this string odmaid)
		{
			if (string.IsNullOrEmpty(odmaid))
			{
				return null;
			}

			// Takes the text after the first "!C": "x!Cdb" yields "db", while "x!C" yields null.
			var indexOfC = odmaid.IndexOf("!C", System.StringComparison.InvariantCulture);
			if (indexOfC == -1 || indexOfC + "!C".Length >= odmaid.Length)
			{
				return null;
			}

			return odmaid.Substring(indexOfC + "!C".Length);
		}

		public static bool IsOdmaid(this string odmaid)
		{
			return odmaid.StartsWith("::ODMA");
		}
	}
}
