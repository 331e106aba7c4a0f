namespace BRIRIBEX.Model.Enum
{
    public enum PackageItemType : int
    {
        Document = 1,
        Reference = 2,
        CoverLeter = 3,
        // Members callers name that no first-commit member is, each with a value of its own
        OBSOLETE = 4
    }
}
