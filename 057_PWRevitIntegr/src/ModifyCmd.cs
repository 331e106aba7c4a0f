/*
 * Declares a command built on CommandBase whose Execute runs only the standard handling.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;


namespace PWRevitIntegr
{
    #region Command Modify

    public class ModifyCmd : CommandBase
    {
        public ModifyCmd()
            : base(0, "ID_BUTTON_SELECT")
        {
        }

        /// <summary>
        /// Always reports Succeeded once DoStdCommandHandling returns; any exception from it
        /// propagates.
        /// </summary>
        public override Result Execute()
        {
            DoStdCommandHandling();
            return Result.Succeeded;
        }
    }

    #endregion
}
