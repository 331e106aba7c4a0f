/*
 * Marks the project browser command as available in every context, including when no document is
 * open.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace ProjectPlugin
{
	public class PwdiProjectBrowserCommandAvailability : IExternalCommandAvailability
	{
		public bool IsCommandAvailable(UIApplication applicationData, CategorySet selectedCategories)
		{
			return true;
		}
	}
}
