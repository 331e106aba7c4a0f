/*
 * Availability handler that Revit can consult to decide whether a command may run; it enables the
 * command unconditionally.
 */
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;

namespace PWRevitIntegr
{
    public class CustomCommandsEnabler : IExternalCommandAvailability
    {
        #region IExternalCommandAvailability Members

        public virtual bool IsCommandAvailable(UIApplication pAppData, CategorySet pCategorySet)
        {
            // Neither the application nor the selected categories are inspected, so every context
            // reports the command as available.
            return true;
        }

        #endregion
    }
}
