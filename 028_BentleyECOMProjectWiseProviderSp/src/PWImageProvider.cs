namespace Bentley.ECOM.ProjectWiseProvider.Spatial
{
    /// <summary>The image keys of the spatial provider that other providers name.</summary>
    public static class PWImageProvider
    {
        /// <summary>The image of an ODS class (component) in a spatial view.</summary>
        public const string IMAGE_ODS_CLASS_ICON = "odsclassicon";
    }
}
