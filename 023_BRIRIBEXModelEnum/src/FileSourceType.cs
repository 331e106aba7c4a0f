namespace BRIRIBEX.Model.Enum
{
    public enum FileSourceType
    {
        Internal = 0,
        BcExternal = 1,
        ProjectWiseExternal = 2,
        DocumentServiceExternal = 3,
        Other = 21,
        // Members callers name that no first-commit member is, each with a value of its own
        PackageFile = 23,
        BackOffice = 22
    }
}
