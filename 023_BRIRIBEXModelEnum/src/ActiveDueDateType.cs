namespace BRIRIBEX.Model.Enum
{
    public enum ActiveDueDateType
    {
        ConcreteDate = 1,
        DaysCountAfterIssue,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        FixedDate = ConcreteDate,
        DueDate = ConcreteDate,
        DATE = ConcreteDate,
        Calendar = ConcreteDate,
        Ditect = ConcreteDate,
        DaysAfterIssue = DaysCountAfterIssue,
        DaysCount = DaysCountAfterIssue,
        OFFSET = DaysCountAfterIssue,
        RelativeToLocalTime = ConcreteDate,
    }
}
