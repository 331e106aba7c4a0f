/*
 * Revit command with two roles sharing static state. Called from the ribbon, it toggles the
 * project browser, using the dockable pane while a document is open and the standalone window
 * otherwise. ExecuteInCommandContext instead stores a delegate in a static field and fires this
 * same command by Id, so the delegate runs inside an external command context; Execute runs it,
 * records its return value in ActionResult and clears the field.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using PwdiProjectPresentation;

namespace ProjectPlugin
{
	[Transaction(TransactionMode.Manual)]
	[Regeneration(RegenerationOption.Manual)]
	[Journaling(JournalingMode.NoCommandData)]
	public class PwdiProjectBrowserCommand : IExternalCommand
	{
		public delegate bool ActionToExecuteInCommand();
		public delegate bool ActionToExecuteInCommandEx(ExternalCommandData commandData, ref string message, ElementSet elements);

		/// <summary>
		/// At most one pending action of each kind; each is set just before the command is fired
		/// and cleared afterwards.
		/// </summary>
		private static ActionToExecuteInCommand Action = null;
		private static ActionToExecuteInCommandEx ActionEx = null;

		/// <summary>
		/// Holds the last action's return value until ExecuteInCommandContext reads it.
		/// </summary>
		private static bool ActionResult = false;

		/// <summary>
		/// The Id embeds localized strings, so it changes with the UI language.
		/// </summary>
		public static string Id => "CustomCtrl_%PWRevitIntegr_ID%" + LocalizedStrings.ProjectWise + "%" + LocalizedStrings.Project;

		public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
		{
			using (new ScopesLogger())
			{
				// A pending Action takes precedence over ActionEx, and either one suppresses the
				// toggle entirely.
				if (Action != null)
				{
					ActionResult = Action();
					Action = null;
					return Result.Succeeded;
				}
				else if (ActionEx != null)
				{
					ActionResult = ActionEx(commandData, ref message, elements);
					ActionEx = null;
					return Result.Succeeded;
				}
				else if (Application.Instance.UIApp.ActiveUIDocument != null)
				{
					var dokPane = Application.Instance.UIApp.GetDockablePane(Application.Instance.PwdiProjectBrowserId);
					if (dokPane.IsShown())
						dokPane.Hide();
					else
					{
						dokPane.Show();
						Application.Instance.SetupPanels();
					}
				}
				else if (Application.Instance.ProjectBrowser.Visibility == System.Windows.Visibility.Visible)
				{
					Application.Instance.ProjectBrowser.HideWindow();
				}
				else
					Application.Instance.ProjectBrowser.Show(Application.Instance.ProjectViewModel);
				return Result.Succeeded;
			}
		}

		/// <summary>
		/// Runs the action in an external command context.
		/// </summary>
		public static bool ExecuteInCommandContext(ActionToExecuteInCommand action)
		{
			using (new ScopesLogger())
			{
				Action = action;
				UIFrameworkServices.ExternalCommandHelper.executeExternalCommand(Id);
				// Clearing again ensures a later ribbon click toggles the browser instead of
				// rerunning this action.
				Action = null;
				return ActionResult;
			}
		}
		public static bool ExecuteInCommandContext(ActionToExecuteInCommandEx action)
		{
			using (new ScopesLogger())
			{
				ActionEx = action;
				UIFrameworkServices.ExternalCommandHelper.executeExternalCommand(Id);
				ActionEx = null;
				return ActionResult;
			}
		}		
	}
}
