namespace BRIRIBEX.Model.Enum
{
    public enum ActiveDueDateType
    {
        ConcreteDate = 1,
        DaysCountAfterIssue,
        // Members callers name that no first-commit member is, each with a value of its own
        FixedDate = 3,
        DueDate = 4,
        DATE = 5,
        Calendar = 6,
        Ditect = 7,
        OFFSET = 8,
        RelativeToLocalTime = 9
    }
}
