using System.Windows.Forms;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Decal Types dialog
    /// </summary>
    public class DecalTypes : CommandBase
    {
        private bool m_bCheckDecalsExist;

        public DecalTypes(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
        {
            m_bCheckDecalsExist = true;
        }
        // 33188 Could be WM_ command also
        public DecalTypes() : base(33188, "ID_SETTINGS_DECAL_TYPES")
        {
            m_bCheckDecalsExist = false;
        }
    }

    /// <summary>
    /// Command handler for Place Decal command
    /// </summary>
    public class PlaceDecal : DecalTypes
    {
        // 33789 Could be WM_ command also ID_RM_CREATE_DECAL
        public PlaceDecal() : base(33789, "ID_RM_CREATE_DECAL")
        {
            int[] arrWMCommands = new int[1] { 33789 };
            string[] arrStrCommands = { "ID_RM_CREATE_DECAL", "ID_RM_CREATE_DECAL_RibbonListButton" };
            AddCommands(arrWMCommands, arrStrCommands, "ID_RM_CREATE_DECAL");
        }
    }
}
