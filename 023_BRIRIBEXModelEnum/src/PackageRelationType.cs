namespace BRIRIBEX.Model.Enum
{
    /// <summary>
    /// Defines package relation type
    /// </summary>
    public enum PackageRelationType : int
    {
        /// <summary>
        /// Package is a new version of another package
        /// </summary>
        NewVersion = 1,

        /// <summary>
        /// Package was created using another package as a template
        /// </summary>
        UsedAsTemplate = 2,

        /// <summary>
        /// Package was created by forwarding another package
        /// </summary>
        Forwarded = 3
    }
}
