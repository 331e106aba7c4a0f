namespace BRIRIBEX.Model.Enum
{
    public enum CopyAction
    {
        None = 0,

        NoOp = None,

        Overwrite = 1
    }

    public enum CopyActionMergeable
    {
        None = 0,

        NoOp = None,

        Overwrite = 1,

        Merge = 2
    }
}
