namespace BRIRIBEX.Model.Enum
{
    public static class ProjectAttributeTypes
    {
        public const string AssetWiseStorage = "EB_STORAGE";
        // The old version of project wise storage
        public const string ProjectWiseStorage = "PW_PROJ_STORAGE";
        // The new version of project wise storage
        public const string ProjectWiseProjectUri = "PW_PROJ_URI";
        public const string EnhancedVisibility = "EnableExtendedVisibility";
    }
}
