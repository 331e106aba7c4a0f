namespace BRIRIBEX.Model.Enum
{
    public enum PackageFolderType: int
    {
        Root = 1,
        UserCreated = 2,
        ReferencesRoot = 3,
        References = 4,
        // Members callers name that no first-commit member is, each with a value of its own
        RfiRoot = 5,
        ORIGINALS = 6,
        RESPONSES = 7,
        REPLIES = 8
    }
}
