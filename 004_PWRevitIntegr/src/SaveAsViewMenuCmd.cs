using System.IO;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Intercept Save As View In File command (Save As>View in File...  from button menu)
    /// </summary>
    public class SaveAsViewMenuCmd : CommandBase
    {
        // Command ID = 42312
        public SaveAsViewMenuCmd() : base(42312, "ID_SAVE_VIEWS_TO_FILE") { }
    }
}
