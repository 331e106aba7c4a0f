using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Modify command. This command is sent with empty wm_param so 
    /// reflection is used with null ID for command because (as I guess) it is not possible to change list in vtable
    /// </summary>
    public class ModifyCmd : CommandBase
    {
        // 0
        public ModifyCmd() : base(0, "ID_BUTTON_SELECT")
        {
        }
        // Override and execute Revit command without integration
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }
}
