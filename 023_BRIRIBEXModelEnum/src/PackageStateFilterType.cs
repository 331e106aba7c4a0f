using System;

namespace BRIRIBEX.Model.Enum
{
    [Flags]
    public enum PackageStateFilterType : int
    {
        None = 0,
        /// <summary>
        /// Result will contain only archived packages
        /// </summary>
        Archived = 1,
        /// <summary>
        /// Result will contain only not archived packages
        /// </summary>
        NotArchived = 2
    }
}
