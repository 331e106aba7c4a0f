/*
 * Shared settings for the plugin as public static fields: file extensions with their leading dot,
 * image base names, one-letter key tips, command-line and DDE text fragments, a help topic name,
 * registry names, a worker process name and a few integer limits.
 */
namespace PWRevitIntegr
{
    public class Constants
    {
        #region Fields
        /// <summary>
        /// Every extension here includes the leading dot, so a bare extension such as "rvt" will
        /// not compare equal to these values. The fields in this class are not readonly, except the
        /// registry and process-name fields near the end, so any code can reassign them at run
        /// time.
        /// </summary>
        public static string ProjectFileExtension = ".rvt";
        public static string ProjectTemplateFileExtension = ".rte";

        public static string FamilyFileExtension = ".rfa";
        public static string FamilyTemplateFileExtension = ".rft";
        
        public static string TextFileExtension = ".txt";
        public static string DGNExtension = ".dgn";
        public static string DWGExtension = ".dwg";
        public static string DXFExtension = ".dxf";
        public static string SATExtension = ".sat";
        public static string SKPExtension = ".skp";
        public static string DWFExtension = ".dwf";
        public static string DWFXExtension = ".dwfx";
        public static string ADSKExtension = ".adsk";
        public static string ADPXExtension = ".adpx";
        public static string BMPExtension = ".bmp";
        public static string JPGExtension = ".jpg";
        public static string JPEGExtension = ".jpeg";
        public static string PNGExtension = ".png";
        public static string TIFFExtension = ".tif";
        public static string IFCExtension = ".ifc";
        public static string IFCZipExtension = ".ifczip";
        public static string IFCXMLExtension = ".ifcxml";

        public static string ReloadLinkImage        = "reload_links";
        public static string UpdateServerCopyImage  = "update_srvcopy";
        public static string DocPropImage           = "document_properties";
        public static string OptionsImage           = "options";
        public static string OpenLocalProjectImage  = "open_local_project";
        public static string LinkProposedImage      = "link_proposed";
        public static string LinkResolvedImage      = "link_resolved";
        public static string LinkUnresolvedImage    = "link_unresolved";
        public static string HelpImage              = "help";
        public static string SwitchIntegrationImage = "dmsoff";

        /// <summary>
        /// This suffix is kept apart from the base image names above. Appending it to one of them,
        /// for example "help", gives "help_small".
        /// </summary>
        public static string SmallImageNameSuffix = "_small";

        /// <summary>
        /// Each key tip is a single uppercase letter, and the eight letters are all different from
        /// one another.
        /// </summary>
        public static string BentleyRibKeyTip       = "B";
        public static string ReloadLinkKeyTip       = "R";
        public static string DocPropKeyTip          = "D";
        public static string OptionsKeyTip          = "O";
        public static string UpdateServerCopyKeyTip = "U";
        public static string OpenLocalProjectKeyTip = "L";
        public static string IntegrationStateKeyTip = "I";
        public static string HelpKeyTip             = "H";

        /// <summary>
        /// The leading space lets this be appended directly after other command-line text without
        /// adding a separator.
        /// </summary>
        public static string DDECmdLineParameter = " /dde";

        /// <summary>
        /// The text stops right after the opening quote. Whatever is appended must supply the
        /// closing quote, parenthesis and bracket for the command to be balanced.
        /// </summary>
        public static string DDEOpenCmd = "[open(\"";

        public static string GeneralHelpTopicName = "pwe_using_integrated_revit";

        public static string ImagesResourceName = ".g";

        public static int DDETimerID = 16776942;

        public static int MaxLinksInMessageBox = 10;

        /// <summary>
        /// In a C# literal the doubled backslash gives a single backslash, so the stored key is
        /// ExtraFeatures\Revit.
        /// </summary>
        public static readonly string EnableDecalsRegKey = "ExtraFeatures\\Revit";
        public static readonly string EnableDecalsRegValue = "EnableDecals";
        public static readonly string DecalsEnabledValue = "yes";

        /// <summary>
        /// The value 5000 matches the existing "5 sec." note, so the unit is milliseconds.
        /// </summary>
        public static int POSTINIT_DELAY = 5000; // default 5 sec.

        public static readonly string RevitWorkerProcessName = "revitworker.exe";

        #endregion
    }
}
