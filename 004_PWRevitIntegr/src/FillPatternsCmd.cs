using System.Xml.Serialization;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Fill Patterns command
    /// </summary>
    public class FillPatternsCmd : CommandBase
    {
        // 33163
        public FillPatternsCmd() : base(33163, "ID_SETTINGS_FILLPATTERNS") { }
        }
}
