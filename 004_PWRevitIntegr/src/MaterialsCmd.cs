using System.Xml.Serialization;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Materials command
    /// </summary>
    public class MaterialsCmd : CommandBase
    {
        // 33184 Could be WM_ command also
        public MaterialsCmd(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId) { }
        // ID_SETTINGS_MATERIALS
        public MaterialsCmd() : base(33184, "ID_SETTINGS_MATERIALS") { }
    }
}
