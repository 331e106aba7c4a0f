/*
 * Finds the Revit release year by scanning the folder names in the running executable's path,
 * returning null when none matches.
 */
using System.Diagnostics;
using System.Linq;
using System.Text.RegularExpressions;

namespace PwdiProjectPresentation
{
	public class AppUtils
	{
		public static string GetRevitVersionYear()
		{
			var mutex = Process.GetCurrentProcess().MainModule.FileName;
			mutex = mutex.Replace('\\', '/');
			// The first path segment containing "Revit " plus four digits wins, so ".../Revit
			// 2019/x.exe" yields "2019".
			var revitVerExp = new Regex(@"Revit (\d{4})");
			string revit = mutex.Split('/').FirstOrDefault(s => revitVerExp.IsMatch(s));
			if (revit == null)
			{
				var revit2016VertsExp = new Regex(@"Revit [a-zA-z]+ 2016");
				revit = mutex.Split('/').FirstOrDefault(s => revit2016VertsExp.IsMatch(s));
				if( revit != null )
				{
					return "2016";
				}
			}

			if (revit != null)
			{
				var revitYear = revitVerExp.Match(revit);
				return revitYear.Groups[1].ToString();
			}

			return null;
		}
	}
}
