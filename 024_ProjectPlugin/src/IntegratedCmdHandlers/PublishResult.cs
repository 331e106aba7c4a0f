using PwdiProject;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public enum PublishResult
    {
        Ok, // Operation was successfull
        CannotExecute, // Operation could not start
        ProjectIsDeleted, // Selected project is in deleted state
        DialogCancelled, // user canceled dialog
        NothingToPublish, // no modified documents
        CannotCreateTemporaryFolder, // Can't create temporary folder
        FileOrPathNameTooLong, // Document path too long
        CannotFindFolder, // Can't find containing folder in browser
        FailedToExport, // Internal error by current provider
        PublishLastOperationCancelled, // Operation cancelled during publish
        UnpublishedDocs, // Publish finished with at least one unpublished doc.
        ProgressCancelled // user canceled publish
    }

}
