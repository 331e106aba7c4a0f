// The strings of DS (its designer class and .resx were missing): the texts that its messages, dialog filters and
// audit records read.
namespace DS
{
    using System.Globalization;
    using System.Resources;

    /// <summary>
    /// Each static property looks up the resource whose key is exactly the property's own name, in
    /// the embedded resources named DS.LocalizedStrings, using the culture held in resourceCulture
    /// at the moment of the call.
    /// </summary>
    public class LocalizedStrings
    {
        /// <summary>
        /// Created on first use by the ResourceManager getter and kept for the process; all string
        /// properties go through it.
        /// </summary>
        private static ResourceManager resourceMan;
        /// <summary>
        /// Null until a caller sets Culture; a null culture makes ResourceManager.GetString use the
        /// thread's current UI culture.
        /// </summary>
        private static CultureInfo resourceCulture;

        /// <summary>
        /// The base name must match the embedded resource's name, or every lookup below throws
        /// MissingManifestResourceException instead of returning text.
        /// </summary>
        public static ResourceManager ResourceManager
        {
            get
            {
                // The manager is built only when first needed, so merely loading the class does
                // not touch the resources.
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("DS.LocalizedStrings", typeof(LocalizedStrings).Assembly);
                }
                return resourceMan;
            }
        }

        /// <summary>
        /// Setting this affects every later lookup through every property, because each getter
        /// reads resourceCulture anew on each call.
        /// </summary>
        public static CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>
        /// GetString returns null when the key is absent from the chosen culture and all its
        /// fallbacks, so callers can receive null here or from any property below.
        /// </summary>
        public static string AllImportView2DDescr
        {
            get { return ResourceManager.GetString("AllImportView2DDescr", resourceCulture); }
        }

        /// <summary>
        /// Lookup is case-sensitive by default, so the key must keep this exact casing, with a
        /// lowercase "i", to be found.
        /// </summary>
        public static string AllimagesExt
        {
            get { return ResourceManager.GetString("AllimagesExt", resourceCulture); }
        }

        public static string AutodeskExForDescr
        {
            get { return ResourceManager.GetString("AutodeskExForDescr", resourceCulture); }
        }

        public static string BitmapFilesExt
        {
            get { return ResourceManager.GetString("BitmapFilesExt", resourceCulture); }
        }

        /// <summary>
        /// Renaming a property changes only the C# name; the resource key is the string literal,
        /// and both have to change together to stay in step.
        /// </summary>
        public static string CFCantBeWrittenError
        {
            get { return ResourceManager.GetString("CFCantBeWrittenError", resourceCulture); }
        }

        public static string CFCreateError
        {
            get { return ResourceManager.GetString("CFCreateError", resourceCulture); }
        }

        public static string CFReadOnlyError
        {
            get { return ResourceManager.GetString("CFReadOnlyError", resourceCulture); }
        }

        /// <summary>
        /// Only a key and a culture are passed; nothing here fills in placeholders, so any
        /// formatting of the text happens where it is used.
        /// </summary>
        public static string CannotCheckOutDocumentWithRetry
        {
            get { return ResourceManager.GetString("CannotCheckOutDocumentWithRetry", resourceCulture); }
        }

        public static string CannotCheckOutSelectedDocument
        {
            get { return ResourceManager.GetString("CannotCheckOutSelectedDocument", resourceCulture); }
        }

        public static string CannotCopyOutDocumentWithRetry
        {
            get { return ResourceManager.GetString("CannotCopyOutDocumentWithRetry", resourceCulture); }
        }

        public static string CannotOpenSelectedDocument
        {
            get { return ResourceManager.GetString("CannotOpenSelectedDocument", resourceCulture); }
        }

        public static string CheckinError
        {
            get { return ResourceManager.GetString("CheckinError", resourceCulture); }
        }

        /// <summary>
        /// Audit-record texts come from the same resources as the user messages, so they follow the
        /// same culture setting.
        /// </summary>
        public static string CreateCFAuditRec
        {
            get { return ResourceManager.GetString("CreateCFAuditRec", resourceCulture); }
        }

        public static string CreateLCAuditRec
        {
            get { return ResourceManager.GetString("CreateLCAuditRec", resourceCulture); }
        }

        /// <summary>
        /// The extension strings are separate keys, so each can be changed without touching the
        /// others.
        /// </summary>
        public static string DGNExt
        {
            get { return ResourceManager.GetString("DGNExt", resourceCulture); }
        }

        public static string DWFExt
        {
            get { return ResourceManager.GetString("DWFExt", resourceCulture); }
        }

        public static string DWFxExt
        {
            get { return ResourceManager.GetString("DWFxExt", resourceCulture); }
        }

        public static string DWGExt
        {
            get { return ResourceManager.GetString("DWGExt", resourceCulture); }
        }

        public static string DXFExt
        {
            get { return ResourceManager.GetString("DXFExt", resourceCulture); }
        }

        /// <summary>
        /// Like every property here, this reads the resource again on each access; no value is held
        /// in this class.
        /// </summary>
        public static string DriveMappingFail
        {
            get { return ResourceManager.GetString("DriveMappingFail", resourceCulture); }
        }

        public static string ExportLayersDescr
        {
            get { return ResourceManager.GetString("ExportLayersDescr", resourceCulture); }
        }

        public static string FamilyTemplateDescr
        {
            get { return ResourceManager.GetString("FamilyTemplateDescr", resourceCulture); }
        }

        public static string GeneralDlgTitle
        {
            get { return ResourceManager.GetString("GeneralDlgTitle", resourceCulture); }
        }

        public static string HelpFileNotFound
        {
            get { return ResourceManager.GetString("HelpFileNotFound", resourceCulture); }
        }

        public static string IFCDescr
        {
            get { return ResourceManager.GetString("IFCDescr", resourceCulture); }
        }

        public static string IFCXMLDescr
        {
            get { return ResourceManager.GetString("IFCXMLDescr", resourceCulture); }
        }

        public static string IFCZipDescr
        {
            get { return ResourceManager.GetString("IFCZipDescr", resourceCulture); }
        }

        public static string ImportIFCDescr
        {
            get { return ResourceManager.GetString("ImportIFCDescr", resourceCulture); }
        }

        public static string IntegrationDisabledQuestion
        {
            get { return ResourceManager.GetString("IntegrationDisabledQuestion", resourceCulture); }
        }

        public static string InvalidNameWarning
        {
            get { return ResourceManager.GetString("InvalidNameWarning", resourceCulture); }
        }

        /// <summary>
        /// JPEGExt, JPEGFilesExt and JPGExt are three distinct keys, each looked up on its own.
        /// </summary>
        public static string JPEGExt
        {
            get { return ResourceManager.GetString("JPEGExt", resourceCulture); }
        }

        public static string JPEGFilesExt
        {
            get { return ResourceManager.GetString("JPEGFilesExt", resourceCulture); }
        }

        public static string JPGExt
        {
            get { return ResourceManager.GetString("JPGExt", resourceCulture); }
        }

        public static string LibraryFilesDescr
        {
            get { return ResourceManager.GetString("LibraryFilesDescr", resourceCulture); }
        }

        public static string LinetypesFilesDescr
        {
            get { return ResourceManager.GetString("LinetypesFilesDescr", resourceCulture); }
        }

        /// <summary>
        /// The warning text is whatever the resources hold for the current culture; nothing here
        /// checks its content.
        /// </summary>
        public static string LinkToItselfWarning
        {
            get { return ResourceManager.GetString("LinkToItselfWarning", resourceCulture); }
        }

        public static string LoadFromCFAuditRec
        {
            get { return ResourceManager.GetString("LoadFromCFAuditRec", resourceCulture); }
        }

        public static string PDFExt
        {
            get { return ResourceManager.GetString("PDFExt", resourceCulture); }
        }

        public static string PNGExt
        {
            get { return ResourceManager.GetString("PNGExt", resourceCulture); }
        }

        public static string PatternsFilesDescr
        {
            get { return ResourceManager.GetString("PatternsFilesDescr", resourceCulture); }
        }

        public static string ProjectDescr
        {
            get { return ResourceManager.GetString("ProjectDescr", resourceCulture); }
        }

        public static string RVTExt
        {
            get { return ResourceManager.GetString("RVTExt", resourceCulture); }
        }

        public static string RhinoExt
        {
            get { return ResourceManager.GetString("RhinoExt", resourceCulture); }
        }

        public static string SATExt
        {
            get { return ResourceManager.GetString("SATExt", resourceCulture); }
        }

        public static string SKPExt
        {
            get { return ResourceManager.GetString("SKPExt", resourceCulture); }
        }

        /// <summary>
        /// SaveToCFAuditRec and the other audit keys share the same lazy manager and culture as the
        /// rest.
        /// </summary>
        public static string SaveToCFAuditRec
        {
            get { return ResourceManager.GetString("SaveToCFAuditRec", resourceCulture); }
        }

        public static string SelectLinkTitle
        {
            get { return ResourceManager.GetString("SelectLinkTitle", resourceCulture); }
        }

        public static string TIFFExt
        {
            get { return ResourceManager.GetString("TIFFExt", resourceCulture); }
        }

        public static string TemplateDescr
        {
            get { return ResourceManager.GetString("TemplateDescr", resourceCulture); }
        }

        public static string TextFilesDescr
        {
            get { return ResourceManager.GetString("TextFilesDescr", resourceCulture); }
        }

        public static string TypeCatalogFileExistsError
        {
            get { return ResourceManager.GetString("TypeCatalogFileExistsError", resourceCulture); }
        }

        public static string UnableCheckoutPermissions
        {
            get { return ResourceManager.GetString("UnableCheckoutPermissions", resourceCulture); }
        }

        public static string UnableCheckoutPermissionsWithUserName
        {
            get { return ResourceManager.GetString("UnableCheckoutPermissionsWithUserName", resourceCulture); }
        }

        /// <summary>
        /// Returns the stored text unchanged; any length limit it mentions is not applied in this
        /// class.
        /// </summary>
        public static string WorksharedFileNameTooLong
        {
            get { return ResourceManager.GetString("WorksharedFileNameTooLong", resourceCulture); }
        }

        public static string WrongDecalExtMsg
        {
            get { return ResourceManager.GetString("WrongDecalExtMsg", resourceCulture); }
        }

        public static string WrongFileExtMsg
        {
            get { return ResourceManager.GetString("WrongFileExtMsg", resourceCulture); }
        }

        public static string WrongLinkExtMsg
        {
            get { return ResourceManager.GetString("WrongLinkExtMsg", resourceCulture); }
        }

        public static string XMLFilesDescr
        {
            get { return ResourceManager.GetString("XMLFilesDescr", resourceCulture); }
        }

        /// <summary>
        /// From here on the properties are not in alphabetical order; lookup goes by key, so order
        /// has no effect.
        /// </summary>
        public static string AlreadyLinkedDocumentMessage
        {
            get { return ResourceManager.GetString("AlreadyLinkedDocumentMessage", resourceCulture); }
        }

        public static string AuditWarningMsgBoxMessage
        {
            get { return ResourceManager.GetString("AuditWarningMsgBoxMessage", resourceCulture); }
        }

        public static string AuditWarningMsgBoxTitle
        {
            get { return ResourceManager.GetString("AuditWarningMsgBoxTitle", resourceCulture); }
        }

        public static string AutoResolvedLinkReplacedWarning
        {
            get { return ResourceManager.GetString("AutoResolvedLinkReplacedWarning", resourceCulture); }
        }

        /// <summary>
        /// The underscore belongs to the key, and the resource entry must contain it too.
        /// </summary>
        public static string Collaborate_DontSaveBtn
        {
            get { return ResourceManager.GetString("Collaborate_DontSaveBtn", resourceCulture); }
        }

        public static string Collaborate_FileNotSavedMsg
        {
            get { return ResourceManager.GetString("Collaborate_FileNotSavedMsg", resourceCulture); }
        }

        public static string Collaborate_FileNotSavedTitle
        {
            get { return ResourceManager.GetString("Collaborate_FileNotSavedTitle", resourceCulture); }
        }

        public static string Collaborate_SaveAndContinueBtn
        {
            get { return ResourceManager.GetString("Collaborate_SaveAndContinueBtn", resourceCulture); }
        }

        public static string ConfirmCancelMessage
        {
            get { return ResourceManager.GetString("ConfirmCancelMessage", resourceCulture); }
        }

        public static string ConfirmResetMessage
        {
            get { return ResourceManager.GetString("ConfirmResetMessage", resourceCulture); }
        }

        public static string DetachWarningMsgBoxMessage
        {
            get { return ResourceManager.GetString("DetachWarningMsgBoxMessage", resourceCulture); }
        }

        public static string DetachWarningMsgBoxTitle
        {
            get { return ResourceManager.GetString("DetachWarningMsgBoxTitle", resourceCulture); }
        }

        public static string DocumentAlreadyOpenedFromPW
        {
            get { return ResourceManager.GetString("DocumentAlreadyOpenedFromPW", resourceCulture); }
        }

        public static string DoubleClickToSelectLink
        {
            get { return ResourceManager.GetString("DoubleClickToSelectLink", resourceCulture); }
        }

        public static string FamilyToSaveText
        {
            get { return ResourceManager.GetString("FamilyToSaveText", resourceCulture); }
        }

        public static string GeneralDMSOFFSetError
        {
            get { return ResourceManager.GetString("GeneralDMSOFFSetError", resourceCulture); }
        }

        public static string ImportCADOptions
        {
            get { return ResourceManager.GetString("ImportCADOptions", resourceCulture); }
        }

        public static string ImportCADOptionsText
        {
            get { return ResourceManager.GetString("ImportCADOptionsText", resourceCulture); }
        }

        /// <summary>
        /// LinkProposed, LinkResolved and LinkUnresolved are separate keys, each read by its own
        /// property.
        /// </summary>
        public static string LinkProposed
        {
            get { return ResourceManager.GetString("LinkProposed", resourceCulture); }
        }

        public static string LinkResolved
        {
            get { return ResourceManager.GetString("LinkResolved", resourceCulture); }
        }

        public static string LinkUnresolved
        {
            get { return ResourceManager.GetString("LinkUnresolved", resourceCulture); }
        }

        public static string NotPWDocumentWarning
        {
            get { return ResourceManager.GetString("NotPWDocumentWarning", resourceCulture); }
        }

        public static string PermissionFilesCreateError
        {
            get { return ResourceManager.GetString("PermissionFilesCreateError", resourceCulture); }
        }

        public static string ReferenceDocumentsModified
        {
            get { return ResourceManager.GetString("ReferenceDocumentsModified", resourceCulture); }
        }

        public static string ResolveLocalLinks
        {
            get { return ResourceManager.GetString("ResolveLocalLinks", resourceCulture); }
        }

        public static string ResolvedLinksStatus
        {
            get { return ResourceManager.GetString("ResolvedLinksStatus", resourceCulture); }
        }

        /// <summary>
        /// The ribbon button texts and their tooltips are paired as separate keys, a name and the
        /// same name plus "ToolTip".
        /// </summary>
        public static string RibbonBtnDisableIntegration
        {
            get { return ResourceManager.GetString("RibbonBtnDisableIntegration", resourceCulture); }
        }

        /// <summary>
        /// Long keys are looked up the same way as short ones; the whole name must match exactly.
        /// </summary>
        public static string RibbonBtnDisableIntegrationTemporaryProhibitedToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnDisableIntegrationTemporaryProhibitedToolTip", resourceCulture); }
        }

        public static string RibbonBtnDisableIntegrationToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnDisableIntegrationToolTip", resourceCulture); }
        }

        public static string RibbonBtnDocProp
        {
            get { return ResourceManager.GetString("RibbonBtnDocProp", resourceCulture); }
        }

        public static string RibbonBtnDocPropToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnDocPropToolTip", resourceCulture); }
        }

        public static string RibbonBtnEnableIntegration
        {
            get { return ResourceManager.GetString("RibbonBtnEnableIntegration", resourceCulture); }
        }

        public static string RibbonBtnEnableIntegrationProhibitedToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnEnableIntegrationProhibitedToolTip", resourceCulture); }
        }

        public static string RibbonBtnEnableIntegrationToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnEnableIntegrationToolTip", resourceCulture); }
        }

        public static string RibbonBtnHelp
        {
            get { return ResourceManager.GetString("RibbonBtnHelp", resourceCulture); }
        }

        public static string RibbonBtnHelpToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnHelpToolTip", resourceCulture); }
        }

        public static string RibbonBtnOpenLocalProject
        {
            get { return ResourceManager.GetString("RibbonBtnOpenLocalProject", resourceCulture); }
        }

        public static string RibbonBtnOpenLocalProjectToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnOpenLocalProjectToolTip", resourceCulture); }
        }

        public static string RibbonBtnOpt
        {
            get { return ResourceManager.GetString("RibbonBtnOpt", resourceCulture); }
        }

        public static string RibbonBtnOptToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnOptToolTip", resourceCulture); }
        }

        public static string RibbonBtnReloadXref
        {
            get { return ResourceManager.GetString("RibbonBtnReloadXref", resourceCulture); }
        }

        public static string RibbonBtnReloadXrefToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnReloadXrefToolTip", resourceCulture); }
        }

        public static string RibbonBtnUpdateServerCopy
        {
            get { return ResourceManager.GetString("RibbonBtnUpdateServerCopy", resourceCulture); }
        }

        public static string RibbonBtnUpdateServerCopyToolTip
        {
            get { return ResourceManager.GetString("RibbonBtnUpdateServerCopyToolTip", resourceCulture); }
        }

        /// <summary>
        /// Panel and tab names are plain strings here; a null result reaches the caller when the
        /// key is missing.
        /// </summary>
        public static string RibbonPanelName
        {
            get { return ResourceManager.GetString("RibbonPanelName", resourceCulture); }
        }

        public static string RibbonTabName
        {
            get { return ResourceManager.GetString("RibbonTabName", resourceCulture); }
        }

        public static string SameAsFamilyName
        {
            get { return ResourceManager.GetString("SameAsFamilyName", resourceCulture); }
        }

        public static string SaveFamilyTitle
        {
            get { return ResourceManager.GetString("SaveFamilyTitle", resourceCulture); }
        }

        public static string SelectFileNameWarning
        {
            get { return ResourceManager.GetString("SelectFileNameWarning", resourceCulture); }
        }

        public static string SelectPWFolderWarning
        {
            get { return ResourceManager.GetString("SelectPWFolderWarning", resourceCulture); }
        }

        /// <summary>
        /// Follows the same pattern: the key equals the property name, and the current
        /// resourceCulture decides the text.
        /// </summary>
        public static string GroupNotEditableWarning
        {
            get { return ResourceManager.GetString("GroupNotEditableWarning", resourceCulture); }
        }
    }
}
