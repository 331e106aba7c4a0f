using System.Runtime.InteropServices;
using System.Xml.Serialization;
using System.Windows.Forms;
using Microsoft.CSharp;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace PWRevitIntegr
{
    /// <summary>
    /// Command handler for Export Layers for AutoCAD
    /// </summary>
    public class ExportLayers : CommandBase
    {
        // 33251 Could be WM_ command also ID_SETTINGS_EXPORT_SETUPS_DWGDXF
        public ExportLayers() : base(33251, "ID_SETTINGS_EXPORT_SETUPS_DWGDXF") { }
    }

    /// <summary>
    /// Command handler for Export Layers for Microstation
    /// </summary>
    public class ExportLayersDGN : CommandBase
    {
        /// <summary>
        /// Shows if command is launched to Import layers. In this base class value is Skipped.
        /// </summary>
        protected bool m_bIsImport;
        /// <summary>
        /// Indicates that current file is linked is IFC file. In this case do not display dgn export layers settings
        /// </summary>
        protected bool m_bIsIFCFile;

        public ExportLayersDGN(int WmCommandId, string strCommandId) : base(WmCommandId, strCommandId)
        {
            m_bIsImport = false;
            m_bIsIFCFile = false;
        }
        // ID_SETTINGS_EXPORT_SETUPS_DGN
        public ExportLayersDGN() : base(33452, "ID_SETTINGS_EXPORT_SETUPS_DGN")
        {
            m_bIsImport = false;
            m_bIsIFCFile = false;
        }
    }
}
