namespace BRIRIBEX.Model.Enum
{
    public enum PackageItemType : int
    {
        Document = 1,
        Reference = 2,
        CoverLeter = 3,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        File = Document,
        FILESET = Document,
        FILEREFERENCE = Reference,
        OBSOLETE = 4,
    }
}
