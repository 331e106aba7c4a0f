/*
 * Holds fixed strings and one identifier shared across the namespace: PWRevitConst gives name
 * suffixes, a delimiter, a local reference data extension and a fixed Guid, while ExtensionList
 * gives single extensions with a leading dot and semicolon-separated wildcard groups. The single
 * entries have the form Path.GetExtension returns.
 */
using System;
namespace DS
{
    class PWRevitConst
    {
        /// <summary>
        /// Begins with SuffixDelimeter, so appending it to model gives model_backup.
        /// </summary>
        public const string BackupSuffix = "_backup";
        public const string LogExt = ".slog";

        /// <summary>
        /// A static field rather than a const, because Guid cannot be a compile-time constant.
        /// </summary>
        public static System.Guid PWRevitGUID = new System.Guid("62A7A9FD-608B-4ae0-B09D-88F75B9DF5DA");
        /// <summary>
        /// A two-part suffix: for a.refinfo.xml, Path.GetExtension returns only .xml, so a match
        /// must compare the whole ending.
        /// </summary>
        public const string LocalRefinfoExt = ".refinfo.xml";
        public const int MappedDriveProperty = 1;
        public const string SuffixDelimeter = "_";
        public PWRevitConst()
        {
        }
    }
    class ExtensionList
    {
        public const string AllProjectExt = "*.rvt;*.rte";
        public const string AllSupportedFamExt = "*.rfa;*.adsk";
        /// <summary>
        /// Union of AllProjectExt and AllSupportedFamExt, in a different order.
        /// </summary>
        public const string AllSupportedExt = "*.rvt;*.rfa;*.rte;*.adsk";
        public const string AllImagesExt = "*.bmp;*.jpg;*.jpeg;*.png;*.tif";
        public const string AllSupportedCADExt = "*.dwg;*.dxf;*.sat;*.skp";
        /// <summary>
        /// Same list as AllSupportedCADExt with *.dgn added.
        /// </summary>
        public const string AllSupportedCADExt_2011 = "*.dwg;*.dxf;*.dgn;*.sat;*.skp";
        public const string AllSupportedMarkupExt = "*.dwf;*.dwfx";
        public const string AllImportView2DExt = "*.rvt;*.adsk";
        public const string AutodeskExForExt = ".adsk";
        public const string BMPExt = ".bmp";
        public const string DGNExt = ".dgn";
        public const string DWGExt = ".dwg";
        public const string DXFExt = ".dxf";
        public const string ExportLayersExt = ".txt";
        public const string FamilyExt = ".rfa";
        public const string FamilyTemplateExt = ".rft";
        public const string GIFExt = ".gif";
        public const string JPEGExt = ".jpeg";
        public const string JPGExt = ".jpg";
        public const string PDFExt = ".pdf";
        public const string PNGExt = ".png";
        public const string ProjectExt = ".rvt";
        public const string RevitGroupExt = ".rvg";
        public const string SATExt = ".sat";
        public const string SKPExt = ".skp";
        public const string TemplateExt = ".rte";
        public const string TIFExt = ".tif";
        public const string DWFExt = ".dwf";
        public const string DWFxExt = ".dwfx";
        public const string LinetypesExt = ".lin";
        public const string PatternsExt = ".pat";
        public const string LibraryExt = ".adstlib";
        public const string TextExt = ".txt";
        public const string XMLExt = ".xml";
        public const string IFCExt = ".ifc";
        public const string IFCZipExt = ".ifczip";
        public const string IFCXMLExt = ".ifcxml";
        public const string HTMLExt = ".html";
    }
}
