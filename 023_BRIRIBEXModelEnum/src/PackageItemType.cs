namespace BRIRIBEX.Model.Enum
{
    public enum PackageItemType : int
    {
        Document = 1,
        Reference = 2,
        CoverLeter = 3
    }
}
