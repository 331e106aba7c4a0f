using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.UI.Selection;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Synchronize dialog
    /// </summary>
	public class SyncWithCentral : SaveToCentral
	{
        // Fucntion is used to add hook handling message for Synchronize dialog
        [return: MarshalAs(UnmanagedType.U1)]
		public override bool SetHook(long lDocID)
		{
            RevitPlugin.Instance.SyncOnEvent = false;
            return Utils.UpdateCentralFile_Before(lDocID);
        }
    }
}
