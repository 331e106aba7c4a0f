namespace PwdiProjectPresentation.Editors
{
    public enum FileOperation
    {
        Cancel,
        Overwrite,
        CreateVersion,
        Skip,
        OperationFailed, FileAlreadyExists, AbortedOnLastCheckinAttempt, EditCopy, SaveAs,
        Canceled = Cancel, None = Cancel, Undefined = Cancel, OperationAbandoned = Cancel, Ignore = Skip, SkipFile = Skip, NewVersion = CreateVersion, AddVersion = CreateVersion, Version = CreateVersion, Replace = Overwrite, ReplaceWithLastRevision = Overwrite
    }
}
