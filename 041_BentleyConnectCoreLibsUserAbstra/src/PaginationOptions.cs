/*
 * Holds paging and sorting settings for the paginated searches, and SortOrder defaults to Asc, the
 * enum's first value.
 */
namespace Bentley.ConnectCoreLibs.User.Abstractions;

public class PaginationOptions
{
    public int StartRow { get; set; }
    public int RowCount { get; set; }
    public string SortField { get; set; }
    public SortOrder SortOrder { get; set; }
}

public enum SortOrder
{
    Asc, Desc
}
