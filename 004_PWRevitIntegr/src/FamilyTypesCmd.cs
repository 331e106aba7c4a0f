using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Family Types command.
    /// It is not possible to edit modified file since Revit bypasses
    /// Enable Tools check event for this file. Workaround is to
    /// enable-edit message box reply and call this command.
    /// </summary>
    public class FamilyTypesCmd : CommandBase
    {
        // ID_FAMILY_TYPE 33203
        public FamilyTypesCmd() : base(33203, "ID_FAMILY_TYPE") { }
    }
}
