/*
 * Exposes one public string constant, SetPropertyNull, for callers of the library.
 */
namespace Bentley.REST.Yarc.Constants
{
	public static class YarcConstants
	{
		public const string SetPropertyNull = "4af0b4fc-2fdb-4ba7-8c65-974dd86d5f8ff3a80c33-f42a-49cd-bdfb-0f8964e1b8a3";
	}
}
