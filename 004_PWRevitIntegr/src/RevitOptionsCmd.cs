using System.Xml.Serialization;
using System.Windows.Forms;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using System.Runtime.InteropServices;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Revit Options command
    /// </summary>
    public class RevitOptionsCmd : CommandBase
    {
        public RevitOptionsCmd() : base(33195, "ID_Options") { }
        // Reset hook and bypass actual processing
        public override Result Execute()
        {
            unsafe
            {
                DoStdCommandHandling();
                // In Revit 2013 while pressing cancel message box belonged
                // to within Options dialog is routed to the Revit main window !!!!
                // Resetting hooks fixes things in any case
                NativeModule.UnhookWindowsHookEx(NativeModule.m_hMessageBoxHook);
                NativeModule.m_pMessageBoxHook = null;
                NativeModule.UnhookWindowsHookEx(NativeModule.m_hForceCanceledItemHook);
                NativeModule.m_pForceCanceledItemHook = null;
                DocumentStorage.Logger.WriteTrace("Hooks reset");
            }
            return Result.Succeeded;
        }
    }
}
