namespace BRIRIBEX.Model.Enum
{
    public enum CopyAction
    {
        None = 0,

        Overwrite = 1,
        // Members callers name that no first-commit member is, each with a value of its own
        NoOp = 2
    }

    public enum CopyActionMergeable
    {
        None = 0,

        Overwrite = 1,

        Merge = 2,
        // Members callers name that no first-commit member is, each with a value of its own
        NoOp = 3
    }
}
