// The strings of DS (its designer class and .resx were missing): the texts that its messages, dialog filters and
// audit records read.
namespace DS
{
    using System.Globalization;
    using System.Resources;

    internal class LocalizedStrings
    {
        private static ResourceManager resourceMan;
        private static CultureInfo resourceCulture;

        internal static ResourceManager ResourceManager
        {
            get
            {
                if (resourceMan == null)
                {
                    resourceMan = new ResourceManager("DS.LocalizedStrings", typeof(LocalizedStrings).Assembly);
                }
                return resourceMan;
            }
        }

        internal static CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        internal static string AllImportView2DDescr
        {
            get { return ResourceManager.GetString("AllImportView2DDescr", resourceCulture); }
        }

        internal static string AllimagesExt
        {
            get { return ResourceManager.GetString("AllimagesExt", resourceCulture); }
        }

        internal static string AutodeskExForDescr
        {
            get { return ResourceManager.GetString("AutodeskExForDescr", resourceCulture); }
        }

        internal static string BitmapFilesExt
        {
            get { return ResourceManager.GetString("BitmapFilesExt", resourceCulture); }
        }

        internal static string CFCantBeWrittenError
        {
            get { return ResourceManager.GetString("CFCantBeWrittenError", resourceCulture); }
        }

        internal static string CFCreateError
        {
            get { return ResourceManager.GetString("CFCreateError", resourceCulture); }
        }

        internal static string CFReadOnlyError
        {
            get { return ResourceManager.GetString("CFReadOnlyError", resourceCulture); }
        }

        internal static string CannotCheckOutDocumentWithRetry
        {
            get { return ResourceManager.GetString("CannotCheckOutDocumentWithRetry", resourceCulture); }
        }

        internal static string CannotCheckOutSelectedDocument
        {
            get { return ResourceManager.GetString("CannotCheckOutSelectedDocument", resourceCulture); }
        }

        internal static string CannotCopyOutDocumentWithRetry
        {
            get { return ResourceManager.GetString("CannotCopyOutDocumentWithRetry", resourceCulture); }
        }

        internal static string CannotOpenSelectedDocument
        {
            get { return ResourceManager.GetString("CannotOpenSelectedDocument", resourceCulture); }
        }

        internal static string CheckinError
        {
            get { return ResourceManager.GetString("CheckinError", resourceCulture); }
        }

        internal static string CreateCFAuditRec
        {
            get { return ResourceManager.GetString("CreateCFAuditRec", resourceCulture); }
        }

        internal static string CreateLCAuditRec
        {
            get { return ResourceManager.GetString("CreateLCAuditRec", resourceCulture); }
        }

        internal static string DGNExt
        {
            get { return ResourceManager.GetString("DGNExt", resourceCulture); }
        }

        internal static string DWFExt
        {
            get { return ResourceManager.GetString("DWFExt", resourceCulture); }
        }

        internal static string DWFxExt
        {
            get { return ResourceManager.GetString("DWFxExt", resourceCulture); }
        }

        internal static string DWGExt
        {
            get { return ResourceManager.GetString("DWGExt", resourceCulture); }
        }

        internal static string DXFExt
        {
            get { return ResourceManager.GetString("DXFExt", resourceCulture); }
        }

        internal static string DriveMappingFail
        {
            get { return ResourceManager.GetString("DriveMappingFail", resourceCulture); }
        }

        internal static string ExportLayersDescr
        {
            get { return ResourceManager.GetString("ExportLayersDescr", resourceCulture); }
        }

        internal static string FamilyTemplateDescr
        {
            get { return ResourceManager.GetString("FamilyTemplateDescr", resourceCulture); }
        }

        internal static string GeneralDlgTitle
        {
            get { return ResourceManager.GetString("GeneralDlgTitle", resourceCulture); }
        }

        internal static string HelpFileNotFound
        {
            get { return ResourceManager.GetString("HelpFileNotFound", resourceCulture); }
        }

        internal static string IFCDescr
        {
            get { return ResourceManager.GetString("IFCDescr", resourceCulture); }
        }

        internal static string IFCXMLDescr
        {
            get { return ResourceManager.GetString("IFCXMLDescr", resourceCulture); }
        }

        internal static string IFCZipDescr
        {
            get { return ResourceManager.GetString("IFCZipDescr", resourceCulture); }
        }

        internal static string ImportIFCDescr
        {
            get { return ResourceManager.GetString("ImportIFCDescr", resourceCulture); }
        }

        internal static string IntegrationDisabledQuestion
        {
            get { return ResourceManager.GetString("IntegrationDisabledQuestion", resourceCulture); }
        }

        internal static string InvalidNameWarning
        {
            get { return ResourceManager.GetString("InvalidNameWarning", resourceCulture); }
        }

        internal static string JPEGExt
        {
            get { return ResourceManager.GetString("JPEGExt", resourceCulture); }
        }

        internal static string JPEGFilesExt
        {
            get { return ResourceManager.GetString("JPEGFilesExt", resourceCulture); }
        }

        internal static string JPGExt
        {
            get { return ResourceManager.GetString("JPGExt", resourceCulture); }
        }

        internal static string LibraryFilesDescr
        {
            get { return ResourceManager.GetString("LibraryFilesDescr", resourceCulture); }
        }

        internal static string LinetypesFilesDescr
        {
            get { return ResourceManager.GetString("LinetypesFilesDescr", resourceCulture); }
        }

        internal static string LinkToItselfWarning
        {
            get { return ResourceManager.GetString("LinkToItselfWarning", resourceCulture); }
        }

        internal static string LoadFromCFAuditRec
        {
            get { return ResourceManager.GetString("LoadFromCFAuditRec", resourceCulture); }
        }

        internal static string PDFExt
        {
            get { return ResourceManager.GetString("PDFExt", resourceCulture); }
        }

        internal static string PNGExt
        {
            get { return ResourceManager.GetString("PNGExt", resourceCulture); }
        }

        internal static string PatternsFilesDescr
        {
            get { return ResourceManager.GetString("PatternsFilesDescr", resourceCulture); }
        }

        internal static string ProjectDescr
        {
            get { return ResourceManager.GetString("ProjectDescr", resourceCulture); }
        }

        internal static string RVTExt
        {
            get { return ResourceManager.GetString("RVTExt", resourceCulture); }
        }

        internal static string RhinoExt
        {
            get { return ResourceManager.GetString("RhinoExt", resourceCulture); }
        }

        internal static string SATExt
        {
            get { return ResourceManager.GetString("SATExt", resourceCulture); }
        }

        internal static string SKPExt
        {
            get { return ResourceManager.GetString("SKPExt", resourceCulture); }
        }

        internal static string SaveToCFAuditRec
        {
            get { return ResourceManager.GetString("SaveToCFAuditRec", resourceCulture); }
        }

        internal static string SelectLinkTitle
        {
            get { return ResourceManager.GetString("SelectLinkTitle", resourceCulture); }
        }

        internal static string TIFFExt
        {
            get { return ResourceManager.GetString("TIFFExt", resourceCulture); }
        }

        internal static string TemplateDescr
        {
            get { return ResourceManager.GetString("TemplateDescr", resourceCulture); }
        }

        internal static string TextFilesDescr
        {
            get { return ResourceManager.GetString("TextFilesDescr", resourceCulture); }
        }

        internal static string TypeCatalogFileExistsError
        {
            get { return ResourceManager.GetString("TypeCatalogFileExistsError", resourceCulture); }
        }

        internal static string UnableCheckoutPermissions
        {
            get { return ResourceManager.GetString("UnableCheckoutPermissions", resourceCulture); }
        }

        internal static string UnableCheckoutPermissionsWithUserName
        {
            get { return ResourceManager.GetString("UnableCheckoutPermissionsWithUserName", resourceCulture); }
        }

        internal static string WorksharedFileNameTooLong
        {
            get { return ResourceManager.GetString("WorksharedFileNameTooLong", resourceCulture); }
        }

        internal static string WrongDecalExtMsg
        {
            get { return ResourceManager.GetString("WrongDecalExtMsg", resourceCulture); }
        }

        internal static string WrongFileExtMsg
        {
            get { return ResourceManager.GetString("WrongFileExtMsg", resourceCulture); }
        }

        internal static string WrongLinkExtMsg
        {
            get { return ResourceManager.GetString("WrongLinkExtMsg", resourceCulture); }
        }

        internal static string XMLFilesDescr
        {
            get { return ResourceManager.GetString("XMLFilesDescr", resourceCulture); }
        }
    }
}
