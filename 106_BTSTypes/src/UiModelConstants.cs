/*
 * Defines sorting and filtering choices as enums with explicit numeric values.
 */
using System.ComponentModel;

namespace BTSTypes
{
    /// <summary>
    /// TypeDescriptor.GetConverter for this enum returns SortingColumnConverter, so conversions
    /// made through it use that converter instead of the default enum converter.
    /// </summary>
    [TypeConverter(typeof(SortingColumnConverter))]
    public enum SortingColumn
    {
        Subject = 0,

        ClassificationLabel = 1,

        IssuedDate = 2,

        PurposeName = 3,

        StatusPriority = 4,

        ProgressPriority = 5,

        ActionPriority = 6
    }

    public enum SortingDirection
    {
        Ascending = 0,

        Descending = 1
    }

    /// <summary>
    /// Values start at 2, so default(PackageFilter), which is 0, matches no named member.
    /// </summary>
    public enum PackageFilter
    {
        ShowAll = 2,

        ShowCompleted = 3,

        ShowNotCompleted = 4,

        ShowOverdue = 5,

        ShowAllAll = 6
    }
}
