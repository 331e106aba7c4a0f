namespace BRIRIBEX.Model.Enum
{
    public enum PackagesFilter : int
    {
        AllExceptArchived = 1,
        AssignedToMe = 2,
        AllWithArchived = 3,
        Completed = 4,
        // Members callers name that no first-commit member is, each with a value of its own
        ShowAll = 5,
        ShowAllAll = 6
    }
}
