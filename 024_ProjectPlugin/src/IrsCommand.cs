/*
 * Revit command that toggles the issues palette: it hides the palette when visible, otherwise
 * shows it and reruns panel setup; with no active document it does nothing.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProjectPresentation;
using ProjectPlugin.ProjectEditors;

namespace ProjectPlugin
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	[Journaling(JournalingMode.NoCommandData)]
	public class IrsCommand : IExternalCommand
	{
		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			using (new ScopesLogger())
			{
				if (Application.Instance.UIApp.ActiveUIDocument != null)
				{
					IssuesPalette palette = Application.Instance.IssuesPallete;
					if (palette.Visibility == System.Windows.Visibility.Visible)
						palette.HideWindow();
					else
					{
						palette.Show();
						// Panel setup runs only on the show path.
						Application.Instance.SetupPanels();
					}
				}
				return Result.Succeeded;
			}
		}
	}
}
