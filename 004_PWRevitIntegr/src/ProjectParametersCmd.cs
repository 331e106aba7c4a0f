using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Project Parameters command.
    /// It is not possible to edit modified file since Revit bypasses
    /// Enable Tools check event for this file. Workaround is to
    /// enable-edit message box reply and call this command.
    /// </summary>
	public class ProjectParametersCmd : CommandBase
	{
        // ID_SETTINGS_PROJECT_PARAMETERS 33855
		public ProjectParametersCmd() : base(33855, "ID_SETTINGS_PROJECT_PARAMETERS") { }
    }
}
