/*
 * Three constant string keys for package attributes; as consts, their values are compiled into
 * every assembly that references them.
 */
namespace BRIRIBEX.Model.Enum
{
    public static class PackageAttributes
    {
        public const string HideRfiAttachments = "HIDE_RFI_ATTACHMENTS_ATTRIBUTE";
        public const string ProjectWiseImportLocation = "PW_IMPORT_LOCATION";
        public const string TechnicalPreview = "TECHNICAL_PREVIEW_ATTRIBUTE";
    }
}
