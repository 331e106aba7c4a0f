namespace BRIRIBEX.Model.Enum
{
    public enum FileSourceType
    {
        Internal = 0,
        BcExternal = 1,
        ProjectWiseExternal = 2,
        DocumentServiceExternal = 3,
        Other = 21,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        ProjectWise = ProjectWiseExternal,
        PW = ProjectWiseExternal,
        BENTLEY_PROJECT_WISE = ProjectWiseExternal,
        PackageFile = Internal,
        BackOffice = 22,
    }
}
