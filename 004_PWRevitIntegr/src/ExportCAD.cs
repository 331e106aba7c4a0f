using System.Windows.Forms;
using System.Xml.Serialization;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Microsoft.CSharp;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command as base class for Export CAD commands.
    /// </summary>
    public class ExportCAD : CommandBase
    {
        // Store export type: DWG/DXF/DGN
        protected ExportType m_etType;

        public ExportCAD(int WmCommandId, string strCommandId)
            : base(WmCommandId, strCommandId)
        {
            m_etType = ExportType.UnknownType;
        }
    }

    /// <summary>
    /// Command handler for Export IFC command.
    /// </summary>
    public class ExportIFC : CommandBase
    {
        // 3278 Could be WM_ command also
        public ExportIFC() : base(3278, "ID_EXPORT_IFC") { }
    }

    /// <summary>
    /// Command handler for Export FBX command.
    /// </summary>
    public class ExportFBX : CommandBase
    {
        // Store export type: DWG/DXF/DGN
        protected ExportType m_etType;
        // WM command
        public ExportFBX(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
        {
            m_etType = ExportType.FBXExport;
        }
        // ID_ExportFBX 35350
        public ExportFBX() : base(35350, "ID_EXPORT_FBX")
        {
            m_etType = ExportType.FBXExport;
        }
    }

    /// <summary>
    /// Command handler for Export to Image command from view context menu - Print to Image.
    /// </summary>
    public class ExportToImage : CommandBase
    {
        // 33838 Could be WM_ command also (ID_FILE_PRINT_TO_IMAGE)
        public ExportToImage() : base(33838, "ID_FILE_PRINT_TO_IMAGE") { }
    }

    /// <summary>
    /// Command handler for Export RoomArea Report command.
    /// </summary>
    public class ExportRoomArea : CommandBase
    {
        // 3125 Could be WM_ command also ID_ROOM_AREA_REPORT
        public ExportRoomArea() : base(3125, "ID_ROOM_AREA_REPORT") { }
    }
}
