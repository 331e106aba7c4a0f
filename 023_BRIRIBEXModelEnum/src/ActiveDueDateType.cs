/*
 * ConcreteDate is 1 and DaysCountAfterIssue follows as 2, so zero names no member.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum ActiveDueDateType
    {
        ConcreteDate = 1,
        DaysCountAfterIssue
    }
}
