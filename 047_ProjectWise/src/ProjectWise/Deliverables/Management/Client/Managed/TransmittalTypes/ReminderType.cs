/*
 * Reminder kinds 1 to 6; each overdue reminder is its date reminder plus 3, e.g. acknowledge 2 + 3
 * = 5.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum ReminderType
    {
        IssueDateReminder = 0x01,
        AcknowledgeDateReminder = 0x02,
        ResponseDateReminder = 0x03,
        IssueOverDueReminder = 0x04,
        AcknowledgeOverDueReminder = 0x05,
        ResponseOverDueReminder = 0x06,
    }
}
