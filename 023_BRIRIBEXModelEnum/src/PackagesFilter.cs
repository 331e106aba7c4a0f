/*
 * Four package list filters numbered 1 to 4; 0 names no member.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum PackagesFilter : int
    {
        AllExceptArchived = 1,
        AssignedToMe = 2,
        AllWithArchived = 3,
        Completed = 4
    }
}
