namespace BRIRIBEX.Model.Enum
{
    public enum PackageFolderType: int
    {
        Root = 1,
        UserCreated = 2,
        ReferencesRoot = 3,
        References = 4,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        ROOT = Root,
        RootFolder = Root,
        RfiRoot = 5,
        ORIGINALS = 6,
        RESPONSES = 7,
        REPLIES = 8,
    }
}
