using System.Windows.Forms;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for New Sheet command
    /// </summary>
	public class NewSheet : CommandBase
	{
        // 32958 Could be WM_ command also ID_VIEW_NEW_SHEET
		public NewSheet() : base(32958, "ID_VIEW_NEW_SHEET") { }
	}
}
