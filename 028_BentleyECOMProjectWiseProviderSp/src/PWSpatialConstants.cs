namespace Bentley.ECOM.ProjectWiseProvider.Spatial
{
    public static class PWSpatialConstants
    {
        public const string CLASS_MAPDEFINITION = "DMSMapDefinition";
        public const string RELCLASS_FOLDERBACKGROUND = "FolderBackground";
        public const string PROVIDERID = "Bentley.ECOM.ProjectWiseProvider.Spatial";
        public const string PROVIDER_NAMESPACE = "Bentley.ECOM.ProjectWiseProvider.Spatial.";
        public const string UNDEFINED_FOLDER_ID = "0";  // If the folder id is 0, it is a project level operation.
        public const string SPATIAL_SYMB_CONFIG_NODE = "SpatialSymbology";
    }

    public static class SpatialPresentationConstants
    {
        public const string ECPLUGIN_ID = "Spatial";
        public const string ECPLUGIN_DISPLAY_NAME = "Spatial Extension";
        public const string DISPLAY_TYPE_SPATIAL = "Spatial";
        public const string DISPLAY_TYPE_BASIC_SPATIAL = "Spatial";
        public const string DISPLAY_TYPE_GEOSPATIAL = "Geospatial";        
    }

    public static class SpatialRequestConstants
    {
        public const string CONNECTION_ARG = "conn";
        public const string WEB_NODE_KEY_ARG = "wk";
        public const string REFRESH_DATA_ARG = "refresh";
        public const string CS_GUID_ARG = "cs";
    }
}
