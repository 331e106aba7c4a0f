/*
 * Defines a flat set of public string constants and no behaviour, so the class serves only as a
 * named home for these values. The values fall into groups: plain lowercase phrases for opening,
 * attaching, inserting and exporting; ask/delete pairs for each kind of missing reference; data
 * shortcut and pipe catalog actions; PascalCase identifiers for import, publish, link and project
 * actions; and version labels. Because every member is `const`, C# copies each value into any
 * assembly that uses it at compile time. Changing a value therefore reaches other assemblies only
 * after they are rebuilt.
 */
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.ApplicationServices;
using static ODMAManagedArx.odmaClient;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Windows;
using Autodesk.AutoCAD.GraphicsInterface;
using ODMAManagedArx;

namespace FeatureTracking
{
    /// <summary>
    /// Holds constants only, so callers read the values through the type name and never need an
    /// instance.
    /// </summary>
    public class FTConst
    {
        /// <summary>
        /// The constructor does nothing, since the class has no instance state to set up.
        /// </summary>
        public FTConst()
        {
        }

        // Commands
        public const string FEATURE_TRACKING_CMD_OPEN = "open";
        /// <summary>
        /// The attach and insert entries below hold the short base words, and later entries add a
        /// qualifier such as a file type, so each value in the class is distinct.
        /// </summary>
        public const string FEATURE_TRACKING_CMD_REFATTACH = "attach";
        public const string FEATURE_TRACKING_CMD_REFINSERT = "insert";
        public const string FEATURE_TRACKING_CMD_EXPORT = "export";
        public const string FEATURE_TRACKING_CMD_ATTRLOAD = "load attributes";
        public const string FEATURE_TRACKING_CMD_ATTRSAVE = "save attributes";
        public const string FEATURE_TRACKING_CMD_SAVEAS = "save as";
        public const string FEATURE_TRACKING_CMD_REFATTACHDLINK = "attach data link";
        public const string FEATURE_TRACKING_CMD_REFATTACHDWF = "attach DWF";
        public const string FEATURE_TRACKING_CMD_REFATTACHDWG = "attach DWG";
        public const string FEATURE_TRACKING_CMD_REFATTACHDGN = "attach DGN";
        public const string FEATURE_TRACKING_CMD_REFATTACHIMG = "attach image";
        public const string FEATURE_TRACKING_CMD_REFATTACHPDF = "attach PDF";
        public const string FEATURE_TRACKING_CMD_REFATTACHPCLOUD = "attach point cloud";
        public const string FEATURE_TRACKING_CMD_REFINSERTIMG = "insert image";
        public const string FEATURE_TRACKING_CMD_REFPLACEONSHEET = "place on sheet";
        public const string FEATURE_TRACKING_CMD_SHEETIMPORTLAYOUT = "sheet import as layout";
        /// <summary>
        /// From here the missing-reference entries come in pairs, one "ask" and one "delete" per
        /// kind: DWG, data link, image, underlay and point cloud.
        /// </summary>
        public const string FEATURE_TRACKING_CMD_REFMISSING_ASKDWG = "missing DWG ask";
        public const string FEATURE_TRACKING_CMD_REFMISSING_DELDWG = "missing DWG delete";
        public const string FEATURE_TRACKING_CMD_REFMISSING_ASKDLINK = "missing data link ask";
        public const string FEATURE_TRACKING_CMD_REFMISSING_DELDLINK = "missing data link delete";
        public const string FEATURE_TRACKING_CMD_REFMISSING_ASKIMAGE = "missing image ask";
        public const string FEATURE_TRACKING_CMD_REFMISSING_DELIMAGE = "missing image delete";
        public const string FEATURE_TRACKING_CMD_REFMISSING_ASKUNDERLAY = "missing underlay ask";
        public const string FEATURE_TRACKING_CMD_REFMISSING_DELUNDERLAY = "missing underlay delete";
        public const string FEATURE_TRACKING_CMD_REFMISSING_ASKPCLOUD = "missing point cloud ask";
        public const string FEATURE_TRACKING_CMD_REFMISSING_DELPCLOUD = "missing point cloud delete";
        public const string FEATURE_TRACKING_CMD_XCOMPARE = "reference compare";
        public const string FEATURE_TRACKING_CMD_EXPORT_PROFILE = "export profile";
        public const string FEATURE_TRACKING_CMD_IMPORT_PROFILE = "import profile";
        public const string FEATURE_TRACKING_CMD_SWITCH_PROFILE = "switch profile";
        /// <summary>
        /// The values switch here from spaced lowercase phrases to single PascalCase tokens, so the
        /// exact spelling and casing of each value must be kept when it is compared or reported
        /// elsewhere.
        /// </summary>
        public const string FEATURE_TRACKING_CMD_ACADIMPORT = "AcadImport";
        public const string FEATURE_TRACKING_CMD_ACADIMPORTDGN = "AcadImportDGN";
        public const string FEATURE_TRACKING_CMD_ACADIMPORTPDF = "AcadImportPDF";
        /// <summary>
        /// The data shortcut entries cover create, remove, synchronize, refresh, import and export,
        /// with the reference variants distinguished by the word "reference" or "references".
        /// </summary>
        public const string FEATURE_TRACKING_CMD_REFCREATEDSHCUT = "create data shortcut";
        public const string FEATURE_TRACKING_CMD_REFCREATEDSHCUTREF = "create data shortcut reference";
        public const string FEATURE_TRACKING_CMD_REFREMOVEDSHCUT = "remove data shortcut";
        public const string FEATURE_TRACKING_CMD_REFSYNCDSHCUT = "synchronize data shortcut";
        public const string FEATURE_TRACKING_CMD_REFSYNCDSHCUTREFS = "synchronize data shortcut references";
        public const string FEATURE_TRACKING_CMD_REFRESHDSHCUTPRJ = "refresh data shortcut project";
        public const string FEATURE_TRACKING_CMD_IMPORTDSHCUTPRJ = "import data shortcut project";
        public const string FEATURE_TRACKING_CMD_EXPORTDSHCUTPRJ = "export data shortcut project";
        public const string FEATURE_TRACKING_CMD_IMPORTPIPES = "import pipe network catalog";
        public const string FEATURE_TRACKING_CMD_SAVEPIPES = "save pipe network catalog";
        /// <summary>
        /// These values are written as single tokens with no spaces, unlike the phrase-style values
        /// above.
        /// </summary>
        public const string FEATURE_TRACKING_CMD_ETRANSMIT = "eTransmit";
        public const string FEATURE_TRACKING_CMD_DETACH = "DetachFromCentral";
        public const string FEATURE_TRACKING_CMD_PUBLISHPDF = "PublishPDF";
        public const string FEATURE_TRACKING_CMD_PUBLISHDWG = "PublishDWG";
        public const string FEATURE_TRACKING_CMD_PUBLISHRFA = "PublishRFA";
        public const string FEATURE_TRACKING_CMD_PUBLISHIMPR = "PublishIMPR";
        public const string FEATURE_TRACKING_CMD_PUBLISHREPORT = "PublishReport";
        public const string FEATURE_TRACKING_CMD_VERSIONPUBLISH = "UsingVersionOnPublish";
        public const string FEATURE_TRACKING_CMD_LINKFROMPW = "LinkFromProjectWise";
        public const string FEATURE_TRACKING_CMD_LOADRFA = "LoadRFA";
        public const string FEATURE_TRACKING_CMD_IMPORT = "Import";
        public const string FEATURE_TRACKING_CMD_OPENITEM = "OpenItem";
        public const string FEATURE_TRACKING_CMD_LINKFROMSHARE = "LinkFromShare";
        /// <summary>
        /// The project entries pair create with load for two variants each, told apart by the PW or
        /// Share suffix in both the constant name and the value.
        /// </summary>
        public const string FEATURE_TRACKING_CMD_CREATEPRJ_PWDI = "CreateProjectPW";
        public const string FEATURE_TRACKING_CMD_LOADPRJ_PWDI = "LoadProjectPW";
        public const string FEATURE_TRACKING_CMD_CREATEPRJ_PS = "CreateProjectShare";
        public const string FEATURE_TRACKING_CMD_LOADPRJ_PS = "LoadProjectShare";
        public const string FEATURE_TRACKING_CMD_CREATELOC = "CreateLocation";
        public const string FEATURE_TRACKING_CMD_CREATEITEM = "CreateItem";
        public const string FEATURE_TRACKING_CMD_CREATEMAPPING = "CreateMapping";
        /// <summary>
        /// The URL and attachment entries return to the lowercase phrase style.
        /// </summary>
        public const string FEATURE_TRACKING_CMD_INSERTURL = "insert URL";
        public const string FEATURE_TRACKING_CMD_EXPORTATTACHMENT = "export attachment";
        /// <summary>
        /// The eight labels from here pair each of four versions with a 32-bit and a 64-bit form,
        /// and only the value text tells them apart.
        /// </summary>
        public const string FEATURE_TRACKING_CMD_OFFICE2016_64	= "version 2016 64-bit";
        public const string FEATURE_TRACKING_CMD_OFFICE2016_32	= "version 2016 32-bit";
        public const string FEATURE_TRACKING_CMD_OFFICE2019_64	= "version 2019 64-bit";
        public const string FEATURE_TRACKING_CMD_OFFICE2019_32	= "version 2019 32-bit";
        public const string FEATURE_TRACKING_CMD_OFFICE2021_64	= "version 2021 64-bit";
        public const string FEATURE_TRACKING_CMD_OFFICE2021_32	= "version 2021 32-bit";
        public const string FEATURE_TRACKING_CMD_OFFICE365_64	= "version 365 64-bit";
        public const string FEATURE_TRACKING_CMD_OFFICE365_32	= "version 365 32-bit";
    }
}
