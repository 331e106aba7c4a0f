using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Edit Shared Parameters command.
    /// It is not possible to edit modified file since Revit bypasses
    /// Enable Tools check event for this file. Workaround is to
    /// enable-edit message box reply and call this command.
    /// </summary>
    public class EditSharedParametersCmd : CommandBase
    {
        // ID_FILE_EXTERNAL_PARAMETERS 33748
        public EditSharedParametersCmd() : base(33748, "ID_FILE_EXTERNAL_PARAMETERS") { }
    }
}
