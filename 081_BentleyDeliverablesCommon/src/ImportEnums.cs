namespace Bentley.Deliverables.Common
{
    /// <summary>The messages that an import source shows by id.</summary>
    public enum ImportErrorMessage
    {
        kErrorAccessDeniedImport,
        kErrorAccessDeniedNewVerion,
        kErrorAccessDeniedFinalStatus,
        kErrorAccessDeniedSetFinalStatus,
        kErrorBrokenLinks,
        kErrorVersionTooLong,
        kErrorMissingMetadataMapping,
        kErrorNoBindedEnvironment,
        kErrorFolderAccessDenied,
        INSUFFICIENT_PERMISSIONS = kErrorAccessDeniedSetFinalStatus,
        UNKNOWN_ERROR = kErrorAccessDeniedFinalStatus,
        SOME_ITEMS_COULD_NOT_IMPORT = kErrorMissingMetadataMapping,
        ITEMS_HAVE_NO_ENVIRONMENT = kErrorNoBindedEnvironment,
    }

    /// <summary>The user's answer to a question of the import.</summary>
    public enum UserChosenOption
    {
        Cancel,
        Overwrite,
        Skip,
    }

    /// <summary>Whether a download is an import of a package or a submittal.</summary>
    public enum ImportDownloadType
    {
        Import,
        Submit,
    }

    /// <summary>The outcome of the import of one document.</summary>
    public enum ImportStatus
    {
        Failed,
        Imported,
    }

    /// <summary>The kind of an error of the document storage.</summary>
    public enum ProjectWiseErrorCategory
    {
        Unspecified,
        FileNotFound,
        InsufficientRights,
        ObjectLocked,
        StringTooLong,
        ServerUnavailable,
        DatabaseUnavailable,
        DatabaseConflict,
    }
}
